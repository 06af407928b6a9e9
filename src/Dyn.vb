Imports QUARENO.Elledor.Data.UnitConversion

''' <summary>
''' The base class that all Dynamometers are derived from.  It supplies 
''' basic events and functionality supported by ALL dynamometers.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Dyn

    '********************************************************************************************************************************
    '*** Shared values and class members
    '********************************************************************************************************************************
    ''' <summary>
    ''' Instructs the physical dyno
    ''' to start or stop the motor 
    ''' </summary>
    Public Enum MotorState
        ''' <summary>
        ''' Off is 0, so an unset MotorState reads as Off.
        ''' </summary>
        Off
        [On]
    End Enum
    ''' <summary>
    ''' Change direction of motor 
    ''' </summary>
    Public Enum MotorDirection
        Unknown
        Forward
        Reverse
    End Enum
    ''' <summary>
    ''' Current status of the rollers.
    ''' </summary>
    Public Enum RollDirection
        Unknown
        Forward
        Reverse
    End Enum
    ''' <summary>
    ''' Current status of the motor.
    ''' </summary>
    Public Enum MotorStatus
        Unknown
        Enabled
        Disabled
    End Enum
    ''' <summary>
    ''' Move the physical hydraulic lift between
    ''' </summary>
    Public Enum LiftState
        ''' <summary>
        ''' Moving is 0, so an unset LiftState reads as Moving.
        ''' </summary>
        Moving
        Down
        Up
    End Enum
    ''' <summary>
    ''' Codes for any errors that may occur during execution of a command 
    ''' to the dynamometer
    ''' </summary>
    Public Enum DynErrors
        ''' <summary>
        ''' The explicit numbers fix each code's integer value. Inserting or reordering members does
        ''' not renumber them, and 0 is the default meaning no error.
        ''' </summary>
        ERROR_NO_ERROR = 0
        ERROR_UNKNOWN = 1
        ERROR_EXCEPTION = 2
        ERROR_UNKNOWN_COMMAND = 3
        ERROR_INVALID_PARAMETER = 4
        ERROR_CANT_RAISE_LIFT_NOW = 5
        ERROR_CANT_START_MOTOR_NOW = 6
        ERROR_CANT_START_TEST_NOW = 7
        ERROR_CANT_ZERO_NOW = 8
        ERROR_CANT_SPAN_NOW = 9
        ERROR_ERROR_SAVING_CALIBRATION = 10
        ERROR_TIMEOUT = 11
        ERROR_CHECKSUM = 12
        ERROR_NOT_AVALIABLE = 13
        ERROR_ROLLER_MOVING = 14
        ERROR_BAD_OFFSET_COUNTS = 15
        ERROR_BAD_SPAN_COUNTS = 16
        ERROR_SPAN_UNITS = 17
        ERROR_BAD_FS_UNITS = 18
        ERROR_BAD_CHANNEL = 19
        ERROR_PAU_CLIPPING = 20
        ERROR_AUTO_MODE = 21
        ERROR_DATA_LENGTH = 22
        ERROR_MOTOR_RUNNING = 23
        ERROR_ROLLERS_STOPPED = 24
        ERROR_LIFT_UP = 25
        ERROR_PAU_ENABLED = 26
        ERROR_BAD_PARAMETER = 27

    End Enum
    ''' <summary>
    ''' The state or result of a command issued to the dynamometer 
    ''' </summary>
    Public Enum DynCommStatus
        ''' <summary>
        ''' The state of the command is unknown 
        ''' </summary>
        ''' <remarks></remarks>
        Unknown
        ''' <summary>
        ''' The command is still in process
        ''' </summary>
        ''' <remarks></remarks>
        Pending
        ''' <summary>
        ''' The command completed successfully.
        ''' </summary>
        ''' <remarks></remarks>
        Success
        ''' <summary>
        ''' The dynamometer did not respond within a 
        ''' reasonable period of time.
        ''' </summary>
        ''' <remarks></remarks>
        Timeout
        ''' <summary>
        ''' A dynamometer undertaking a process and can
        ''' therefore not accept other commands.
        ''' </summary>
        ''' <remarks></remarks>
        Busy
        ''' <summary>
        ''' The dynamometer did not acknowledge the command.
        ''' </summary>
        ''' <remarks></remarks>
        NAK
        ''' <summary>
        ''' The command contained invalid data.
        ''' </summary>
        ''' <remarks></remarks>
        BadChecksum

    End Enum

    ''' <summary>
    ''' Defines the parasitic curve coefficients to be made visible to a user
    ''' or hidden from the user.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ParasiticsVisibility

        ''' <summary>
        ''' The coefficients of the parasitics curve are visible to the user
        ''' and can be manually changed.
        ''' </summary>
        ''' <remarks></remarks>
        Visible

        ''' <summary>
        ''' The coefficients of the parasitics curve are hidden from the user
        ''' but can be manually changed by code.
        ''' </summary>
        ''' <remarks></remarks>
        Hidden

    End Enum


    Public Enum DynTestType
        NoTest
        Warmup
        Parasitics
        CoastDown
        ConstantTarget
        ASM5015
        ASM2525
        VehSim
    End Enum

    Public Enum Axle
        ''' <summary>
        ''' All is 0 and is also the default axle for Lift and SetLift.
        ''' </summary>
        All
        Front
        Rear
    End Enum
    ''' <summary>
    ''' A definition of the possible signals that the dyno is driving.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum DynSignal
        ''' <summary>
        ''' The torque.
        ''' </summary>
        ''' <remarks></remarks>
        ForwardTorque
        ''' <summary>
        ''' Each *Units member sits six places after its signal. For example, Speed is 2 and
        ''' SpeedUnits is 8.
        ''' </summary>
        ReverseTorque
        Speed
        Acceleration
        AxleWeight
        DeviceSpecific1
        ForwardTorqueUnits
        ReverseTorqueUnits
        SpeedUnits
        AccelerationUnits
        AxleWeightUnits
        DeviceSpecific1Units
    End Enum

    '********************************************************************************************************************************
    '*** END - Shared values and class members
    '********************************************************************************************************************************

    '********************************************************************************************************************************
    '*** Local variables
    '********************************************************************************************************************************

#Region "Local variables"

    ''' <summary>
    ''' The primary configuration file for this application.
    ''' </summary>
    ''' <remarks></remarks>
    Private MyConfig As Global.QUARENO.Config = Nothing

    Private MyPropertyCollection As PropertyCollection

    ''' <summary>
    ''' Diameter of the rolls (in inches)
    ''' </summary>
    ''' <remarks></remarks>
    Private MyRollDiameterInches As Double = 8.573         '* Typical 4WD dyno is 8.573 in.
    ''' <summary>
    ''' Tork->Horsepower Conversion Factor
    ''' </summary>
    ''' <remarks></remarks>
    Private MyTorqueToHPConversionFactor As Double
    ''' <summary>
    ''' Will be set TRUE if the coefficents are for torque.
    ''' If set to FALSE (default) the coeffiecients are assumped
    ''' to be for horsepower
    ''' </summary>
    ''' <remarks></remarks>
    Private MyParasiticsTorqueFlag As Boolean = False

    Private MyHasWeightScale As Boolean = False

    ''' <summary>
    ''' Defines the inertia of the rollers.
    ''' </summary>
    ''' <remarks></remarks>
    Public MyInertiaPounds As Double = 2000
