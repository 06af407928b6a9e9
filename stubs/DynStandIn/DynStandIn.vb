''' <summary>
''' Stand-in for the dyn controller, a device that is not rebuilt. It answers the utility's request
''' frames on one end of a pseudo-terminal pair, computing its readings through each channel's zero
''' and gain from simulated inputs that it re-reads from a text file at every request. It keeps
''' the absorber and the motor in the state last commanded, and the lift, and reports them in its
''' status bytes; CLY_ESTOP turns the absorber and the motor off.
''' Usage: DynStandIn.exe PORT INPUTFILE. The input file holds key=value lines: speed (mph), torque
''' (lb-ft), weight (the load on the scale, lb), temperature (C) and power (on or off). Each command
''' received, except the GET_READINGS poll, is written to standard output.
''' </summary>
Module DynStandIn

    ' The FullScales factor of each channel, as in QuareNo.CalSpanRentadex.
    Private ReadOnly FullScales() As Double = {1000, 100, 10, 1, 10, 1, 100, 1, 10, 1}
    Private Zero(9) As Double
    Private Gain() As Double = {1, 1, 1, 1, 1, 1, 1, 1, 1, 1}
    Private SpanValue(9) As Double
    Private Units(9) As Double
    ' Per channel: bit 0 zeroed, bit 1 spanned, bit 2 units set.
    Private CalFlags(9) As Byte
    Private Inputs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private InputFile As String
    Private LiftDown As Boolean = True
    Private AbsorberOn As Boolean
    Private MotorOn As Boolean
    Private PeakWeight As Double

    Sub Main(ByVal args() As String)
        InputFile = args(1)
        Dim Port As New SerialPort(args(0))
        Port.Open()
        Do
            Dim Command As Byte = Port.ReadByte()
            Dim Size As Byte = Port.ReadByte()
            ' Data and checksum follow: Size counts command, size, data and checksum.
            Dim Rest(Math.Max(CInt(Size), 3) - 3) As Byte
            Dim Count As Integer = 0
            Do While Count < Rest.Length
                Count += Port.Read(Rest, Count, Rest.Length - Count)
            Loop
            Dim Data(Rest.Length - 2) As Byte
            Array.Copy(Rest, Data, Data.Length)
            Dim Checksum As Byte = Packet.UpdateChecksum(Packet.UpdateChecksum(0, Command), Size)
            For Each b As Byte In Data : Checksum = Packet.UpdateChecksum(Checksum, b) : Next

            Dim Reply() As Byte = New Byte() {}
            Dim Status As ResponseStatus
            If Checksum <> Rest(Rest.Length - 1) Then
                Status = ResponseStatus.ERROR_CHECKSUM
            ElseIf Not [Enum].IsDefined(GetType(Packet.PacketCommand), Command) Then
                Status = ResponseStatus.ERROR_UNKNOWN_COMMAND
            Else
                Status = Answer(Command, Data, Reply)
            End If
            If Command <> Packet.PacketCommand.GET_READINGS Then
                Console.WriteLine(CType(Command, Packet.PacketCommand).ToString & " " & Status.ToString)
            End If

            ' Reply frame: command, size (4 + data), status, data, checksum.
            Dim Frame As New List(Of Byte) From {Command, CByte(4 + Reply.Length), Status}
            Frame.AddRange(Reply)
            Checksum = 0
            For Each b As Byte In Frame : Checksum = Packet.UpdateChecksum(Checksum, b) : Next
            Frame.Add(Checksum)
            Port.Write(Frame.ToArray(), 0, Frame.Count)
        Loop
    End Sub

    Private Function Answer(ByVal Command As Packet.PacketCommand, ByVal Data() As Byte, ByRef Reply() As Byte) As ResponseStatus
        ReadInputs()
        Select Case Command
            Case Packet.PacketCommand.GET_READINGS
                Reply = Readings(True)
            Case Packet.PacketCommand.GET_RAW_READINGS
                Reply = Readings(False)
            Case Packet.PacketCommand.GET_STATUS
                Reply = StatusBytes()
            Case Packet.PacketCommand.RAISE_LIFT
                LiftDown = False
            Case Packet.PacketCommand.LOWER_LIFT
                LiftDown = True
            Case Packet.PacketCommand.ENABLE_ABSORBER
                AbsorberOn = True
            Case Packet.PacketCommand.DISABLE_ABSORBER
                AbsorberOn = False
            Case Packet.PacketCommand.CLY_MOTOR_ON_OFF
                MotorOn = Data(0) = 1
            Case Packet.PacketCommand.CLY_ESTOP
                AbsorberOn = False
                MotorOn = False
            Case Packet.PacketCommand.RESET_PEAK_WEIGHT
                PeakWeight = 0
            Case Packet.PacketCommand.CLY_VERSION
                Reply = Text.Encoding.ASCII.GetBytes("ASMV0.80")
            Case Packet.PacketCommand.HEALTH_CHECK
                ' Uncalibrated flags: accel bit 0, torque bit 4, weight bit 5, temperature bit 6.
                Dim Uncal As Byte = If(CalFlags(0) = 0, 1, 0) Or If(CalFlags(4) = 0, &H10, 0) Or If(CalFlags(5) = 0, &H20, 0) Or If(CalFlags(6) = 0, &H40, 0)
                Reply = New Byte() {Uncal, CalFlags(0), 0, 0, 0, CalFlags(4), CalFlags(5), CalFlags(6), 0, CalFlags(8), CalFlags(7)}
            Case Packet.PacketCommand.GET_CAL_VALUES, Packet.PacketCommand.CALIBRATE_ZERO, Packet.PacketCommand.CALIBRATE_SPAN, Packet.PacketCommand.SET_CHANNEL_UNITS
                If Data.Length = 0 OrElse Data(0) > 9 Then Return ResponseStatus.ERROR_BAD_CHANNEL
                Return Calibrate(Command, Data(0), Data, Reply)
        End Select
        Return ResponseStatus.ERROR_NONE
    End Function

    Private Function Calibrate(ByVal Command As Packet.PacketCommand, ByVal Channel As Integer, ByVal Data() As Byte, ByRef Reply() As Byte) As ResponseStatus
        If Command = Packet.PacketCommand.GET_CAL_VALUES Then
            Dim Values As New List(Of Byte)
            For Each Value As Double In {Zero(Channel) * FullScales(Channel), Gain(Channel) * 1000, SpanValue(Channel), Units(Channel), 0}
                Values.AddRange(Word(Value))
            Next
            Values.AddRange({0, CalFlags(Channel)})
            Reply = Values.ToArray()
            Return ResponseStatus.ERROR_NONE
        End If
        If Command <> Packet.PacketCommand.CALIBRATE_ZERO AndAlso Data.Length < 3 Then Return ResponseStatus.ERROR_DATA_LENGTH
        If Command = Packet.PacketCommand.SET_CHANNEL_UNITS Then
            Units(Channel) = BitConverter.ToInt16(Data, 1)
            CalFlags(Channel) = CalFlags(Channel) Or 4
            Return ResponseStatus.ERROR_NONE
        End If
        If Number("speed") > 1 Then Return ResponseStatus.ERROR_ROLLER_MOVING
        If Command = Packet.PacketCommand.CALIBRATE_ZERO Then
            Zero(Channel) = Input(Channel)
            CalFlags(Channel) = CalFlags(Channel) Or 1
        Else
            ' The present input then reads the value sent, in the channel's units.
            Dim Present As Double = Input(Channel) - Zero(Channel)
            If Present = 0 Then Return ResponseStatus.ERROR_BAD_SPAN_COUNTS
            SpanValue(Channel) = BitConverter.ToInt16(Data, 1)
            Gain(Channel) = SpanValue(Channel) / FullScales(Channel) / Present
            CalFlags(Channel) = CalFlags(Channel) Or 2
        End If
        Return ResponseStatus.ERROR_NONE
    End Function

    ''' <summary>
    ''' Each channel's value at twice its channel number, times its FullScales factor; status bytes at
    ''' 16 to 18. The weight channel is one of two wheel scales that share the axle load equally, and
    ''' the weight reported is the sum of both.
    ''' </summary>
    Private Function Readings(ByVal Calibrated As Boolean) As Byte()
        Dim Reply(18) As Byte
        For Channel As Integer = 0 To 7
            Dim Value As Double = Input(Channel)
            If Calibrated Then Value = (Value - Zero(Channel)) * Gain(Channel)
            If Channel = 5 Then Value *= 2 : PeakWeight = Math.Max(PeakWeight, Value)
            Word(Value * FullScales(Channel)).CopyTo(Reply, Channel * 2)
        Next
        StatusBytes().CopyTo(Reply, 16)
        Return Reply
    End Function

    ''' <summary>
    ''' Byte 0: lift bit 0 (set while down), rollers moving bit 1, forward direction bit 5, motor
    ''' running bit 7; byte 1: absorber active bit 0; byte 2: 240 V power bit 0.
    ''' </summary>
    Private Function StatusBytes() As Byte()
        Dim Power As String = If(Inputs.ContainsKey("power"), Inputs("power").ToLower, "on")
        Return New Byte() {If(LiftDown, 1, 0) Or If(Number("speed") > 1, 2, 0) Or &H20 Or If(MotorOn, &H80, 0), If(AbsorberOn, 1, 0), If(Power = "off" Or Power = "0", 0, 1)}
    End Function

    Private Function Input(ByVal Channel As Integer) As Double
        Select Case Channel
            Case 1 : Return Number("speed")
            Case 4, 8 : Return Number("torque")
            Case 5, 7 : Return Number("weight") / 2
            Case 6 : Return Number("temperature")
        End Select
        Return 0
    End Function

    Private Function Number(ByVal Key As String) As Double
        Dim Value As Double = 0
        If Inputs.ContainsKey(Key) Then Double.TryParse(Inputs(Key), NumberStyles.Float, CultureInfo.InvariantCulture, Value)
        Return Value
    End Function

    Private Sub ReadInputs()
        Inputs.Clear()
        For Each Line As String In File.ReadAllLines(InputFile)
            Dim Parts() As String = Line.Split("="c)
            If Parts.Length = 2 Then Inputs(Parts(0).Trim) = Parts(1).Trim
        Next
    End Sub

    Private Function Word(ByVal Value As Double) As Byte()
        Return BitConverter.GetBytes(CShort(Math.Max(-32768, Math.Min(32767, Math.Round(Value)))))
    End Function

End Module
