''' <summary>
''' Holds the program-wide state that the startup module and the rest of the program share: the exit
''' status, the resolved configuration paths, the shared Config and Dyn instances, and the last
''' values read from the Dyn. Main sets the path fields before the configuration is read.
''' UpdateCurrentDateTime keeps CurrentDateTime and its two formatted strings in step.
''' </summary>
Module CommonData
    ''' <summary>
    ''' Exit codes that Main hands to Environment.Exit.
    ''' </summary>
    Friend Enum QUARENOExitStatus
        ExitOk = 0
        ''' <summary>
        ''' These take the implicit values 1 and 2, which become the process exit code.
        ''' </summary>
        ExitInitializationError
        ExitMissingInformation
    End Enum

    Friend MyProgramName As String = "QUARENO-Util"
    Friend MyProgramVersion As String = ""
    Friend ConfigSection As String = "Dyn/Default"
    Friend BasePath As String = ""
    Friend BasePathConfig As String = ""
    ''' <summary>
    ''' Main always overwrites this default, using a path derived from the startup folder or one of
    ''' its fallbacks.
    ''' </summary>
    Friend PrimaryConfigFile As String = "D:\CAVIP\DATA\CONFIG.XML"
    Friend iExitStatus As Integer = QUARENOExitStatus.ExitOk
    Friend LastDynDataUpdate As DateTime
    Friend CurrentDateTime As DateTime

    Friend MyConfig As Config = Nothing
    Friend MyDyn As Dyn = Nothing

    Friend LastDynTorque As Double = 0
    Friend LastDynSpeed As Double = 0
    Friend LastDynWeight As Double = 0
    Friend LastDynHasWeight As Boolean = False
    Friend LastDynHasPower As Boolean = False
    Friend LastDynIsReady As Boolean = False
    Friend LastDynProperties As Dyn.PropertyCollection = Nothing
    Friend LastDynLiftState As Dyn.LiftState = Dyn.LiftState.Moving
    Friend LastUserTargetWeight As Integer = 0
    Friend LastAxleWeightUnitsValue As Double = 5000
    Friend LastAxleWeightSpanValue As Double = 0

    Friend sCurrentTime As String = ""
    Friend sCurrentDate As String = ""

End Module
