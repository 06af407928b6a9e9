Imports System.IO

''' <summary>
''' Builds the byte frame for one controller command: command, size, optional status bytes, data,
''' then a one-byte checksum.
''' </summary>
Friend MustInherit Class Packet
    ''' <summary>
    ''' Codes run from &amp;H80 to &amp;HB2, and &amp;H82 has no member.
    ''' </summary>
    Friend Enum PacketCommand As Byte
        ' Directly from the CLY system
        CLY_VERSION = &H80                          ' connect to the system
        CLY_RESET = &H81                            ' force a reset on the cyclops
        DOWNLOAD_ACCEL = &H83                       ' download the acceleration profile
        DOWNLOAD_SPEED = &H84                       ' download the velocity profile
        LOWER_LIFT = &H85                           ' lower the brake lifter
        RAISE_LIFT = &H86                           ' raise the brake lifter
        GET_READINGS = &H87                         ' get torque and speed readings
        TORQUE_UP_SMALL = &H88                      ' increase the amount of torque
        TORQUE_DN_SMALL = &H89                      ' decrease the amount of torque
        TORQUE_UP_MEDIUM = &H8A                     ' increase the amount of torque
        TORQUE_DN_MEDIUM = &H8B                     ' decrease the amount of torque
        TORQUE_UP_LARGE = &H8C                      ' increase the amount of torque
        TORQUE_DN_LARGE = &H8D                      ' decrease the amount of torque
        ZERO_TORQ = &H8E                            ' set the zero torque point (for a tare weight)
        DISABLE_ABSORBER = &H8F                     ' disable the inertia flywheel
        ENABLE_ABSORBER = &H90                      ' enable the inertia flywheel
        START_AUTO_LOAD = &H91                      ' start the automated loader for torque
        STOP_AUTO_LOAD = &H92                       ' stop the automated loader for torque
        SEND_TORQUE_VALUE = &H93                    ' sets the torque to the value trqStr, defined as the ASCII 
        CALIBRATE_ZERO = &H94                       ' sets the ADC zero value to the current value
        CALIBRATE_SPAN = &H95                       ' Sets the ADC span to the current value
        SET_CHANNEL_UNITS = &H96                    ' sets the channel to return its reading as raw ADC units (01) or Real Units (02) or unknown (00)
        GET_RAW_READINGS = &H97                     ' get the raw (uncalibrated) readings from the ADC channels
        GET_STATUS = &H98                           ' get the status of the device
        CLY_MOTOR_ON_OFF = &H99                     ' turns motor on or off
        CLY_MOTOR_DIRECTION = &H9A                  ' sets the motor direction
        PROGRAMMER_MODE = &H9B                      ' forces the firmware download mode, flashing new hex image
        IGNORE_CHKSUM = &H9C                        ' ignores the checksum at startup
        HEALTH_CHECK = &H9D                         ' runs a series of tests to identify what might be broken
        DUMP_MEM_BLOCK = &H9E                       ' dumps a block of ram memory to the console.. returns 256 bytes
        RESET_CAL_FLAGS = &H9F                      ' resets all the calibration flags to UNCAL
        CLY_FAN_ON_OFF = &HA0                       ' turns fan on or off
        CLY_ESTOP = &HA1                            ' immediately stops everything
        GET_CAL_VALUES = &HA2                       ' returns the current ADC calibration values, no more and no less...
        USE_DEFAULT_CALS = &HA3                     ' uses the default calibration values from EEPROM
        CLY_GET_CHKSUMS = &HA4                      ' returns the checksum saved in EEPROM and the checksum calculated from parameters on startup
        AUG_BRAKING = &HA5                          ' turns augmented braking on or off
        DOWNLOAD_HOT_ACCEL = &HA6                   ' download the acceleration profile
        DOWNLOAD_HOT_SPEED = &HA7                   ' download the velocity profile
        RESET_ISE = &HA8                            ' reset the inertia simulation error
        START_ISE = &HA9                            ' start the inertia simulation error accumulation
        STOP_ISE = &HAA                             ' stop the inertia simulation error accumulation
        SET_FLTR_K = &HAB                           ' sends the DSP's EMA filter K value (0..1)
        SET_FLTR_ORDER = &HAC                       ' sets the order of the filter (rc or fir)
        SET_APP_DEPTH = &HAD                        ' sets the aperture filter depth, must be a power of two
        GET_ALL_FLT_SETTINGS = &HAE                 ' returns the current filter order, type, depth, k, ti
        GET_WEIGHT = &HAF                           ' Returns the current and peak weight recorded, FFFFFFFFppppppppi
        RESET_PEAK_WEIGHT = &HB0                    ' Resets the peak recorded weight
        GET_PARAMETERS = &HB1                       ' sends all of the system parameters back to the host
        PUT_PARAMETERS = &HB2                       ' Writes a block of data to the eeprom using twelve 256 byte chunks
    End Enum

    ''' <summary>
    ''' Command and Data are set only by the constructors.
    ''' </summary>
    Public ReadOnly Command As PacketCommand
    Public ReadOnly Data() As Byte

    Protected Sub New(ByVal Command As PacketCommand)
        Me.Command = Command
        ' The array is empty rather than Nothing, so GetBytes can read Data.Length.
        ReDim Data(-1)
    End Sub

    Protected Sub New(ByVal Command As PacketCommand, ByVal Data() As Byte)
        Me.Command = Command
        ' The caller's array is kept, not copied, so later changes to it alter the packet. Passing
        ' Nothing here makes GetBytes throw.
        Me.Data = Data
    End Sub

    ''' <summary>
    ''' This is a hook for subclasses, and the base adds nothing. Bytes written here sit between
    ''' size and data, and they must go through GetBytesUpdate to enter the checksum.
    ''' </summary>
    Public Overridable Sub GetBytesUpdateStatus(ByVal ms As MemoryStream, ByRef Checksum As Integer)

    End Sub

    ''' <summary>
    ''' The size byte counts command, size, data and checksum, but not bytes added by
    ''' GetBytesUpdateStatus. Data longer than 252 bytes overflows CByte.
    ''' </summary>
    Public Function GetBytes() As Byte()
        ' We can't make an array bigger, so we use a memory stream to build this up. We define it to 3 bytes initially (command, size, checksum)
        Dim ms As New System.IO.MemoryStream(3)
        Dim Bytes() As Byte
        ' The checksum is kept in an Integer and may grow past 255. BitConverter gives bytes in
        ' machine order, so on little-endian Windows only the low byte is sent. Example with no
        ' data: command &H80 gives (0 Xor &H80)+1 = &H81, size 3 gives (&H81 Xor 3)+1 = &H83, so
        ' the frame is 80 03 83.
        Dim Checksum As Integer = 0

        ' Put command into array
        GetBytesUpdate(ms, Checksum, Command)

        ' Put packet size into array (this is command, size, data and checksum)
        GetBytesUpdate(ms, Checksum, CByte(3 + Me.Data.Length))

        ' There are some commands that are "special" and need to have some extra data returned
        ' to complete the packet properly. Add that if we have one of these commands
        GetBytesUpdateStatus(ms, Checksum)

        ' Put packet data into array
        For Each b In Me.Data
            ' Each data byte updates the checksum in turn, so the same bytes in another order give
            ' a different checksum.
            GetBytesUpdate(ms, Checksum, b)
        Next

        ' Put checksum into array
        ms.Write(BitConverter.GetBytes(Checksum), 0, 1)

        Bytes = ms.ToArray()
        ms.Dispose()
        ms = Nothing
        Return Bytes
    End Function

    ' Returns byte array with data portion of packet
    Public Function GetDataBytes() As Byte()
        ' This returns the stored array itself, so a caller that edits it changes what GetBytes
        ' sends.
        Return Me.Data
    End Function

    Protected Sub GetBytesUpdate(ByVal ms As MemoryStream, ByRef Checksum As Integer, ByVal Value As Byte)
        ms.WriteByte(Value)
        ' This is the same step as UpdateChecksum without the byte mask. The low byte still
        ' matches, because the +1 carry only moves upward.
        Checksum = (Checksum Xor Value)
        Checksum = Checksum + 1
    End Sub

    Public Shared Function UpdateChecksum(ByVal Checksum As Byte, ByVal Value As Byte) As Byte
        Dim Temp As Integer = Checksum Xor Value
        Temp = Temp + 1
        ' The result is masked to a byte after each step, e.g. (&HFF Xor 0)+1 = &H100 becomes 0.
        ' Chaining this over command, size and data gives the byte GetBytes sends.
        Return CByte(Temp And &HFF&)
    End Function

    ''' <summary>
    ''' The method takes a raw Byte, so it can name bytes read back that are not enum members.
    ''' </summary>
    Public Function GetCommandLongName(ByVal Cmd As Byte) As String
        Select Case Cmd
            Case PacketCommand.CLY_VERSION
                Return "Return_software/firmware_version"
            Case PacketCommand.CLY_RESET
                Return "Reset"
            Case PacketCommand.DOWNLOAD_ACCEL
                Return "Acceleration_vs_Load_Table_Download"
            Case PacketCommand.DOWNLOAD_SPEED
                Return "Velocity_vs_Load_Table_Download"
            Case PacketCommand.LOWER_LIFT
                Return "Lower_Lift"
            Case PacketCommand.RAISE_LIFT
                Return "Raise_Lift"
            Case PacketCommand.GET_READINGS
                Return "Get_Readings"
            Case PacketCommand.TORQUE_UP_SMALL
                Return "Adjust_Torque_Up_Small"
            Case PacketCommand.TORQUE_DN_SMALL
                Return "Adjust_Torque_Down_Small"
            Case PacketCommand.TORQUE_UP_MEDIUM
                Return "Adjust_Torque_Up_Medium"
            Case PacketCommand.TORQUE_DN_MEDIUM
                Return "Adjust_Torque_Down_Medium"
            Case PacketCommand.TORQUE_UP_LARGE
                Return "Adjust_Torque_Up_Large"
            Case PacketCommand.TORQUE_DN_LARGE
                Return "Adjust_Torque_Down_Large"
            Case PacketCommand.ZERO_TORQ
                Return "Set_Load_To_Zero"
            Case PacketCommand.DISABLE_ABSORBER
                Return "Disable_Absorber"
            Case PacketCommand.ENABLE_ABSORBER
                Return "Enable_Absorber"
            Case PacketCommand.START_AUTO_LOAD
                Return "Start_Dynamic_Loading"
            Case PacketCommand.STOP_AUTO_LOAD
                Return "Stop_Dynamic_Loading"
            Case PacketCommand.SEND_TORQUE_VALUE
                Return "Send_Load_Amount_in_Ft-Lbs"
            Case PacketCommand.CALIBRATE_ZERO
                Return "Calibrate_A/D_Channel_Offset"
            Case PacketCommand.CALIBRATE_SPAN
                Return "Calibrate_A/D_Channel_Span"
            Case PacketCommand.SET_CHANNEL_UNITS
                Return "Set_A/D_Channel_Full_Scale_Units"
            Case PacketCommand.GET_RAW_READINGS
                Return "Get_Raw_Readings"
            Case PacketCommand.GET_STATUS
                Return "Get_Status"
            Case PacketCommand.CLY_MOTOR_ON_OFF
                Return "Warmup_Motor_On/Off"
            Case PacketCommand.CLY_MOTOR_DIRECTION
                Return "Warmup_Motor_Direction"
            Case PacketCommand.PROGRAMMER_MODE
                Return "Reprogram_Flash"
            Case PacketCommand.IGNORE_CHKSUM
                Return "Ignore_Checksum"
            Case PacketCommand.HEALTH_CHECK
                Return "Health_Check"
            Case PacketCommand.DUMP_MEM_BLOCK
                Return "Dump_Memory_Block"
            Case PacketCommand.RESET_CAL_FLAGS
                Return "Reset_Calibration_Flags_To_UNCAL"
            Case PacketCommand.CLY_FAN_ON_OFF
                Return "Fan_On/Off"
            Case PacketCommand.CLY_ESTOP
                Return "Emergency_Stop"
            Case PacketCommand.GET_CAL_VALUES
                Return "Get_Calibration_Values"
            Case PacketCommand.USE_DEFAULT_CALS
                Return "Reset_All_Channels_To_Default_Cal_Vals"
            Case PacketCommand.CLY_GET_CHKSUMS
                Return "Get_Saved_And_Calculated_Checksums"
            Case PacketCommand.AUG_BRAKING
                Return "Augmented_Braking_On/Off"
            ' The hot download commands return the same names as DOWNLOAD_ACCEL and
            ' DOWNLOAD_SPEED, so the name alone does not tell them apart.
            Case PacketCommand.DOWNLOAD_HOT_ACCEL
                Return "Acceleration_vs_Load_Table_Download"
            Case PacketCommand.DOWNLOAD_HOT_SPEED
                Return "Velocity_vs_Load_Table_Download"
            Case PacketCommand.RESET_ISE
                Return "Reset_Accumulated_Inertia_Simulation_Error"
            Case PacketCommand.START_ISE
                Return "Start_Inertia_Simulation_Error_Accumulation"
            Case PacketCommand.STOP_ISE
                Return "Stop_Inertia_Simulation_Error_Accumulation"
            Case PacketCommand.SET_FLTR_K
                Return "Set_Time_Constant_K_of_Filter"
            Case PacketCommand.SET_FLTR_ORDER
                Return "Set_Number_of_RC_Filter_Stages"
            Case PacketCommand.SET_APP_DEPTH
                Return "Set_Number_of_Samples_For_Aperture_Filter"
            Case PacketCommand.GET_ALL_FLT_SETTINGS
                Return "Return_All_Filter_Settings"
            Case PacketCommand.GET_WEIGHT
                Return "Return_Peak_and_Instant_Weight"
            Case PacketCommand.RESET_PEAK_WEIGHT
                Return "Zero_Peak_Weight"
            Case PacketCommand.GET_PARAMETERS
                Return "Send_Entire_Parameter_Block_To_Host"
            Case PacketCommand.PUT_PARAMETERS
                Return "Writes_Entire_Parameter_Block_From_Host"
            Case Else
                ' Unknown codes give "?-" and two hex digits, e.g. &H7F gives "?-7F".
                Return ("?-" & Cmd.ToString("X02"))
        End Select
    End Function
End Class
