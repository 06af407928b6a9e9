''' <summary>
''' The device side of QuareNo: reply status and channel codes, the state that the replies fill
''' in, the settings read at start-up, the serial port and the GET_READINGS poll handler.
''' </summary>
Partial Public Class QuareNo

    ''' <summary>
    ''' The third byte of each reply.
    ''' </summary>
    Public Enum ResponseStatus As Byte
        ''' <summary>
        ''' Members count up from 0, so ERROR_TIMEOUT is 1 and ERROR_INVALID_PARAMETER is 18. Each
        ''' code comes from its position, so inserting or reordering a member changes the byte that
        ''' every later member matches.
        ''' </summary>
        ERROR_NONE = 0
        ERROR_TIMEOUT
        ERROR_CHECKSUM
        ERROR_UNKNOWN_COMMAND
        ERROR_NOT_AVALIABLE
        ERROR_ROLLER_MOVING
        ERROR_BAD_OFFSET_COUNTS
        ERROR_BAD_SPAN_COUNTS
        ERROR_SPAN_UNITS
        ERROR_BAD_FS_UNITS
        ERROR_BAD_CHANNEL
        ERROR_PAU_CLIPPING
        ERROR_AUTO_MODE
        ERROR_DATA_LENGTH
        ERROR_MOTOR_RUNNING
        ERROR_ROLLERS_STOPPED
        ERROR_LIFT_UP
        ERROR_PAU_ENABLED
        ERROR_INVALID_PARAMETER
    End Enum

    ''' <summary>
    ''' The device's channel numbers, sent as the channel byte of the calibration commands.
    ''' </summary>
    Public Enum SignalChannel As Byte
        ''' <summary>
        ''' The numbers have gaps: no member here is 2, 3 or 6. The readings reply places each
        ''' channel at a byte offset of twice its number, which is why ProcessGetReadings reads
        ''' TORQUE at offset 8 and WEIGHT at 10.
        ''' </summary>
        ACCELERATION = 0
        VELOCITY = 1
        TORQUE = 4
        WEIGHT = 5
        WGT_R_CHAN = 7
        TORQUE_REVERSE = 8
    End Enum

    ''' <summary>
    ''' Reply handlers such as ProcessGetReadings take this shape: the reply data and a parameter
    ''' array.
    ''' </summary>
    Private Delegate Sub ProcessDelegate(ByVal Data() As Byte, ByVal Param() As Byte)

    ''' <summary>
    ''' New fills this queue through LoadInitialCommands before it starts DynHandler.
    ''' </summary>
    Private DynQueue As New Queue(Of QueueEntry)
    Private DynCommPort As System.IO.Ports.SerialPort = Nothing
    Private AbortRequested As Boolean = False

    Private CommErrorCount As Integer = 0
    ''' <summary>
    ''' New replaces the default of 3 with the CommErrorCountErrorLevel setting when that setting is
    ''' present.
    ''' </summary>
    Private CommErrorCountErrorLevel As Integer = 3
    Private LastCommStatus As DynCommStatus = DynCommStatus.Unknown
    Private LastResponseStatus As ResponseStatus = ResponseStatus.ERROR_NONE
    Private MyLastDynError As DynErrors = DynErrors.ERROR_NO_ERROR
    Private FirmwareVersion As String = ""
    Private HealthCheckComplete As Boolean = False

    ' Status flags decoded by ProcessStatusBytes
    Private MyRollersMoving As Boolean
    Private MyPAUMask As Boolean
    Private MyRestraint1 As Boolean
    Private MyRestraint2 As Boolean
    Private MyRollDirection As RollDirection = RollDirection.Unknown
    Private MyPAUClipping As Boolean
    Private MyWarmupMotor As Boolean
    Private MyPAUActive As Boolean
    Private MyAugmentedBrakingMask As Boolean
    Private MyAugmentedBrakingActive As Boolean
    Private My240VPower As Boolean
    Private MyPAUTemperatureFault As Boolean
    Private MyDriveHeatSinkFault As Boolean
    Private MyMotorTemperatureFault As Boolean
    Private MyMotorDriveFault As Boolean

    ''' <summary>
    ''' The lift starts as Moving, stamped with the construction time. The LiftTransitionTime
    ''' setting replaces the default of 5, and the test configuration sets it to 1.
    ''' </summary>
    Private MyLiftState As LiftState = LiftState.Moving
    Private MyLiftStateTime As Date = Date.Now
    Private MyLiftTransitionTime As Double = 5

    ' Raw readings
    Private MyRawAcceleration As Integer
    Private MyRawSpeed As Integer
    Private MyRawPAUCommand As Integer
    Private MyRawTorque As Integer
    Private MyRawWeight As Integer
    Private MyRawTemperature As Integer

    ' Readings with their histories, newest at index 0
    Private MySpeedDataPoint As New DataPoint(0, 0)
    ''' <summary>
    ''' Each history holds ten points, all Nothing at first. After n pushes only indexes 0 to n-1
    ''' are set.
    ''' </summary>
    Private MySpeedDataPointHistory(9) As DataPoint
    ''' <summary>
    ''' New reads the filter type, deviation trigger and count for speed, torque and acceleration
    ''' separately, defaulting to Median, 0 and 0.
    ''' </summary>
    Private MySpeedFilterType As String = "Median"
    Private MySpeedFilterDeviationTrigger As Double = 0
    Private MySpeedFilterCount As Integer = 0
    Private MyTorqueDataPoint As New DataPoint(0, 0)
    Private MyTorqueDataPointHistory(9) As DataPoint
    Private MyTorqueFilterType As String = "Median"
    Private MyTorqueFilterDeviationTrigger As Double = 0
    Private MyTorqueFilterCount As Integer = 0
    Private MyAccelerationDataPoint As New DataPoint(0, 0)
    Private MyAccelerationDataPointHistory(9) As DataPoint
    Private MyAccelerationFilterType As String = "Median"
    Private MyAccelerationFilterDeviationTrigger As Double = 0
    Private MyAccelerationFilterCount As Integer = 0
    Private MyWeight As Double
    Private MyTemperature As Double
    Private MyPAUCommand As Double

    ' What StartTest was last given, for the deferred ASM start
    Private Last_TestType As DynTestType = DynTestType.NoTest
    Private Last_Inertia As Integer
    Private Last_TrackLoadHp50 As Double
    Private Last_TireLossHp50 As Double
    Private Last_DriveAxleWeight As Integer
    Private Last_TRLHP_Low As Double
    Private Last_TRLHP_High As Double
    Private Last_GTRLHP_Low As Double
    Private Last_GTRLHP_High As Double
    Private Last_RollDirection As RollDirection = RollDirection.Unknown
    Private ASMLoadDataLoaded As Boolean = False
    Private ASMLoadUpdateRequired As Boolean = False

    ''' <summary>
    ''' Slope 1 with intercept 0 is the identity pair. Each of the eight values comes from the
    ''' setting of the same name, and the peer configuration sets ASM5015ScaleSlope to 0.7 and
    ''' ASM2525ScaleSlope to 1.2.
    ''' </summary>
    Private MyASM5015ScaleSlope As Double = 1
    Private MyASM5015ScaleIntercept As Double = 0
    Private MyASM5015ScaleSlopeRev As Double = 1
    Private MyASM5015ScaleInterceptRev As Double = 0
    Private MyASM2525ScaleSlope As Double = 1
    Private MyASM2525ScaleIntercept As Double = 0
    Private MyASM2525ScaleSlopeRev As Double = 1
    Private MyASM2525ScaleInterceptRev As Double = 0

    ''' <summary>
    ''' These initial values are the defaults that New passes to ReadBoolean, so a missing setting
    ''' leaves each one unchanged.
    ''' </summary>
    Private MyIncludeBackgroundRawReadings As Boolean = False
    Private MyIncludeBackgroundStatus As Boolean = False
    Private MyIncludeASMAccelerationLoading As Boolean = False
    Private MyPAUOverTempEnabled As Boolean = True
    Private MyMotorOverTempEnabled As Boolean = True
    Private MyRestraintsEnabled As Boolean = False

    ''' <summary>
    ''' Reads the settings, opens the serial port (a port that can't be opened throws), queues the
    ''' start-up batch and starts DynHandler.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' As ConfigWritesMissingKeysAndReadsWrittenValues shows for ReadInteger, reading a missing
        ' key also writes its default into this file.
        Dim MyConfig As Config = Global.QUARENO.Config.GetInstance(CommonData.PrimaryConfigFile, True)
        ' The test configuration puts its keys, such as CommPort and LiftTransitionTime, under
        ' Dyn/Default.
        Dim Section As String = CommonData.ConfigSection

        Dim PortName As String = MyConfig.ReadText(Section, "CommPort", "COM1")
        Dim BaudRate As Integer = MyConfig.ReadInteger(Section, "BaudRate", 9600, 9600)
        ' Each read passes the field's current value as its default, so a missing key keeps the
        ' initializer.
        MyIncludeBackgroundRawReadings = MyConfig.ReadBoolean(Section, "IncludeBackgroundRawReadings", MyIncludeBackgroundRawReadings)
        MyIncludeBackgroundStatus = MyConfig.ReadBoolean(Section, "IncludeBackgroundStatus", MyIncludeBackgroundStatus)
        MyIncludeASMAccelerationLoading = MyConfig.ReadBoolean(Section, "IncludeASMAccelerationLoading", MyIncludeASMAccelerationLoading)
        MyPAUOverTempEnabled = MyConfig.ReadBoolean(Section, "PAUOverTempEnabled", MyPAUOverTempEnabled)
        MyMotorOverTempEnabled = MyConfig.ReadBoolean(Section, "MotorOverTempEnabled", MyMotorOverTempEnabled)
        MyRestraintsEnabled = MyConfig.ReadBoolean(Section, "RestraintsEnabled", MyRestraintsEnabled)
        MyLiftTransitionTime = MyConfig.ReadDouble(Section, "LiftTransitionTime", MyLiftTransitionTime, MyLiftTransitionTime)
        CommErrorCountErrorLevel = MyConfig.ReadInteger(Section, "CommErrorCountErrorLevel", CommErrorCountErrorLevel, CommErrorCountErrorLevel)

        MySpeedFilterType = MyConfig.ReadText(Section, "SpeedFilterType", MySpeedFilterType)
        MySpeedFilterDeviationTrigger = MyConfig.ReadDouble(Section, "SpeedFilterDeviationTrigger", MySpeedFilterDeviationTrigger)
        MySpeedFilterCount = MyConfig.ReadInteger(Section, "SpeedFilterCount", MySpeedFilterCount)
        MyTorqueFilterType = MyConfig.ReadText(Section, "TorqueFilterType", MyTorqueFilterType)
        MyTorqueFilterDeviationTrigger = MyConfig.ReadDouble(Section, "TorqueFilterDeviationTrigger", MyTorqueFilterDeviationTrigger)
        MyTorqueFilterCount = MyConfig.ReadInteger(Section, "TorqueFilterCount", MyTorqueFilterCount)
        MyAccelerationFilterType = MyConfig.ReadText(Section, "AccelerationFilterType", MyAccelerationFilterType)
        MyAccelerationFilterDeviationTrigger = MyConfig.ReadDouble(Section, "AccelerationFilterDeviationTrigger", MyAccelerationFilterDeviationTrigger)
        MyAccelerationFilterCount = MyConfig.ReadInteger(Section, "AccelerationFilterCount", MyAccelerationFilterCount)

        MyASM5015ScaleSlope = MyConfig.ReadDouble(Section, "ASM5015ScaleSlope", 1, 1)
        MyASM5015ScaleIntercept = MyConfig.ReadDouble(Section, "ASM5015ScaleIntercept", 0)
        MyASM5015ScaleSlopeRev = MyConfig.ReadDouble(Section, "ASM5015ScaleSlopeRev", 1, 1)
        MyASM5015ScaleInterceptRev = MyConfig.ReadDouble(Section, "ASM5015ScaleInterceptRev", 0)
        MyASM2525ScaleSlope = MyConfig.ReadDouble(Section, "ASM2525ScaleSlope", 1, 1)
        MyASM2525ScaleIntercept = MyConfig.ReadDouble(Section, "ASM2525ScaleIntercept", 0)
        MyASM2525ScaleSlopeRev = MyConfig.ReadDouble(Section, "ASM2525ScaleSlopeRev", 1, 1)
        MyASM2525ScaleInterceptRev = MyConfig.ReadDouble(Section, "ASM2525ScaleInterceptRev", 0)

        SetProperty("CommPort", PortName)
        ' The port and baud rate are logged before Open, so they appear in the log even when
        ' opening throws.
        LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "QuareNo", "CommPort:'" & PortName & "' Baud:" & BaudRate.ToString)

        DynCommPort = New System.IO.Ports.SerialPort(PortName, BaudRate, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
        ' If Open throws, the constructor fails before anything is queued or DynHandler starts.
        DynCommPort.Open()

        ' The start-up batch is queued before DynHandler starts, so the handler finds it waiting.
        ' The constructor does not wait for the thread-pool handler.
        LoadInitialCommands()
        Threading.ThreadPool.QueueUserWorkItem(AddressOf DynHandler)
    End Sub

    ''' <summary>
    ''' The GET_READINGS reply has the layout of ProcessGetRawReadings, each value in its channel's
    ''' units times the channel's FullScales factor.
    ''' </summary>
    Private Sub ProcessGetReadings(ByVal Data() As Byte, ByVal Param() As Byte)
        ' A single timestamp, taken before the lock, is shared by the acceleration, speed and
        ' torque points from this reply.
        Dim Ticks As Long = Date.Now.Ticks
        ' Every value, history and status flag from one reply changes under one lock on the
        ' instance, so any code that also locks on Me sees them together.
        SyncLock Me
            ' Data needs 19 bytes, and VB's / on an Int16 yields a Double. For example, 3 mph is
            ' sent as 300 at offset 2 and becomes 3.00, 12 lb-ft is sent as 120 at offset 8 and
            ' becomes 12.0, and 25 C is sent as 2500 at offset 12 and becomes 25.00. A four-byte
            ' reply throws at offset 4, after acceleration and speed have already been replaced.
            MyAccelerationDataPoint = New DataPoint(BitConverter.ToInt16(Data, 0) / 1000, Ticks)
            MySpeedDataPoint = New DataPoint(BitConverter.ToInt16(Data, 2) / 100, Ticks)
            MyPAUCommand = BitConverter.ToInt16(Data, 4) / 10
            MyTorqueDataPoint = New DataPoint(BitConverter.ToInt16(Data, 8) / 10, Ticks)
            ' Weight has factor 1 and is stored as sent. Offsets 6 and 14 are not read.
            MyWeight = BitConverter.ToInt16(Data, 10)
            MyTemperature = BitConverter.ToInt16(Data, 12) / 100
            ' The histories are pushed only after all fields are parsed, so a reply that throws
            ' earlier adds no points.
            PushDataPoint(MyAccelerationDataPointHistory, MyAccelerationDataPoint)
            PushDataPoint(MySpeedDataPointHistory, MySpeedDataPoint)
            PushDataPoint(MyTorqueDataPointHistory, MyTorqueDataPoint)
            ' Bytes 16 to 18 go to ProcessStatusBytes inside the same lock.
            ProcessStatusBytes(New Byte() {Data(16), Data(17), Data(18)})
        End SyncLock
    End Sub

    ''' <summary>
    ''' The shift happens in place, and Array.Copy handles the overlap correctly. [a..j] becomes
    ''' [Point, a..i], so j drops off. Because the caller's array changes, the fields need no
    ''' reassignment.
    ''' </summary>
    Private Shared Sub PushDataPoint(ByVal History() As DataPoint, ByVal Point As DataPoint)
        Array.Copy(History, 0, History, 1, History.Length - 1)
        History(0) = Point
    End Sub

End Class