#End Region

    '********************************************************************************************************************************
    '*** END - Local variables
    '********************************************************************************************************************************

    '********************************************************************************************************************************
    ' MustOverride properties and methods.
    ' ALL classes that inherit from THIS class, must implement
    ' the following methods and properties.
    '********************************************************************************************************************************
    Public MustOverride ReadOnly Property Speed(ByVal Units As Elledor.Data.UnitConversion.Speed.SpeedUnits) As Double

    Public MustOverride ReadOnly Property SpeedDataPoint(ByVal Units As Elledor.Data.UnitConversion.Speed.SpeedUnits) As DataPoint

    ''' <summary>
    ''' Provides the state of the LIfts 
    ''' </summary>
    ''' <param name="TargetAxle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property Lift(Optional ByVal TargetAxle As Axle = Dyn.Axle.All) As LiftState

    Public MustOverride ReadOnly Property Torque(ByVal Units As Elledor.Data.UnitConversion.Torque.TorqueUnits) As Double

    Public MustOverride ReadOnly Property DAXWeight(ByVal Units As Weight.WeightUnits) As Double

    Public MustOverride ReadOnly Property Acceleration(ByVal Units As Elledor.Data.UnitConversion.Acceleration.AccelerationUnits) As Double

    Public MustOverride ReadOnly Property IsReady() As Boolean
    Public MustOverride ReadOnly Property HasPower() As Boolean
    Public MustOverride ReadOnly Property MotorFault() As Boolean
    Public MustOverride ReadOnly Property MotorOverTemp() As Boolean
    Public MustOverride ReadOnly Property PAUOverTemp() As Boolean
    Public MustOverride ReadOnly Property RightRestraintIn() As Boolean
    Public MustOverride ReadOnly Property LeftRestraintIn() As Boolean
    Public MustOverride ReadOnly Property LiftOverride() As Boolean

    Public MustOverride ReadOnly Property EStop() As Boolean
    Public MustOverride ReadOnly Property RollersMoving() As Boolean
    Public MustOverride Property AbsorberEnabled() As Boolean


    ''' <summary>
    ''' Sets the state of the specified Lift on the dynamometer 
    ''' </summary>
    ''' <param name="State"></param>
    ''' <remarks></remarks>
    Public MustOverride Sub SetLift(ByVal State As LiftState, Optional ByVal TargetAxle As Axle = Dyn.Axle.All)

    ''' <summary>
    ''' Starts or stops the motor on the dynamometer.
    ''' </summary>
    ''' <param name="State">Value to set the motor state</param>
    ''' <remarks></remarks>
    Public MustOverride Sub SetMotor(ByVal State As MotorState)

    ''' <summary>
    ''' Starts and stops the motor and sets torque 
    ''' </summary>
    Public MustOverride Sub SetTorque(ByVal Torque As Double, ByVal Units As Elledor.Data.UnitConversion.Torque.TorqueUnits)

    Public MustOverride Function StartTest(ByVal TestType As DynTestType, ByVal Inertia As Integer, ByVal PowerHp50 As Double, ByVal TireLossHp50 As Double, Optional ByVal DriveAxleWeight As Integer = 0, Optional ByVal ASM5015HP As Double = 0.0, Optional ByVal ASM5015GTRLHP As Double = 0.0, Optional ByVal ASM2525HP As Double = 0.0, Optional ByVal ASM2525GTRLHP As Double = 0.0) As Boolean
    '********************************************************************************************************************************
    ' END - MustOverride properties and methods.
    '********************************************************************************************************************************

    Public Sub New()

        '* Get Config
        MyConfig = Global.QUARENO.Config.GetInstance(CommonData.PrimaryConfigFile, True)

        ' When a key is missing from config, the field initializer value is kept. That is 2000 lb
        ' for inertia and 8.573 in for roll diameter.
        MyInertiaPounds = MyConfig.ReadDouble(CommonData.ConfigSection, "Inertia", MyInertiaPounds, 0)
        MyRollDiameterInches = MyConfig.ReadDouble(CommonData.ConfigSection, "RollDiameter", MyRollDiameterInches, 0)

        ' This must run after RollDiameter is read from config, so the factor reflects the
        ' configured diameter rather than the field default.
        MyTorqueToHPConversionFactor = CalculateTorqueToHPConversionFactor(MyRollDiameterInches)

        '* Default on/off for weight scale functionality
        MyHasWeightScale = MyConfig.ReadBoolean(CommonData.ConfigSection, "HasWeightScale", MyHasWeightScale)

        '* Reset/open log
        InitLog("OnCreate")

        ' InitLog must run before this first WriteLog.
        WriteLog(LogLevels.Alert, "OnCreate", "Dyne-'" & Me.GetType.Name & "' CfgIner:" & MyInertiaPounds.ToString("0") &
                 " CfgRD:" & MyRollDiameterInches.ToString("0.00") & " HasWght:" & MyHasWeightScale.ToString)

        ' The property collection is created only at the end of construction. SetProperty and
        ' GetProperty rely on it being non-null.
        MyPropertyCollection = New PropertyCollection

    End Sub

#Region "OPTIONAL ADDITIONS"


    ''' <summary>
    ''' By default the base class reports an empty queue.
    ''' </summary>
    Public Overridable ReadOnly Property CurrentCommandQueueCount() As Integer

        Get

            Return (0)

        End Get

    End Property

    ''' <summary>
    ''' Sets the most current Discrete Error state.  This value is used to determine if
    ''' the dynamometer is in an ALARM error condition.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable Property LastDynError() As DynErrors

        Get
            ' The base class always reports no error, and the setter discards the value it is
            ' given.
            Return (DynErrors.ERROR_NO_ERROR)
        End Get

        Set(ByVal Value As DynErrors)

        End Set

    End Property

    Public ReadOnly Property HasWeightScale() As Boolean

        Get
            ' This is fixed at construction from the HasWeightScale config key. The default is
            ' False.
            Return (MyHasWeightScale)
        End Get

    End Property

    Public Overridable Property RollDiameter(Optional ByVal Units As Length.LengthUnits = Length.LengthUnits.LengthUnitsInches) As Double

        Get
            Dim dRollDiameter As Double


            dRollDiameter = Length.Convert(MyRollDiameterInches, Length.LengthUnits.LengthUnitsInches, Units)
            ' This logs the stored inches value, not the converted value that is returned.
            WriteLog(LogLevels.Error, "RollDiameter", Me.GetType.Name & "-Get:" & MyRollDiameterInches.ToString("00.00"))
            Return (dRollDiameter)

        End Get

        Set(ByVal value As Double)

            MyRollDiameterInches = Length.Convert(value, Units, Length.LengthUnits.LengthUnitsInches)
            ' Diameters outside 1 to 25 inches fall back to 8.573. The value read from config in
            ' the constructor does not get this range check.
            If (MyRollDiameterInches < 1 Or MyRollDiameterInches > 25) Then
                MyRollDiameterInches = 8.573
            End If
            ' The factor is recomputed whenever the diameter changes. Otherwise, power and torque
            ' conversions would keep using the old diameter.
            MyTorqueToHPConversionFactor = CalculateTorqueToHPConversionFactor(MyRollDiameterInches)
            WriteLog(LogLevels.Error, "RollDiameter", Me.GetType.Name & "-Set:" & MyRollDiameterInches.ToString("00.00"))

        End Set

    End Property

    ''' <summary>
    ''' Gets or sets the current interia of the rollers.
    ''' </summary>
    ''' <param name="Units"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Inertia(ByVal Units As Weight.WeightUnits) As Double

        Get

            Return (Weight.Convert(MyInertiaPounds, Weight.WeightUnits.WeightUnitsPounds, Units))

        End Get

        Set(ByVal value As Double)

            ' Inertia is stored in pounds with no range check. Any value the caller converts is
            ' accepted.
            MyInertiaPounds = Weight.Convert(value, Units, Weight.WeightUnits.WeightUnitsPounds)

        End Set

    End Property

    ''' <summary>
    ''' Default implementation for derived classes is to compute
    ''' the parasitics loss based on this <see cref="Dyn">Dynamometer</see>'s 
    ''' current <see cref="Speed">Speed</see>.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property ParasiticTorque(ByVal Units As Elledor.Data.UnitConversion.Torque.TorqueUnits) As Double

        Get

            Dim dTorque As Double = 0.0

            Dim dSpeed As Double = 0.0

            dSpeed = Me.Speed(Elledor.Data.UnitConversion.Speed.SpeedUnits.SpeedUnitsMph)
            ' Below 0.1 mph the parasitic torque is reported as 0. This keeps the
            ' horsepower-to-torque division away from near-zero speeds.
            If (dSpeed > 0.1) Then

                ' This always uses the hidden curve. Speed is read a second time here, so the
                ' value used can differ from dSpeed.
                dTorque = ComputeParasiticsTorqueLbFt(Me.Speed(Elledor.Data.UnitConversion.Speed.SpeedUnits.SpeedUnitsMph), ParasiticsVisibility.Hidden)
                dTorque = Elledor.Data.UnitConversion.Torque.Convert(dTorque, Elledor.Data.UnitConversion.Torque.TorqueUnits.TorqueUnitsFootPounds, Units)

            End If

            Return (dTorque)

        End Get

    End Property

    Public Overridable ReadOnly Property IsBusy(Optional ByVal sLocation As String = "") As Boolean

        '* Assume NOT Busy
        Get

            ' The base class never reports busy, and sLocation is not used.
            Return (False)

        End Get

    End Property

    ''' <summary>
    ''' If not overridden this has no value
    ''' </summary>
    ''' <param name="Units"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property PAUCommand(ByVal Units As Elledor.Data.UnitConversion.Torque.TorqueUnits) As Double

        Get

            Return (0.0)

        End Get

    End Property


    Public Overridable ReadOnly Property Power(ByVal Units As Global.QUARENO.Elledor.Data.UnitConversion.Power.PowerUnits) As Double

        Get
            Dim dConvertedPower As Double
            '* Deafault implementation for all derived clases is to compute
            '* power based on the current value for speed and torque.
            dConvertedPower = Elledor.Data.UnitConversion.Power.Convert(ComputeHorsePowerFromTorqueLbFt(Speed(Elledor.Data.UnitConversion.Speed.SpeedUnits.SpeedUnitsMph),
                                            Torque(Elledor.Data.UnitConversion.Torque.TorqueUnits.TorqueUnitsFootPounds)),
                                            Global.QUARENO.Elledor.Data.UnitConversion.Power.PowerUnits.PowerUnitsHorsePower,
                                            Units)

            Return (dConvertedPower)

        End Get

    End Property

    ''' <summary>
    ''' If not overridden this has no value
    ''' </summary>
    ''' <param name="Units"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property BearingTemperature(ByVal Units As Temperature.TemperatureUnits) As Double

        Get

            '* Assume a Temperature that is bad so that non-temp dyno bases is stand out in a bogus temperature reading
            Return (-999.9)

        End Get

    End Property


#End Region

    ''' <summary>
    ''' Returns the most current motor status from the dynamometer.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property CurrentMotorStatus() As Dyn.MotorStatus
        Get

            '* By default ALL derived classes will always return an 
            '* unknown state.
            Return (Dyn.MotorStatus.Unknown)

        End Get
    End Property

    ''' <summary>
    ''' Returns the current direction of the rollers.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property CurrentRollDirection() As Dyn.RollDirection
        Get
            '* By default ALL derived classes will always return an 
            '* unknown state.
            Return (Dyn.RollDirection.Unknown)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of milliseconds (to 0.001 accuracy) since
    ''' the dynamometer last provided state information over the
    ''' communciation interface.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property TimeSinceLastDataUpdate() As Single
        Get
            '* By default ALL derived classes will always return an 
            '* unknown state.
            Return (0)
        End Get
    End Property

    ''' <summary>
    ''' Called to initiate the Zero calibration process of the 
    ''' specified channel.
    ''' </summary>
    ''' <param name="signal">Signal to ZERO, or Nothing for both torque channels</param>
    ''' <remarks></remarks>
    Public Overridable Sub CalZero(ByVal signal As DynSignal?)

        '* By default all derived classes perform no function for this method
        '* Derived classes must override this method if they require the function.

        '* Deliberately empty

    End Sub

    ''' <summary>
    ''' Called to initiate the Span calibration proccess of the 
    ''' specified channel whith the value given.
    ''' </summary>
    ''' <param name="Signal">Signal to Span</param>
    ''' <param name="Value">Value to which signal is Spanned</param>
    ''' <remarks></remarks>
    Public Overridable Sub CalSpan(ByVal Signal As DynSignal, ByVal Value As Double)

        '* By default all derived classes perform no function for this method
        '* Derived classes must override this method if they require the function.

        '* Deliberately empty

    End Sub

    ''' <summary>
    ''' Set or Toggle the current rotation of the motor on 
    ''' the dynamometer.
    ''' </summary>
    ''' <param name="Direction">The new direction of the motor.</param>
    ''' <remarks></remarks>
    Public Overridable Sub SetMotorDirection(ByVal Direction As MotorDirection)

        '* By default all derived classes perform no function for this method
        '* Derived classes must override this method if they require the function.

        '* Deliberately empty

    End Sub

    ''' <summary>
    ''' Enable or Disaable the use of the PAU on the 
    ''' dynamometer.
    ''' </summary>
    ''' <param name="Enabled">
    ''' True if the augmented  (PAU) is to be enabled,
    ''' False if the augmented braking is to be disabled.
    ''' </param>
    ''' <remarks></remarks>
    Public Overridable Sub SetAugmentedBraking(ByVal Enabled As Boolean)

        '* By default all derived classes perform no function for this method
        '* Derived classes must override this method if they require the function

        '* Deliberately empty

    End Sub

    ''' <summary>
    ''' Stop/Cancel any test that is running.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub StopTest()

        '* By default all derived classes perform no function for this method
        '* Derived classes must override this method if they require the function.

        '* Deliberately empty

    End Sub

    ''' <summary>
    ''' Issues an IMMEDIATE command to the Dynamometer to stop 
    ''' all rollers regardless of their current state or the
    ''' current state/condition of the test.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub EmergencyStop()

        '* By default all derived classes perform no function for this method
        '* Derived classes must override this method if they require the function.

        '* Deliberately empty

    End Sub


    ''' <summary>
    ''' Provides access to the COEFFICIENT of the parasitics loss equation.  The parasitic
    ''' loss is the amount of torque, expressed in foot-pounds, lost due to non-powered
    ''' losses.  The loss equation the Dynamomter implementation should support should be
    ''' the form f(speed)=A[0]+Math.Pow(speed,1)*A[1]+Math.Pow(speed,2)*A[2]....
    ''' The coefficients of the equation allow the software to dynamically compensate
    ''' for power of devices such as test-tracks, dyno-drums, etc.  Implemenations
    ''' of dynamometers are expected to provided means for setting and storing
    ''' the coefficients.
    ''' </summary>
    ''' <param name="Index">Ordinal index of the coefficient to be read / written.</param>
    ''' <param name="Visibility">Should or should not the values be viewed by the USER.</param>
    ''' <value></value>
    ''' <returns>The coefficient at the ordinal position specified.</returns>
    ''' <remarks></remarks>
    Public Property ParasiticLossCoefficient(ByVal Index As Integer,
                                             ByVal Visibility As ParasiticsVisibility,
                                             Optional ByVal TorqueFlag As Boolean = False) As Double

        Get

            Dim dCoeff As Double = 0
            Dim nPos As Integer


            Dim strDID As String = Visibility.ToString
            ' Enum names contain no '.', so strDID stays "Visible" or "Hidden" as it is.
            nPos = strDID.LastIndexOf("."c)
            If (nPos >= 0) Then
                strDID = strDID.Substring(nPos)
            End If

            ' Every read of a coefficient reloads the torque flag from config. The parasitics
            ' methods read the coefficients before they test MyParasiticsTorqueFlag, so the flag
            ' they see is the stored one.
            MyParasiticsTorqueFlag = MyConfig.ReadBoolean(CommonData.ConfigSection, Me.GetType.Name & "_TorqueFlag", False)

            ' These values are defaults only for the simulator's hidden curve, used when the
            ' config has no stored value. Every other type, and any index above 2, defaults to 0.
            If (Me.GetType.Name = "DynSimulator" And Visibility = ParasiticsVisibility.Hidden) Then
                If (Index = 0) Then dCoeff = 0.5
                If (Index = 1) Then dCoeff = 0.02
                If (Index = 2) Then dCoeff = 0.0002
            End If

            '* Return the value with a default of 0
            Return (MyConfig.ReadDouble(CommonData.ConfigSection, String.Format("ParasiticData/{1}/{2}_A{0}",
                                                                      Index,
                                                                      strDID,
                                                                      Me.GetType.Name),
                                        dCoeff, 0))


        End Get

        Set(ByVal value As Double)

            Dim nPos As Integer

            Dim strDID As String = Visibility.ToString
            nPos = strDID.LastIndexOf("."c)
            If (nPos >= 0) Then
                strDID = strDID.Substring(nPos)
            End If

            ' TorqueFlag defaults to False. Setting any coefficient without passing it switches
            ' the whole curve back to horsepower mode and saves that choice.
            MyParasiticsTorqueFlag = TorqueFlag
            ' The flag is written as the text "True" or "False", which ReadBoolean parses back in
            ' the getter.
            MyConfig.WriteText(CommonData.ConfigSection, Me.GetType.Name & "_TorqueFlag", MyParasiticsTorqueFlag.ToString, 0)
            MyConfig.WriteText(CommonData.ConfigSection, String.Format("ParasiticData/{1}/{2}_A{0}",
                                                                       Index,
                                                                       strDID,
                                                                       Me.GetType.Name), value.ToString, 0)

        End Set

    End Property

    Public Property ParasiticLossBearingTemperature(ByVal Units As Temperature.TemperatureUnits) As Double

        Get
            Dim dTempCoeff As Double

            ' The bearing temperature is stored in Fahrenheit. The default is 72 °F when no value
            ' is stored.
            dTempCoeff = MyConfig.ReadDouble(CommonData.ConfigSection, String.Format("ParasiticData/{0}_BearingTemperature", Me.GetType.Name), 72, 0)
            dTempCoeff = Temperature.ConvertTemperature(dTempCoeff, Temperature.TemperatureUnits.TemperatureUnitsFahrenheit, Units)

            Return (dTempCoeff)

        End Get

        Set(ByVal value As Double)

            Dim dValue As Double

            dValue = Temperature.ConvertTemperature(value, Units, Temperature.TemperatureUnits.TemperatureUnitsFahrenheit)
            ' The value is saved rounded to two decimals, so reading it back may differ slightly
            ' from what was set.
            MyConfig.WriteText(CommonData.ConfigSection, String.Format("ParasiticData/{0}_BearingTemperature", Me.GetType.Name), dValue.ToString("0.00"), 0)


        End Set

    End Property

    ''' <summary>
    ''' Gets or sets the date and time that the parasitic loss information is generated/calculated.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ParasiticLossDateTime() As Date

        Get
            Dim dValue As Date
            ' When no time is stored, this returns the current time. A curve that was never
            ' timestamped therefore reads as just generated.
            dValue = MyConfig.ReadDateTime(CommonData.ConfigSection, String.Format("ParasiticData/{0}_DateTime", Me.GetType.Name), Date.Now)
            Return (dValue)
        End Get

        Set(ByVal value As Date)

            MyConfig.WriteDateTime(CommonData.ConfigSection, String.Format("ParasiticData/{0}_DateTime", Me.GetType.Name), value, 0)
        End Set

    End Property

    ''' <summary>
    ''' Will return and HorsePower value.  If coeffeiciens are for TORQUE HP will be computed.
    ''' If coefficients are for HORSEPOWER then THAT value will simply be returned.
    ''' </summary>
    ''' <param name="Speed"></param>
    ''' <param name="Visibility"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property ComputeParasiticsHp(ByVal Speed As Double,
                                                             ByVal Visibility As ParasiticsVisibility) As Double

        Get

            '* Assume torque or power
            Dim Value As Double = ComputeParasiticsLoss(Speed, Visibility)

            ' In torque mode the curve value is lb-ft and is converted to hp. At or below 0.01 mph
            ' this gives 0.
            If (MyParasiticsTorqueFlag = True) Then
                Value = ComputeHorsePowerFromTorqueLbFt(Speed, Value)
            Else
                '* Noting to do.  The TorqueFlag is set by by EITHER the test 
                '* program or by the DYNSPY's ethernet setup screen
                '* Value is already hp. 
            End If

            Return (Value)
        End Get


    End Property

    ''' <summary>
    ''' Will return and TORQUE value.  If coeffeiciens are for TORQUE then THAT value will simply be returned.
    ''' If coefficients are HORSEPOWER, then torque will be computered. 
    ''' </summary>
    ''' <param name="Speed"></param>
    ''' <param name="Visibility"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property ComputeParasiticsTorqueLbFt(ByVal Speed As Double,
                                                           ByVal Visibility As ParasiticsVisibility) As Double
        Get

            '* Assume torque or power
            Dim Value As Double = ComputeParasiticsLoss(Speed, Visibility)

            ' In horsepower mode the stored curve gives hp and is converted to torque at this
            ' speed. At or below 0.01 mph that conversion returns 0.
            If (MyParasiticsTorqueFlag = True) Then
                '* Nothing to do.  The TorqueFlag is set by by EITHER the test 
                '* program or by the DYNSPY's ethernet setup screen
                '* Value is already torque
            Else
                Value = ComputeTorqueLbFtFromHorsePower(Speed, Value)
            End If

            Return (Value)
        End Get

    End Property

    Private Function ComputeParasiticsLoss(ByVal Speed As Double,
                       ByVal Visibility As ParasiticsVisibility) As Double

        '* Allow for up to three coefficents in the equation.
        '* Equation has the form Y[Torque or HP] = A[0] + x[Speed]*A[1] + x2[Speed]*A[2]

        Dim Value As Double

        For i = 0 To 2
            ' Speed ^ 0 is 1, so A0 applies even at zero speed. For example, coefficients 0.5,
            ' 0.02 and 0.0002 at 50 mph give 0.5 + 1.0 + 0.5 = 2.0.
            Value += ParasiticLossCoefficient(i, Visibility) * (Speed ^ i)
        Next

        ' A curve that dips below zero is clamped, so the loss is never negative.
        If (Value < 0) Then Value = 0

        Return (Value)

    End Function

    ''' <summary>
    ''' Returns the COLLECTION OF PROPERTIES assigned to the Dynamomter.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Properties() As PropertyCollection
        Get
            Return (MyPropertyCollection)
        End Get
    End Property
    ''' <summary>
    ''' Sets the value of the specified property.  If the property doesn't currently exists
    ''' it will first be added to the list of properties.
    ''' </summary>
    ''' <param name="Name">
    ''' Name of the property to set.
    ''' </param>
    ''' <param name="Value">
    ''' Value or of the property.
    ''' </param>
    ''' <remarks></remarks>
    Protected Sub SetProperty(ByVal Name As String,
                              ByVal Value As Object)


        Dim Prop As [Property]

        '* Look to see if the property has already been created.
        Try
            ' Item throwing an exception is the "not found" signal. A new property is then created
            ' and added under its name.
            Prop = MyPropertyCollection.Item(Name)
        Catch ex As Exception
            Prop = New [Property](Name, Value)
            MyPropertyCollection.Add(Prop)
        End Try

        Try

            '* Set the value of the property.
            Prop.SetValue(Value)

        Catch ex As Exception
            WriteLog(LogLevels.Alert, "SetProperty", "ex:'" & ex.Message & "'")
            ' MsgBox is modal, so the calling thread waits here until the box is dismissed.
            MsgBox("Error setting dyn property value '" & ex.Message & "'")
        End Try

    End Sub

    ''' <summary>
    ''' Retreives the current value of a property that has been previously 
    ''' set.  This method will first loop through the collection of exiting
    ''' properties that the driver has built.  If teh requested propperty doesn't
    ''' exist then the return valuyeb will be false indicating a failure to retieve
    ''' the requested property.
    ''' </summary>
    ''' <param name="Name">
    ''' Name of the property to be retreived.
    ''' </param>
    ''' <param name="Value">
    ''' The current value of the property.
    ''' </param>
    ''' <returns>
    ''' A boolean value of TRUE on a successful retreival of the property or
    ''' FALSE if the property is not found.
    ''' </returns>
    ''' <remarks></remarks>
    Protected Function GetProperty(ByVal Name As String,
                                   ByRef Value As Object) As Boolean

        Dim RetVal As Boolean = False

        ' This is a linear scan, and the first property with a matching name wins. When no match
        ' exists, Value is left exactly as the caller passed it.
        For Each Prop As [Property] In Me.MyPropertyCollection
            If (Prop.Name = Name) Then

                Value = Prop.Value
                RetVal = True

                Exit For

            End If
        Next

        Return (RetVal)

    End Function

    ''' <summary>
    ''' Initiates a ferish of all current property values.
    ''' </summary>
    ''' <remarks>
    ''' Derived classes should override this method, if they support RS232 reading
    ''' of properties, and issues a command to read the values.
    ''' </remarks>
    Public Overridable Sub RefreshProperies()

        '* By default no values are retrived from the dynamometer.


    End Sub


    ''' <summary>
    ''' Gets torque based on horse power and speed.
    ''' </summary>
    ''' <param name="SpeedMph">Speed in miles per hour.</param>
    ''' <param name="HorsePower">Horse Power.</param>
    ''' <returns>Torque in Foot Pounds.</returns>
    ''' <remarks></remarks>
    Public Function ComputeTorqueLbFtFromHorsePower(ByVal SpeedMph As Double, ByVal HorsePower As Double) As Double

        Dim TorqueLbFt As Double = 0
        ' At or below 0.01 mph the torque is 0 instead of a division by a tiny speed. For example,
        ' 37.33 hp at 50 mph with a factor of 133.95 gives about 100 lb-ft.
        If SpeedMph > 0.01 Then TorqueLbFt = HorsePower * MyTorqueToHPConversionFactor / SpeedMph

        ' Above 0.01 mph, an infinite result can come only from an infinite or huge input. It is
        ' reported as 0 instead.
        If (Double.IsInfinity(TorqueLbFt)) Then
            TorqueLbFt = 0.0
        End If

        Return (TorqueLbFt)

    End Function

    ''' <summary>
    ''' This takes the same inputs as ComputeTorqueLbFtFromHorsePower, but with horsepower first and
    ''' speed second. Watch the argument order when switching between the two.
    ''' </summary>
    Public Function ComputeTorqueFtLb(ByVal HorsePower As Double, ByVal SpeedMph As Double) As Double

        Return (ComputeTorqueLbFtFromHorsePower(SpeedMph, HorsePower))

    End Function


    ''' <summary>
    ''' Gets horse power based on torque and speed.
    ''' </summary>
    ''' <param name="SpeedMph">Speed in miles per hour.</param>
    ''' <param name="TorqueFtLbs">Torque in Foot Pounds.</param>
    ''' <returns>Power in Horse Power.</returns>
    ''' <remarks>This method introduces rounding error.</remarks>
    Public Function ComputeHorsePowerFromTorqueLbFt(ByVal SpeedMph As Double, ByVal TorqueFtLbs As Double) As Double

        Dim HorsePower As Double = 0
        '* We don't want to compute horse power if the speeds are too low
        If SpeedMph > 0.01 Then
            '* Otherwise, compute horse power based on torque and speed
            HorsePower = TorqueFtLbs * SpeedMph / MyTorqueToHPConversionFactor
        End If

        '* Return computed horse power.
        Return HorsePower

    End Function

    ''' <summary>
    ''' Calculates a engineering constant factor to efficientically convert 
    ''' horsepower to torque or torque to hp.  
    ''' </summary>
    ''' <param name="RollDiameterInches"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateTorqueToHPConversionFactor(ByVal RollDiameterInches As Double) As Double

        '* Create a constant that we can use as a factor in our calculations.
        Return (989978.6769992155 * RollDiameterInches / 63360)

    End Function

    ''' <summary>
    ''' This is an immutable reading. Timestamp is in DateTime ticks, the same scale as
    ''' Date.Now.Ticks, and the filters rebuild it with New DateTime(Timestamp).
    ''' </summary>
    Public Structure DataPoint
        Public ReadOnly Value As Double
        Public ReadOnly Timestamp As Long

        Public Sub New(ByVal Value As Double, ByVal Timestamp As Long)
            Me.Value = Value
            Me.Timestamp = Timestamp
        End Sub
    End Structure

    ''' <summary>
    ''' Filters the data given with the options set.
    ''' </summary>
    ''' <param name="sFilterType"></param>
    ''' <param name="InDataPoints"></param>
    ''' <param name="StandardDeviationTrigger"></param>
    ''' <param name="MedianSize"></param>
    ''' <param name="MaxNewReadingDeltaMS"></param>
    ''' <param name="MaxHistoryDeltaMS"></param>
    ''' <param name="sLogID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DynFilterDataPoint(ByVal sFilterType As String,
                                   ByRef InDataPoints() As DataPoint,
                                   Optional StandardDeviationTrigger As Double = 2.0,
                                   Optional MedianSize As Integer = 0,
                                   Optional MaxNewReadingDeltaMS As Long = 2000,
                                   Optional MaxHistoryDeltaMS As Long = 15000,
                                   Optional sLogID As String = "") As DataPoint

        Dim RetVal As New DataPoint(0, Date.Now.Ticks)
        Dim CurTicks As Long = Date.Now.Ticks

        ' A Nothing or empty array returns value 0, stamped with the current time.
        If (Not IsNothing(InDataPoints) AndAlso InDataPoints.Length > 0) Then

            '* By default the filtered 
            RetVal = InDataPoints(0)
            ' Any exception is logged, and the caller still receives the raw newest reading set
            ' just above.
            Try

                '* Convert the data array to just the Double values
                Dim DoubleDataPoints(0 To InDataPoints.Length - 1) As Double
                Dim DoubleSum As Double = 0.0
                ' These start values only feed the log line. Readings beyond plus or minus 999999
                ' would make Min or Max show the start value.
                Dim DoubleMin As Double = 999999
                Dim DoubleMax As Double = -999999

                '* Standard deviation fields
                Dim DeviationSum As Double = 0.0
                Dim StandardDeviation As Double = 0.0

                For i = 0 To DoubleDataPoints.Length - 1
                    DoubleDataPoints(i) = InDataPoints(i).Value
                Next

                '* Validate that the data to be selected is fresh and not old
                Dim NewReadingTimeDeltaMS = (CurTicks - InDataPoints(LBound(InDataPoints)).Timestamp) / TimeSpan.TicksPerMillisecond
                ' The array is newest first, so this is the newest timestamp minus the oldest.
                Dim HistoryTimeDeltaMS = (InDataPoints(LBound(InDataPoints)).Timestamp - InDataPoints(UBound(InDataPoints)).Timestamp) / TimeSpan.TicksPerMillisecond

                '* The newst reading should be HOT and the total reading window should no t be stale
                If (NewReadingTimeDeltaMS <= MaxNewReadingDeltaMS And
                           HistoryTimeDeltaMS <= MaxHistoryDeltaMS) Then

                    '* Compute aggregate values
                    For Each singleValue In DoubleDataPoints
                        DoubleSum += singleValue
                        If (singleValue > DoubleMax) Then DoubleMax = singleValue
                        If (singleValue < DoubleMin) Then DoubleMin = singleValue
                    Next

                    '* Compute the average of the data
                    DoubleSum /= DoubleDataPoints.Length

                    '* Compute the Standard Deviation
                    For Each singleValue In DoubleDataPoints
                        ' At this point DoubleSum holds the mean, not the sum.
                        DeviationSum += (singleValue - DoubleSum) * (singleValue - DoubleSum)
                    Next

                    ' Sample variance divides by n - 1. A single point divides by 1 instead, to
                    ' avoid dividing by zero. For example, values 1 and 3 have mean 2 and
                    ' deviation sum 2, which gives variance 2 and SD about 1.414.
                    If (InDataPoints.Length <= 1) Then
                        StandardDeviation = DeviationSum
                    Else
                        StandardDeviation = DeviationSum / (InDataPoints.Length() - 1)
                    End If
                    ' The variance is never negative, so this guard only skips the square root of
                    ' zero, which is 0 anyway.
                    If (StandardDeviation > 0) Then StandardDeviation = Math.Sqrt(StandardDeviation)

                    ' When no size is given, half the array is used. VB rounds the Double result
                    ' to even when storing it in an Integer: 5 points give 2.5, which becomes 2,
                    ' and 7 points give 3.5, which becomes 4.
                    If (MedianSize <= 0) Then MedianSize = InDataPoints.Length / 2

                    '* Only filter if the standard deviation is greater than 
                    If (StandardDeviation > StandardDeviationTrigger) Then       'Magnitude

                        ' ToUpper makes the type match case-insensitive. For example, "median" and
                        ' "Med" both select the median.
                        If (sFilterType.ToUpper.Contains("MED")) Then
                            RetVal = DataPointMedian(InDataPoints, MedianSize, sLogID)
                        End If

                        ' This check runs after the median check. A type string containing both
                        ' "MED" and "AV" therefore returns the average.
                        If (sFilterType.ToUpper.Contains("AV")) Then
                            RetVal = DataPointAverage(InDataPoints, MedianSize, sLogID)
                        End If

                    End If
                    ' This logs only when the freshness window passed. Stale input returns
                    ' silently.
                    WriteLog(LogLevels.Warning, "FilterDataPoint", sLogID &
                                  "Cnt:" & DoubleDataPoints.Length.ToString("00") &
                                  " Mn:" & DoubleMin.ToString("+000.00;-000.00") &
                                  " Mx:" & DoubleMax.ToString("+000.00;-000.00") &
                                  " A:" & DoubleSum.ToString("+000.00;-000.00") &
                                  " SD:" & StandardDeviation.ToString("0.000") &
                                  " (" & StandardDeviationTrigger.ToString("0.000") & ")" &
                                  "  S0:" & InDataPoints(0).Value.ToString("+000.00;-000.00") &
                                  " Ret:" & RetVal.Value.ToString("+000.00;-000.00") &
                                  " @ " & New DateTime(RetVal.Timestamp).ToString("HH:mm:ss.ff") &
                                  "  Typ:'" & sFilterType & "'")
                End If

            Catch ex As Exception
                WriteLog(LogLevels.Alert, "FilterDataPoint", sLogID & "ex:'" & ex.Message & "'")
            End Try
        End If

        Return (RetVal)

    End Function

    Public Function DataPointMedian(ByRef InDataPoints() As DataPoint, ByVal MedianSize As Integer, Optional ByRef sLogID As String = "") As DataPoint

        Dim RetVal As New DataPoint(0, Date.Now.Ticks)
        Dim pos1 As Integer, pos2 As Integer, i As Integer
        Dim sInDataSize As String = "Nothing"

        If (Not IsNothing(InDataPoints)) Then
            sInDataSize = InDataPoints.Length.ToString("0")
            sInDataSize &= " (00:" & InDataPoints(0).Value.ToString("0.00") & " @ " & New Date(InDataPoints(0).Timestamp).ToString("HH:mm:ss.ff")
            If (InDataPoints.Length > 1) Then
                sInDataSize &= " "
                For i = 1 To InDataPoints.GetUpperBound(0)
                    sInDataSize &= "," & InDataPoints(i).Value.ToString("0.00")
                Next
            End If
            sInDataSize &= ")"
        End If

        WriteLog(LogLevels.Notice, "DataPointMedian", sLogID & "InLen:" & sInDataSize & "   Size:" & MedianSize.ToString("0"))

        ' A size of 0 or less skips the median entirely and returns value 0, stamped with the
        ' current time.
        If (Not IsNothing(InDataPoints) AndAlso InDataPoints.Length > 0 And MedianSize > 0) Then

            '* By default the filtered 
            RetVal = InDataPoints(0)
            Try

                '* Array size can NOT be larger that MORE than the size of InData
                If (MedianSize > InDataPoints.Length) Then
                    ' Only the first MedianSize points are used. A size larger than the array is
                    ' cut down to the array length.
                    MedianSize = InDataPoints.Length
                End If

                '* Convert the data array to just the Double values
                Dim DoubleDataPoints(0 To MedianSize - 1) As Double

                For i = 0 To UBound(DoubleDataPoints)
                    DoubleDataPoints(i) = InDataPoints(i).Value
                Next

                Array.Sort(DoubleDataPoints)

                If (DoubleDataPoints.Length Mod 2 <> 0) Then
                    ' For an odd count the middle index is exact. For example, 5 values give
                    ' UBound 4, so pos1 and pos2 are both 2, and the average of the two picks is
                    ' that middle value.
                    pos1 = DoubleDataPoints.GetUpperBound(0) / 2
                    pos2 = pos1
                Else
                    ' For an even count the two middle indexes: 4 values give UBound 3, so pos1 is
                    ' 2 and pos2 is 1.
                    pos1 = DoubleDataPoints.GetUpperBound(0) \ 2 + 1
                    pos2 = DoubleDataPoints.GetUpperBound(0) \ 2
                    If (pos2 < 0) Then
                        pos2 = pos1
                    End If
                End If

                ' The result takes the timestamp of InDataPoints(0), not of the reading that
                ' supplied the median value.
                RetVal = New DataPoint((DoubleDataPoints(pos1) + DoubleDataPoints(pos2)) / 2, InDataPoints(0).Timestamp)

            Catch ex As Exception
                WriteLog(LogLevels.Alert, "DataPointMedian", sLogID & "ex:'" & ex.Message & "'")
            End Try
        End If
        WriteLog(LogLevels.Warning, "DataPointMedian", sLogID & "Ret:" & RetVal.Value.ToString("0.00") &
                " @ " & New Date(RetVal.Timestamp).ToString("HH:mm:ss.ff"))
        Return (RetVal)

    End Function

    Public Function DataPointAverage(ByRef InDataPoints() As DataPoint, ByVal AverageSize As Integer, Optional ByRef sLogID As String = "") As DataPoint

        Dim RetVal As New DataPoint(0, Date.Now.Ticks)
        Dim Sum As Double, i As Integer
        Dim sInDataSize As String = "Nothing"

        If (Not IsNothing(InDataPoints)) Then
            sInDataSize = InDataPoints.Length.ToString("0")
            sInDataSize &= " (00:" & InDataPoints(0).Value.ToString("0.00") & " @ " & New Date(InDataPoints(0).Timestamp).ToString("HH:mm:ss.ff")
            If (InDataPoints.Length > 1) Then
                sInDataSize &= " "
                For i = 1 To InDataPoints.GetUpperBound(0)
                    sInDataSize &= "," & InDataPoints(i).Value.ToString("0.00")
                Next
            End If
            sInDataSize &= ")"
        End If

        WriteLog(LogLevels.Notice, "DataPointAverage", sLogID & "InLen:" & sInDataSize & "   Size:" & AverageSize.ToString("0"))

        ' A size of 0 or less skips averaging and returns value 0, stamped with the current time.
        If (Not IsNothing(InDataPoints) AndAlso InDataPoints.Length > 0 And AverageSize > 0) Then

            '* By default the filtered 
            RetVal = InDataPoints(0)
            Try

                '* Array size can NOT be larger that MORE than the size of InData
                If (AverageSize > InDataPoints.Length) Then
                    AverageSize = InDataPoints.Length
                End If

                Sum = 0.0
                For i = 0 To AverageSize - 1
                    Sum += InDataPoints(i).Value
                Next
                ' This is the mean of the first AverageSize points, timestamped from index 0. For
                ' example, values 2, 4, 6, 8 with size 3 give 4.
                RetVal = New DataPoint(Sum / AverageSize, InDataPoints(0).Timestamp)

            Catch ex As Exception
                WriteLog(LogLevels.Alert, "DataPointAverage", sLogID & "ex:'" & ex.Message & "'")
            End Try
        End If
        WriteLog(LogLevels.Warning, "DataPointAverage", sLogID &
                 "Ret:" & RetVal.Value.ToString("0.00") &
                " @ " & New Date(RetVal.Timestamp).ToString("HH:mm:ss.ff"))
        Return (RetVal)

    End Function

#Region "Shared SM Interface functionality"


    ''' <summary>
    '''Retrieves the current value of the inertia 
    ''' </summary>
    Public Overridable ReadOnly Property SMInertia(ByVal Units As Weight.WeightUnits) As Single
        Get
            '* -1 shoudl Be undefined
            Return (-1.0)
        End Get
    End Property

    ''' <summary>
    '''  Retrieves the current parasitic toorque 
    ''' </summary>
    Public Overridable ReadOnly Property SMParasiticsTorque(ByVal Units As Elledor.Data.UnitConversion.Torque.TorqueUnits) As Single
        Get
            '* 0 indicates no parasitics for this dynamometer type
            Return (0.0)
        End Get
    End Property


    ''' <summary>
    ''' Starts/Executes a given test
    ''' </summary>
    ''' <param name="Test"> Index of the test to be run</param>
    Public Overridable Function SMStartTest(ByVal Test As SMTestIndeces) As Boolean

        ' False means the base class does not support this command. Derived classes override it to
        ' act.
        Return (False)

    End Function

    ''' <summary>
    ''' Without an override, NoTest is always reported.
    ''' </summary>
    Public Overridable ReadOnly Property SMCurTest() As SMTestIndeces

        Get

            '* THere is NO test currently running for any dynmometer
            '* unlesss overridden.
            Return (SMTestIndeces.NoTest)

        End Get

    End Property

    Public Overridable ReadOnly Property SMLastTestCompletionStatus() As SMLTCSIndeces

        Get
            ' Without an override, the last test always reads as not run.
            Return (SMLTCSIndeces.LTCSINotRun)
        End Get

    End Property

    ''' <summary>
    ''' Sets the Asm test mode and ASM target settings
    ''' </summary>
    ''' <param name="ASMTestMode">New ASM test type</param>
    ''' <param name="ASM5015TRLHP">True Rated load HP at 50 mph for the ASM 5015 test</param>
    ''' <param name="ASM5015GTRLHP">1.3 Road Load HP at 50 mph for the ASM 5015 test</param>
    ''' <param name="ASM2525TRLHP">True Rated Load HP at 35 mph for the ASM 5015 test</param>
    ''' <param name="ASM2525GTRLHP">1.3 Road Load HP at 35 mph for the ASM 5015 test</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function SMSetASMTestParameters(ByVal ASMTestMode As SMASMTestModeIndeces,
                                               ByVal ASM5015TRLHP As Single, ByVal ASM5015GTRLHP As Single,
                                               ByVal ASM2525TRLHP As Single, ByVal ASM2525GTRLHP As Single) As Boolean

        Return (False)

    End Function

    ''' <summary>
    ''' Sets the Constant Target test mode
    ''' </summary>
    Public Overridable Function SMSetConstantTargetTestingMode(ByVal CTTTestMode As SMCTTModeIndeces) As Boolean

        Return (False)

    End Function

    ''' <summary>
    ''' Set Constant Target Loadtest parameters
    ''' </summary>
    ''' <param name="TargetFtLbs">Target torque in foot pounds</param>
    ''' <remarks></remarks>
    Public Overridable Function SMSetConstantLoadTestParameters(ByVal TargetFtLbs As Single) As Boolean
        Return (False)
    End Function

    ''' <summary>
    ''' Set Constant Speed Test parameters
    ''' </summary>
    ''' <param name="TargetMPH">New Motor speed setting for non speed restriced tests</param>
    ''' <remarks></remarks>
    Public Overridable Function SMSetConstantSpeedTestParameters(ByVal TargetMPH As Single) As Boolean
        Return (False)
    End Function

    ''' <summary>
    ''' Set Constant Power Test parameters
    ''' </summary>
    ''' <param name="TargetHP">Target power in horse power</param>
    ''' <remarks></remarks>
    Public Overridable Function SMSetConstantPowerTestParameters(ByVal TargetHP As Single) As Boolean
        Return (False)
    End Function

    ''' <summary>
    '''  New VSTF test parameters
    ''' </summary>
    ''' <param name="VehicleWeight">Vehicle Weight </param>
    ''' <param name="TRLHPAt50">True Road Load HP at 50 mph</param>
    ''' <param name="GTRLHPAt50">1.3 True Road Load HP at 50 mph</param>
    ''' <remarks></remarks>
    Public Overridable Function SMSetVehSimTestParameters(ByVal VehicleWeight As Single, ByVal TRLHPAt50 As Single, ByVal GTRLHPAt50 As Single) As Boolean

        Return (False)

    End Function


    ''' <summary>
    ''' Sets up the test parameters for a warmup test.
    ''' </summary>
    ''' <param name="WarmupTimeSeconds">New Warmup Time(Seconds)</param>
    Public Overridable Function SMSetWarmupTestParameters(ByVal WarmupTimeSeconds As Single) As Boolean

        Return (False)

    End Function

    ''' <summary>
    ''' Sets up the Parasitics Test parameters
    ''' </summary>
    ''' <param name="NewTopSpeedMPH">Highest allowable speed (MPH) during tests</param>
    ''' <param name="NewBottomSpeedMPH">Lowest allowable speed (MPH) during tests</param>
    Public Overridable Function SMSetParasiticsTestParameters(ByVal NewTopSpeedMPH As Single, ByVal NewBottomSpeedMPH As Single) As Boolean

        Return (False)

    End Function

    ''' <summary>
    ''' Sets up the Coastdown Test parameters
    ''' </summary>
    ''' <param name="NewHiWinHiSpeed">High Speed during the high inertia window</param>
    ''' <param name="NewHiWinLoSpeed">Low Speed during the high inertia window</param>
    ''' <param name="NewHiWinLoadHP">Target Load at Low Speed during the high inertia window</param>
    ''' <param name="NewLoWinHiSpeed">High Speed during the low inertia window</param>
    ''' <param name="NewLoWinLoSpeed">Low Speed during the low inertia window</param>
    ''' <param name="NewLoWinLoadHP">Target Load at Low Speed during the low inertia window</param>
    Public Overridable Function SMSetCoastdownTestParameters(ByVal NewHiWinHiSpeed As Single, ByVal NewHiWinLoSpeed As Single,
                                                             ByVal NewHiWinLoadHP As Single, ByVal NewLoWinHiSpeed As Single,
                                                             ByVal NewLoWinLoSpeed As Single, ByVal NewLoWinLoadHP As Single) As Boolean

        Return (False)

    End Function

    ''' <summary>
    ''' Retrieves the current ASM information from the dyno
    ''' </summary>
    Public Overridable Sub SMGetASMTestParameters(ByRef ASMMode As Byte, ByRef ASM5015TRLHP As Single,
                                  ByRef ASM5015GTRLHP As Single, ByRef ASM2525TRLHP As Single,
                                  ByRef ASM2525GTRLHP As Single)


    End Sub

    ''' <summary>
    ''' Calculates the parasitics at a given speed
    ''' </summary>
    ''' <param name="Speed">Speed at which the parasitics to be calculated</param>
    ''' <param name="Parasitic">Current (Measured) Parasitic Value in foot pounds</param>
    ''' <returns>Calculated parasitics at speed</returns>
    Public Overridable Function SMGetParasiticsAtSpeed(ByVal Speed As Single, ByRef Parasitic As Single, Optional Torque As Boolean = False) As Single
        Return (0.0)
    End Function

    ''' <summary>
    ''' Returns the last calculated parasitics values 
    ''' </summary>
    ''' <param name="PLA">Constant</param>
    ''' <param name="PLB">Linear</param>
    ''' <param name="PLC">Quadratic</param>
    Public Overridable Sub SMGetParasiticsCurve(ByRef PLA As Single, ByRef PLB As Single, ByRef PLC As Single)


    End Sub

    ''' <summary>
    ''' Gets the most recent Coast results
    ''' </summary>
    ''' <param name="HiWinHP"> Load Level of the Hi. Inertia Window in HP</param>
    ''' <param name="HiWinCCDT">Constant Coastdown Time in the Hi. Intertia Window</param>
    ''' <param name="HiWinACDT">Actual Coastdown in the Hi. Inertia window</param>
    ''' <param name="LoWinHP">Load Level of Low Inertia window in HP</param>
    ''' <param name="LoWinCCDT">Cosntant Coastdown Time in the Low Inertia window</param>
    ''' <param name="LoWinACDT">Actual Coastdown Time in the Low Inertia Window</param>
    Public Overridable Sub SMGetCoastdownResults(ByRef HiWinHP As Single, ByRef HiWinCCDT As Single, ByRef HiWinACDT As Single,
                                                 ByRef LoWinHP As Single, ByRef LoWinCCDT As Single, ByRef LoWinACDT As Single)


    End Sub

    ''' <summary>
    ''' Saves the calibration zeros and spans into EEPROM if applicable
    ''' </summary>
    Public Overridable Sub SMSaveCalibrationToFlash()


    End Sub

    Public Overridable Function SMCalLoadCell() As Boolean

        ' The base class performs no load cell calibration and reports failure.
        Return (False)

    End Function

    Public Overridable Function SMCalWeightScale() As Boolean

        ' The base class performs no weight scale calibration and reports failure.
        Return (False)

    End Function

