Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Xml

''' <summary>
''' Abstract configuration class
''' </summary>
''' <remarks>
''' See ConfigXML for an implementation of this class
''' </remarks>
Public MustInherit Class Config


#Region "Declarations"

    ''' <summary>
    ''' Configuration name passed to GetInstance
    ''' </summary>
    ''' <remarks>
    ''' See GetInstance
    ''' </remarks>
    Protected ConfigUserName As String

#End Region

#Region "Implementation specific"

    ''' <summary>
    ''' Called by GetInstance exactly once
    ''' </summary>
    ''' <remarks>
    ''' See GetInstance
    ''' </remarks>
    Protected MustOverride Sub Initialize()

    ''' <summary>
    ''' Given a section and entry name, return the textual value associated with it
    ''' </summary>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    ''' <returns>String: Textual representation of value</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If the entry isn't found, the value DefaultValue is written to the specified location &amp; returned</para>
    ''' </remarks>
    Public MustOverride Function ReadText(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As String) As String

    ''' <summary>
    ''' Given a section and entry name, return the value associated with it as an XML element
    ''' </summary>
    ''' <param name="Section">Section name, case-insensitive</param>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    ''' <returns>XmlElement: Value associated with section/entry</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>These functions will return a copy of the element. If successful, it the caller's responsibility to dispose</para>
    ''' <para>of the element.</para>
    ''' <para>If the entry isn't found, do not add the element to the XML tree, and return null (nothing)</para>
    ''' </remarks>
    Public MustOverride Function ReadElement(ByVal Section As String, ByVal Entry As String) As XmlElement

    ''' <summary>
    ''' Given a section and entry name, delete the value associated with it 
    ''' </summary>
    ''' <param name="Section">Section name, case-insensitive</param>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    Public MustOverride Function DeleteElement(ByVal Section As String, ByVal Entry As String) As String
    ''' <summary>
    ''' Given a section and entry name, set the textual value associated with it
    '''  (Replaces LAVA datalogging subroutine write_value)
    ''' </summary>
    ''' <param name="Section">Section name, case-insensitive</param>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    ''' <param name="Value">New textual value to store in the specified location</param>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If section/entry doesn't already exist, add a new entry (optionally, add a new section if necessary) and store value</para>
    ''' </remarks>
    Public MustOverride Sub WriteText(ByVal Section As String, ByVal Entry As String, ByVal Value As String, Optional ByVal BackupControl As Long = 0)

#End Region

