''' <summary>
''' Program entry point. It logs the version and then finds CONFIG.XML by climbing from the startup
''' folder, with fixed fallback locations. It then loads the configuration and shows the utility
''' form modally, and exits with a status code. Each stage runs only while iExitStatus is still
''' ExitOk, so the first failure skips every later stage and its code is the one returned.
''' </summary>
Module QUARENO_UTIL

    <STAThread()>
    Public Sub Main()
        Dim sFolder As String = ""
        iExitStatus = QUARENOExitStatus.ExitOk
        ' Pads minor to two digits and build to three digits, so Major 2, Minor 5, Build 7 gives
        ' "2.05.007".
        MyProgramVersion = My.Application.Info.Version.Major.ToString("0") & "." & My.Application.Info.Version.Minor.ToString("00") & "." & My.Application.Info.Version.Build.ToString("000")
        InitLog("Main-" & MyProgramName & "-Ver:" & MyProgramVersion)
        Try
            Console.WriteLine(MyProgramName & "-Starting ...")
        Catch ex As Exception
            WriteLog(LogLevels.Alert, "Main", "ex1:'" & ex.Message & "'")
            MsgBox("Error during initialization ...", MsgBoxStyle.Critical, Nothing)
            iExitStatus = QUARENOExitStatus.ExitInitializationError
        End Try
        If iExitStatus = QUARENOExitStatus.ExitOk Then
            UpdateCurrentDateTime()
            ' Obtain some parameters required for config access 
            BasePath = System.Windows.Forms.Application.StartupPath
            sFolder = BasePath
            PrimaryConfigFile = BasePath
            WriteLog(LogLevels.Alert, "Main", "PrimaryConfileFile:'" & PrimaryConfigFile & "'")
            ' Climbs parent folders until the next step would reach the drive root. For example,
            ' "C:\App\Bin\Util" becomes "C:\App\Bin", then "C:\App", and stops because the next
            ' parent is "C:\". If the startup path is itself the three-character root, the loop
            ' never runs.
            Do Until sFolder.Length <= 3
                sFolder = System.IO.Path.GetDirectoryName(PrimaryConfigFile)
                If sFolder <> System.IO.Path.GetPathRoot(BasePath) Then
                    PrimaryConfigFile = sFolder
                Else
                    Exit Do
                End If
            Loop
            ' Adds the separator before appending, giving "C:\App\Config\" and
            ' "C:\App\DATA\CONFIG.XML".
            If Right(PrimaryConfigFile, 1) <> "\" Then PrimaryConfigFile &= "\"
            BasePathConfig = PrimaryConfigFile & "Config\"
            PrimaryConfigFile &= "DATA\CONFIG.XML"
            WriteLog(LogLevels.Alert, "Main", "BP:'" & BasePath & "' PC:'" & PrimaryConfigFile & "' BPC:'" & BasePathConfig & "'")
            ' Check if we have found the required CONFIG.XML file 
            If Dir(PrimaryConfigFile) = "" Then
                BasePathConfig = "D:\CAVIP\Config\"
                PrimaryConfigFile = "D:\CAVIP\DATA\CONFIG.XML"
            End If
            If Dir(PrimaryConfigFile) = "" Then
                BasePathConfig = "D:\GAVIP\Config\"
                PrimaryConfigFile = "D:\GAVIP\DATA\CONFIG.XML"
            End If
            If Dir(PrimaryConfigFile) = "" Then
                BasePathConfig = "D:\VAVIP\Config\"
                PrimaryConfigFile = "D:\VAVIP\DATA\CONFIG.XML"
            End If
            WriteLog(LogLevels.Alert, "Main", "BP:'" & BasePath & "' PC:'" & PrimaryConfigFile & "' BPC:'" & BasePathConfig & "'")
            ' Now read configuration/settings
            Try
                ' A failure here or in the read below is reported as missing information.
                ' HasWeightScale defaults to True when absent.
                MyConfig = Config.GetInstance(PrimaryConfigFile, True)
                LastDynHasWeight = MyConfig.ReadBoolean(ConfigSection, "HasWeightScale", True)
            Catch ex As Exception
                WriteLog(LogLevels.Alert, "Main", "ex2:'" & ex.Message & "'")
                MsgBox("Unable to obtain required configuration information ...", MsgBoxStyle.Critical, Nothing)
                iExitStatus = QUARENOExitStatus.ExitMissingInformation
            End Try
        End If
        If iExitStatus = QUARENOExitStatus.ExitOk Then
            Console.WriteLine(MyProgramName & "-Starting form ...")
            Try
                Dim frmUtil As New QUARENO_Util_Form
                ' Blocks until the form closes.
                frmUtil.ShowDialog()

            Catch ex As Exception
                ' Errors from the form are logged and end the program with an error status.
                WriteLog(LogLevels.Alert, "Main", "ex:'" & ex.Message & "'")
                iExitStatus = QUARENOExitStatus.ExitInitializationError
            End Try
        End If
        WriteLog(LogLevels.Alert, "Main", "Exiting ... Exit status:" & iExitStatus.ToString("0"))
        Console.WriteLine(MyProgramName & "-Exiting ...")
        Environment.Exit(iExitStatus)
        End
    End Sub

    ''' <summary>
    ''' Both strings come from a single snapshot, so they always describe the same instant. The
    ''' month abbreviation follows the current culture.
    ''' </summary>
    Friend Sub UpdateCurrentDateTime()
        CurrentDateTime = DateTime.Now
        sCurrentTime = CurrentDateTime.ToString("HH:mm:ss")
        sCurrentDate = CurrentDateTime.ToString("dd-MMM-yyyy")
    End Sub
End Module