#End Region


#Region "Shared SMInterface Description"


    Public Enum SMASMTestModeIndeces
        ASMTMI5015
        ASMTMI2525

    End Enum


    Public Enum SMCTTModeIndeces
        CTTMIManual
        CTTMITorque
        CTTMISpeed
        CTTMIPower
    End Enum


    Public Enum SMLTCSIndeces
        LTCSINotRun
        LTCSIInProgress
        LTCSIAborted
        LTCSICompleted
    End Enum


    ''' <summary>
    ''' These members are numbered by position and do not line up with DynErrors. For example,
    ''' ErrUnknownCommand is 1 while ERROR_UNKNOWN_COMMAND is 3, so a direct cast between the two
    ''' enums maps the wrong codes.
    ''' </summary>
    Public Enum SMErrConstants
        ErrNoError
        ErrUnknownCommand
        ErrInvalidParameter
        ErrCantRaiseLiftNow
        ErrCantStartMotorNow
        ErrCantStartTestNow
        ErrCantZeroNow
        ErrCantSpanNow
        ErrErrorSavingCalibration
    End Enum


    ''' <summary>
    ''' This enum has a single ASM entry, while DynTestType has ASM5015 and ASM2525. VehSim is 6
    ''' here and 7 in DynTestType.
    ''' </summary>
    Public Enum SMTestIndeces
        NoTest
        Warmup
        Parasitics
        CoastDown
        ConstantTarget
        ASM
        VehSim
    End Enum

#End Region

    <Runtime.Remoting.Contexts.Synchronization()>
    Public Class [Property]
        Inherits Collections.Property

        Public Sub New(ByVal Name As String, ByVal Value As Object)
            MyBase.New(Name, Value)
        End Sub

        Public Sub SetValue(ByVal Value As Object)
            ' This replaces the base class's stored value directly, with no conversion or
            ' validation.
            MyValue = Value
        End Sub

    End Class

    <Runtime.Remoting.Contexts.Synchronization()>
    Public Class PropertyCollection
        Inherits Collections.PropertyCollection

        Public Overloads Sub Add(ByVal item As [Property])
            ' The name is the collection key. SetProperty relies on this when it looks up
            ' Item(Name).
            MyPropertyCollection.Add(item, item.Name)
        End Sub

    End Class

End Class
