''' <summary>
''' Keeps one shared Logger and log level behind a lock. InitLog creates the logger once at the
''' default level and writes a start banner. WriteLog filters each line by level before handing it
''' to the logger. DisposeLog writes a closing banner and drops the logger, so calls before InitLog
''' or after DisposeLog write nothing.
''' </summary>
Module LogFunctions

    ''' <summary>
    ''' Log levels in syslog order; a line is written when its level is at or under MyLogLevel.
    ''' </summary>
    Friend Enum LogLevels
        Alert = 1
        Critical = 2
        [Error] = 3
        Warning = 4
        Notice = 5
        Information = 6
        Debugging = 7
    End Enum

    Private Const LOGLEVEL_CONFIG_SECTION As String = "Configuration"
    Private Const LOGLEVEL_CONFIG_KEY As String = "LogLevelRENTADEX-Util"
    ''' <summary>
    ''' With this default of 2, only Alert (1) and Critical (2) pass WriteLog's filter, while
    ''' Warning (4) is skipped.
    ''' </summary>
    Private Const LOGLEVEL_DEFAULT As Integer = 2

    Private Const LOGFILE_PREFIX As String = "QUARENO-Util"
    Private LogFunctionsLockObject As New Object
    Private MyLogLevel As Integer = 0
    Private MyLogger As Logger = Nothing

    Friend Function GetMyLogger() As Logger
        Return MyLogger
    End Function

    Friend Function GetMyLogLevel() As Integer
        Return MyLogLevel
    End Function

    Friend Function GetLogFileName() As String
        If Not IsNothing(MyLogger) Then
            Return MyLogger.LogFileName
        Else
            Return ""
        End If
    End Function

    Friend Sub WriteLog(ByVal level As Integer, ByVal tag As String, ByVal txt As String)
        SyncLock LogFunctionsLockObject
            ' A level of zero or less, or no logger yet, disables all output.
            If MyLogLevel <= 0 Or MyLogger Is Nothing Then
                Exit Sub
            End If
            If level <= MyLogLevel Then
                MyLogger.WriteLine(tag, txt)
            End If
        End SyncLock
    End Sub

    Friend Sub InitLog(ByVal tag As String)
        SyncLock LogFunctionsLockObject
            ' Later calls do nothing, so the banner is written once per logger.
            If MyLogger Is Nothing Then
                MyLogLevel = LOGLEVEL_DEFAULT
                If MyLogLevel > 0 Then
                    MyLogger = New Logger(LOGFILE_PREFIX)
                End If
                ' WriteLog takes the same lock again, which is fine because SyncLock is reentrant
                ' on one thread.
                WriteLog(LogLevels.Alert, "", "")
                WriteLog(LogLevels.Alert, "", "++++++++++++++++++++++++++++++++++++++++++++++++++")
                WriteLog(LogLevels.Alert, tag, "LogLevel:" + MyLogLevel.ToString)
            End If
        End SyncLock
    End Sub

    Friend Sub DisposeLog(ByVal tag As String)
        SyncLock LogFunctionsLockObject
            If MyLogger IsNot Nothing Then
                WriteLog(LogLevels.Alert, tag, "DisposeLog")
                WriteLog(LogLevels.Alert, "", "--------------------------------------------------")
                MyLogger = Nothing
            End If
        End SyncLock
    End Sub

End Module
