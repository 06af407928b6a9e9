''' <summary>
''' Appends timestamped, tagged lines to a per-day text file named Prefix-yyyyMMdd.txt in the
''' application startup folder. WriteLine reads the clock once, rebuilds FullPath when the current
''' date differs from LastLineDateTime, trims a trailing CRLF, then opens, appends to and closes the
''' file inside a lock. Setting Prefix clears LastLineDateTime so the next write builds a new path.
''' Each instance has its own lock object, so only writes through the same Logger are serialized.
''' </summary>
Public Class Logger
    ' Define lock object
    Private LogLockObject As Object = Nothing

    Public Sub New(ByVal Prefix As String)
        If IsNothing(LogLockObject) Then LogLockObject = New Object
        Me.Prefix = Prefix

        LogPath = Application.StartupPath

        If Not System.IO.Directory.Exists(LogPath) Then
            System.IO.Directory.CreateDirectory(LogPath)
        End If
    End Sub

    Public Sub New()
        MyClass.New("LOG")
    End Sub

    Private MyPrefix As String
    Public Property Prefix As String
        Get
            Return MyPrefix
        End Get
        Set(ByVal value As String)
            MyPrefix = value
            ' Reset the filename
            LastLineDateTime = New Date
        End Set
    End Property

    Private LogPath As String

    ''' <summary>
    ''' FullPath is set only by WriteLine, so this returns Nothing until the first line has been
    ''' written.
    ''' </summary>
    Public ReadOnly Property LogFileName As String
        Get
            Return FullPath
        End Get
    End Property

    Private MyWriteLineDateTimeFormat As String = "yyyy-MM-dd HH:mm:ss"

    Public Property WriteLineDateTimeFormat As String
        Get
            Return MyWriteLineDateTimeFormat
        End Get
        Set(ByVal value As String)
            ' Only formats of 1 to 99 characters are kept; any other length falls back to the
            ' default pattern.
            If (value.Length > 0) And (value.Length < 100) Then
                MyWriteLineDateTimeFormat = value
            Else
                MyWriteLineDateTimeFormat = "yyyy-MM-dd HH:mm:ss"
            End If
        End Set
    End Property

    Private LastLineDateTime As DateTime

    Private FullPath As String

    Private MyTagWidth As Int32 = 10

    Public Property TagWidth As Int32
        Get
            Return MyTagWidth
        End Get
        Set(ByVal value As Int32)
            MyTagWidth = value

            If MyTagWidth > 255 Then
                MyTagWidth = 255
            End If

            If MyTagWidth < 1 Then
                MyTagWidth = 1
            End If
        End Set
    End Property

    Public Sub WriteLine(ByVal Tag As String, ByVal LogString As String)
        ' Why are date and time parsed here instead of in the lock?
        ' In certain log files, I have seen the timestamps written as X.974 and X.964 with
        ' the second timestamp (lower number) following the high timestamp. That is clearly
        ' incorrect. This edit fixes, I think.
        Dim MyDateTime = Date.Now

        Dim NewFullPath As Boolean = MyDateTime.Date <> LastLineDateTime

        If NewFullPath Then
            FullPath = System.IO.Path.Combine(LogPath, Me.MyPrefix & "-" & Format(MyDateTime, "yyyyMMdd") & ".txt")
            LastLineDateTime = MyDateTime
        End If

        ' Only one trailing CRLF is removed, so the StreamWriter's own line ending does not leave
        ' a blank line.
        If LogString.Length >= 2 Then
            If LogString.Substring(LogString.Length - 2, 2) = vbCrLf Then LogString = LogString.Substring(0, LogString.Length - 2)
        End If

        SyncLock LogLockObject
            Dim FileObject As System.IO.StreamWriter

            Try
                FileObject = System.IO.File.AppendText(FullPath)

                ' The timestamp is right-aligned to at least 11 characters; tags shorter than
                ' TagWidth are padded with spaces, and longer ones are written whole.
                FileObject.WriteLine(String.Format("{0,11}, {1}, {2}", MyDateTime.ToString(MyWriteLineDateTimeFormat), Tag.PadRight(MyTagWidth, " "c), LogString))
                FileObject.Close()
            Catch e As Exception
                ' A failed write is reported in a message box and that line is dropped.
                MsgBox(e.Message)
            End Try
        End SyncLock
    End Sub
End Class