#Region "Static Implementation"

    ''' <summary>
    ''' Dictionary of configurations
    ''' </summary>
    ''' <remarks>
    ''' This dictionary holds on to opened configurations. Future calls to GetInstance will 
    ''' search this dictionary for already existing configurations.
    ''' </remarks>
    Private Shared ConfigDictionary As New Dictionary(Of String, Config)

    ''' <summary>
    ''' When a configuration changes, fire the event. Callers can then re-read a config if running
    ''' off a file, and if configruations are used as Public commons, listeners can update their config
    ''' </summary>
    ''' <param name="sender">The configuration that changed</param>
    ''' <param name="e">Unused</param>
    Public Delegate Sub ChangeHandler(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' When a configuration has changed, this event will fire
    ''' </summary>
    Public Event Change As ChangeHandler

    ''' <summary>
    ''' Helper routine to actually raise the event
    ''' </summary>
    Protected Sub OnChange()
        RaiseEvent Change(Me, New EventArgs)
    End Sub

#End Region

    Protected Sub New()

    End Sub
    ''' <summary>
    ''' Called exactly once at application end
    ''' </summary>
    Public Shared Sub Destroy()
        ' Only logs; cached instances and their watchers stay in ConfigDictionary.
        WriteConfigLog("Config-Destroy ...")
    End Sub

    ''' <summary>
    ''' Returns an instance of a configuration named "CONFIG.XML" for ConfigurationID
    ''' </summary>
    ''' <returns>Config: Instance of a configuration</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If called more than once, the same instance is returned for the same configuration name.</para>
    ''' </remarks>
    Public Shared Function GetInstance() As Config
        Return GetInstance(".\CONFIG.XML")
    End Function
    Public Shared Function GetInstance(bDisplayErrorFlag As Boolean) As Config
        Return GetInstance(".\CONFIG.XML", bDisplayErrorFlag)
    End Function
    ''' <summary>
    ''' Returns an instance of the configuration named by ConfigFileName for ConfigurationID
    ''' </summary>
    ''' <param name="ConfigFileName">Name of a file containing the configuration</param>
    ''' <returns>Config: Instance of a configuration</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If called more than once, the same instance is returned for the same configuration name.</para>
    ''' </remarks>
    Public Shared Function GetInstance(ByVal ConfigFileName As String, Optional ByVal bDisplayErrorFlag As Boolean = False) As Config
        'Replaces LAVA datalogging routine config_latch
        ' Will open and evaluate config file, and keep module level copy for access
        ' Gets called only once at init, setting global variable
        WriteLog(LogLevels.Alert, "Config-GetInstance", "NameA:'" & ConfigFileName & "'")
        ' The key is only the text given with ".XML" added when there is no extension,
        ' upper-cased: ".\config" and ".\CONFIG.XML" share one instance, but "CONFIG.XML" and
        ' ".\CONFIG.XML" get separate instances even though they name the same file.
        ConfigFileName = ConfigFile.CanonicalizeFileName(ConfigFileName).ToUpper()
        WriteLog(LogLevels.Alert, "Config-GetInstance", "NameB:'" & ConfigFileName & "'")
        ' The lock covers lookup, construction, Initialize and Add, so concurrent first calls
        ' for one name create a single instance and a single file watcher.
        SyncLock ConfigDictionary
            Try
                Dim NewConfig As Config = Nothing
                If ConfigDictionary.TryGetValue(ConfigFileName, NewConfig) Then
                    Return NewConfig
                Else
                    NewConfig = New ConfigXML(ConfigFileName)
                    ' Initialize runs before the instance is cached, so if it throws nothing
                    ' is stored and the next call for the same name tries again.
                    NewConfig.Initialize()
                    ConfigDictionary.Add(ConfigFileName, NewConfig)
                    Return NewConfig
                End If

            Catch ex As Exception
                ' Failures while logging or showing the message are swallowed so the method
                ' still returns Nothing instead of throwing.
                Try
                    Dim InnerMessage As String = If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)
                    WriteLog(LogLevels.Alert, "Config-GetInstance", "Nam:'" & ConfigFileName & "'" & "ex:'" & ex.Message & "'" & "iex:'" & InnerMessage & "'")
                    If (bDisplayErrorFlag) Then
                        MsgBox("Config-GetInstance Error." & vbCrLf & "Name:'" & ConfigFileName & "'" & vbCrLf & "Err:'" & InnerMessage & "'", MsgBoxStyle.OkOnly, "Config Error")
                    End If
                Catch ex2 As Exception

                End Try
                ' Callers get Nothing on any failure and must check for it; the error is only
                ' logged, plus a message box when bDisplayErrorFlag is set.
                Return Nothing
            End Try

        End SyncLock

    End Function

#Region "ReadValue Routines"

    ''' <summary>
    ''' Given a section and entry name, return a boolean associated with the textual value
    ''' </summary>
    ''' <param name="Section">Section name, case-insensitive</param>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    ''' <param name="DefaultValue">Value to use if no entry exists or it is invalid</param>
    ''' <returns>Boolean: Interpretation of the textual value associated with section/entry</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If the entry isn't found, the string equivalent of DefaultValue is written to the specified location &amp; returned</para>
    ''' <para>To conform with LAVA standards, the first character of the value is the only significant character. T,t,1,y,Y = True, else False</para>
    ''' <para>To match XSD expectations, occurences of "TRUE" or "True" will be written to the configuration if the function writes a default value</para>
    ''' </remarks>
    Public Overridable Function ReadBoolean(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As Boolean) As Boolean
        'Replaces LAVA datalogging function config_true
        'Will read any value, and read the first character.  If it is
        ';  T, t, 1, y, or Y, the returned value will be true. Other values will return false.
        'If the value is not found, the given default value is used.
        Dim tRet As String = ReadText(Section, Entry, IIf(DefaultValue, "True", "False"))
        ' Only the first character counts, case-insensitive: "yes" and "10" give True, "0",
        ' "no" and an empty value give False.
        Dim LeftChar As String = Left(UCase(tRet), 1)
        If LeftChar = "T" OrElse LeftChar = "1" OrElse LeftChar = "Y" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Given a section and entry name, return an integer associated with the textual value
    ''' </summary>
    ''' <param name="Section">Section name, case-insensitive</param>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    ''' <param name="DefaultValue">Value to use if no entry exists or it is invalid</param>
    ''' <param name="InvalidDefaultValue">Value to use if there is an entry but it is invalid</param>
    ''' <returns>Integer: Interpretation of the textual value associated with section/entry</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If the entry isn't found, the string equivalent of DefaultValue is written to the specified location &amp; returned</para>
    ''' <para>If the entry is found but the section isn't valid, the string equivalent of InvalidDefaultValue is written
    ''' to the specified location &amp; returned</para>
    ''' <para>To avoid writing to the configuration (only for XML version of this function) or logging (all versions
    ''' of this function) from a read function set both DefaultValue AND InvalidDefaultValue to the same value</para>
    ''' </remarks>
    Public Overridable Function ReadInteger(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As Integer, Optional ByVal InvalidDefaultValue As Integer = 0) As Integer
        'Replaces LAVA datalogging function config_integer
        Dim tVal As String = ReadText(Section, Entry, DefaultValue.ToString())
        'If an entry exists but is corrupt, treat as if no entry exists
        ' Numeric text beyond Integer range counts as corrupt too.
        If Not IsNumeric(tVal) OrElse CDbl(tVal) > Integer.MaxValue OrElse CDbl(tVal) < Integer.MinValue Then
            tVal = InvalidDefaultValue.ToString("0")
            'If the given value isn't right, we can't recover automatically.  An error is already given
            ' by try_entry in the old config file system.
            WriteText(Section, Entry, tVal)
        End If
        ' CInt uses banker's rounding ("2.5" gives 2, "3.5" gives 4).
        Return CInt(tVal)
    End Function

    ''' <summary>
    ''' Given a section and entry name, return a double associated with the textual value
    ''' </summary>
    ''' <param name="Section">Section name, case-insensitive</param>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    ''' <param name="DefaultValue">Value to use if no entry exists or it is invalid</param>
    ''' <param name="InvalidDefaultValue">Value to use if there is an entry but it is invalid</param>
    ''' <returns>Double: Interpretation of the textual value associated with section/entry</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If the entry isn't found, the string equivalent of DefaultValue is written to the specified location &amp; returned</para>
    ''' <para>If the entry is found but the section isn't valid, the string equivalent of InvalidDefaultValue is written
    ''' to the specified location &amp; returned</para>
    ''' <para>To avoid writing to the configuration (only for XML version of this function) or logging (all versions
    ''' of this function) from a read function set both DefaultValue AND InvalidDefaultValue to the same value</para>
    ''' </remarks>
    Public Function ReadDouble(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As Double, Optional ByVal InvalidDefaultValue As Double = 0.0) As Double
        'Replaces LAVA datalogging function config_double
        Dim tVal As String = ReadText(Section, Entry, DefaultValue.ToString())
        'If an entry exists but is corrupt, treat as if no entry exists
        If Not IsNumeric(tVal) Then
            tVal = InvalidDefaultValue.ToString()
            'If the given value isn't right, we can't recover automatically.  An error is already given
            ' by try_entry in the old config file system.
            WriteText(Section, Entry, tVal)
        End If
        Return CDbl(tVal)
    End Function

    ''' <summary>
    ''' Given a section and entry name, return aDate/Time associated with the textual value
    ''' </summary>
    ''' <param name="Section">Section name, case-insensitive</param>
    ''' <param name="Entry">Entry name, case-insensitive</param>
    ''' <param name="DefaultValue">Value to use if no entry exists</param>
    ''' <returns>DateTime: Interpretation of the textual value associated with section/entry</returns>
    ''' <remarks>
    ''' <para>Subroutine is thread safe</para>
    ''' <para>If the entry isn't found, the string equivalent of DefaultValue is written to the specified location &amp; returned</para>
    ''' <para>If the entry can't be interpreted, the current date/time is returned</para>
    ''' </remarks>
    Public Function ReadDateTime(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As DateTime) As DateTime
        'Replaces LAVA datalogging function config_date
        Dim tVal As String = ReadText(Section, Entry, XmlConvert.ToString(DefaultValue, XmlDateTimeSerializationMode.Unspecified))
        Dim bSuccess As Boolean = False
        Dim tDateTime As DateTime
        Try
            ' The XML format written by WriteDateTime is tried first; the other formats are
            ' tried only when this throws.
            tDateTime = XmlConvert.ToDateTime(tVal, XmlDateTimeSerializationMode.Unspecified)
            bSuccess = True
        Catch ex As Exception
            If Not bSuccess Then
                ' Provider Nothing means the current culture is used for these exact formats.
                bSuccess = DateTime.TryParseExact(tVal, "yyyy-MM-dd HH:mm:ss", Nothing, DateTimeStyles.None, tDateTime)
            End If
            If Not bSuccess Then
                ' Milliseconds follow the seconds with no separator, e.g. "2000-01-02
                ' 03:04:05123".
                bSuccess = DateTime.TryParseExact(tVal, "yyyy-MM-dd HH:mm:ssfff", Nothing, DateTimeStyles.None, tDateTime)
            End If
            If Not bSuccess Then
                bSuccess = DateTime.TryParseExact(tVal, "yyyy-MM-dd", Nothing, DateTimeStyles.None, tDateTime)
            End If
            If Not bSuccess Then
                ' Last resort: culture-dependent free-form parsing.
                bSuccess = DateTime.TryParse(tVal, tDateTime)
            End If
        End Try
        If bSuccess Then
            Return (tDateTime)
        Else
            WriteConfigLog("Config-WriteValue-Unknown date/time format '" & tVal & "'")
            MsgBox("Config-WriteValue-unknown date/time format '" & tVal & "'")
            ' Unreadable text shows a blocking message box and yields the current time; the
            ' bad text stays in the configuration.
            Return (DateTime.Now)
        End If
    End Function

#End Region

#Region "Write Text Routines"


    Public Sub WriteDateTime(ByVal Section As String, ByVal Entry As String, ByVal Value As DateTime, Optional ByVal BackupControl As Long = 0)
        ' Unspecified mode writes no time zone offset, and ReadDateTime parses it back the
        ' same way.
        WriteText(Section, Entry, XmlConvert.ToString(Value, XmlDateTimeSerializationMode.Unspecified), BackupControl)
    End Sub

    Public Sub WriteValue(ByVal Section As String, ByVal Entry As String, ByVal Value As Object, Optional ByVal BackupControl As Long = 0)
        Dim StrValue As String = ""
        Dim EntryOK As Boolean = True
        Select Case True
            Case TypeOf Value Is String
                StrValue = DirectCast(Value, String)
            ' Only Integer and Double are accepted as numbers; Long, Single, Decimal and
            ' Boolean fall to Case Else and nothing is written.
            Case TypeOf Value Is Integer OrElse TypeOf Value Is Double
                ' Double text follows the current culture, matching how ReadDouble converts it
                ' back.
                StrValue = Value.ToString
            Case TypeOf Value Is DateTime
                StrValue = XmlConvert.ToString(DirectCast(Value, DateTime), XmlDateTimeSerializationMode.Unspecified)
            ' A Nothing value also ends up here and shows as ''.
            Case Else
                EntryOK = False
                WriteConfigLog("Config-WriteValue-Unknown type of '" & Convert.ToString(Value) & "'")
                MsgBox("Config-WriteValue-Unknown type of '" & Convert.ToString(Value) & "'")
        End Select
        If EntryOK Then
            WriteText(Section, Entry, StrValue, BackupControl)
        End If
    End Sub


#End Region

#Region "Exceptions"

    Public Class ConfigTypeException
        Inherits Exception
        Public Sub New(ByVal value As Object)
            MyBase.New(String.Format("Unhandled value type of {0}", value.GetType.ToString))
        End Sub
    End Class
    Public Class ConfigDateTimeException
        Inherits Exception
        Public Sub New(ByVal value As String)
            MyBase.New(String.Format("Unrecognized date/time format for {0}", value))
        End Sub
    End Class

#End Region

End Class

''' <summary>
''' configuration object backed by a file
''' </summary>
Public MustInherit Class ConfigFile
    Inherits Config

    Protected ConfigFileName As String
    Protected ConfigFileInfo As FileInfo = Nothing

    Protected Dirty As Boolean ' TRUE when the config needs to be reread, FALSE when it's current

    Protected LastWriteDateTime As DateTime ' the last time the config was changed from our perspective

    Private WithEvents ConfigFileSystemWatcher As FileSystemWatcher

    ' configuration backup
    ' the current config is backed up to 'CONFIG.BACKUP' before config is changed

    Protected BackupNameExtension As String = ".BACKUP"

    Public Sub New(ByVal ConfigFile As String)
        MyBase.New()

        ConfigUserName = ConfigFile

        ' Starting dirty makes the first read load the file.
        Dirty = True
    End Sub

    Friend Shared Function CanonicalizeFileName(ByVal ConfigFile As String) As String
        ' "CONFIG" becomes "CONFIG.XML"; a name with any other extension, e.g. "A.INI", keeps
        ' it.
        If Path.GetExtension(ConfigFile) = "" Then
            ConfigFile = String.Format("{0}.XML", ConfigFile)
        End If
        Return (ConfigFile.ToUpper())
    End Function

    Protected Overrides Sub Initialize()
        ConfigFileName = CanonicalizeFileName(ConfigUserName)
        ConfigFileInfo = New FileInfo(ConfigFileName)

        ' FileInfo resolves a relative name against the current directory when Initialize
        ' runs, so the watched folder is fixed at that moment.
        ConfigFileSystemWatcher = New FileSystemWatcher(ConfigFileInfo.Directory.FullName, ConfigFileInfo.Name)
        ConfigFileSystemWatcher.NotifyFilter = NotifyFilters.LastWrite
        ConfigFileSystemWatcher.EnableRaisingEvents = True
        Dirty = True
    End Sub

    Protected Function OpenFileStream() As FileStream
        Dim bSuccess As Boolean
        ' Three attempts with a 100 ms pause after each failure, so a locked file costs about
        ' 300 ms before giving up.
        Dim RetryCount As Integer = 3
        Dim fs As FileStream = Nothing
        ' The lock covers only the open attempts; it is released before the stream is used.
        SyncLock Me
            Do
                RetryCount -= 1

                Try
                    ' FileShare.None gives this stream exclusive use: another open of the
                    ' file, from this or another thread or process, fails and retries until it
                    ' is closed.
                    fs = New FileStream(ConfigFileInfo.FullName, FileMode.Open, FileAccess.Read, FileShare.None)
                    bSuccess = True
                Catch ex As Exception
                    WriteConfigLog(String.Format("ConfigFile-OpenFileStream-Exception opening '{0}' ... ({1})", ConfigFileInfo.FullName, ex.ToString))
                    Threading.Thread.Sleep(100)
                End Try
            Loop While Not bSuccess AndAlso (RetryCount <> 0)
        End SyncLock

        ' After three failures Nothing is returned, so callers must handle a missing stream.
        If Not bSuccess Then
            WriteConfigLog("ConfigFile-OpenFileStream-Error opening '" & ConfigFileInfo.FullName & "'")
            MsgBox("Error opening '" & ConfigFileInfo.FullName & "'")
        End If

        Return (fs)
    End Function

    Protected Sub CloseFileStream(ByVal s As Stream)
        s.Flush()
        s.Close()
        s.Dispose()

        ' Change is raised on every close, including after a read-only open.
        OnChange()
    End Sub

    ''' <summary>
    ''' FileSystemWatcher raises this on a thread-pool thread, so Change handlers run there and
    ''' not on the UI thread.
    ''' </summary>
    Private Sub ConfigFileSystemWatcher_Changed(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles ConfigFileSystemWatcher.Changed
        ConfigFileInfo.Refresh()
        ' Writes by this instance are ignored only if LastWriteDateTime was set to the file's
        ' write time after writing; any other difference marks the config for rereading and
        ' notifies listeners.
        If DateTime.Compare(ConfigFileInfo.LastWriteTime, LastWriteDateTime) <> 0 Then
            Dirty = True
            OnChange()
        Else
            ' This is a change due to our own activities, ignore it
        End If
    End Sub
End Class
