''' <summary>
''' A second QuareNo, built as the program builds one, on its own pty pair (tests/run starts it),
''' whose other end this module answers: good replies, or replies with a bad checksum or a wrong
''' echo, as Mode says; "retry" spoils the checksum of every other reply and "short" cuts the
''' GET_READINGS reply to four bytes. It keeps the commands received, the last DOWNLOAD_SPEED
''' table and the last SEND_TORQUE_VALUE.
''' </summary>
Module Peer
    Public Mode As String = "good"
    Public SpeedTable() As Byte
    Public TorqueValue As Short
    Private Replies As Integer
    Private Received As New List(Of Byte)
    Private MyDyn As Dyn

    Public Function Dyn() As Dyn
        If MyDyn Is Nothing Then
            Rig.Form()
            ' A read that waits forever would keep Mono from exiting after the tests.
            Dim Port As New SerialPort(Path.Combine(Rig.Folder, "peer")) With {.ReadTimeout = 500}
            Port.Open()
            Dim Responder As New Thread(Sub() Answer(Port)) With {.IsBackground = True}
            Responder.Start()
            Dim Saved As String = CommonData.PrimaryConfigFile
            CommonData.PrimaryConfigFile = Path.Combine(Rig.Folder, "PEER.XML")
            File.WriteAllText(CommonData.PrimaryConfigFile, String.Format(Rig.ConfigText, Path.Combine(Rig.Folder, "peer-dyn"),
                              "<ASM5015ScaleSlope>0.7</ASM5015ScaleSlope><ASM2525ScaleSlope>1.2</ASM2525ScaleSlope>"))
            MyDyn = New Global.QUARENO.QuareNo()
            CommonData.PrimaryConfigFile = Saved
        End If
        Return MyDyn
    End Function

    Public Function Count(ByVal Command As Packet.PacketCommand) As Integer
        SyncLock Received
            Return Received.Where(Function(b) b = Command).Count()
        End SyncLock
    End Function

    Private Sub Answer(ByVal Port As SerialPort)
        Do
            Dim Command As Byte
            Try
                Command = Port.ReadByte()
            Catch ex As TimeoutException
                Continue Do
            End Try
            Dim Size As Byte = Port.ReadByte()
            Dim Rest(Size - 3) As Byte
            Dim Count As Integer = 0
            Do While Count < Rest.Length : Count += Port.Read(Rest, Count, Rest.Length - Count) : Loop
            SyncLock Received
                Received.Add(Command)
            End SyncLock
            If Command = Packet.PacketCommand.DOWNLOAD_SPEED Then SpeedTable = Rest.Take(Rest.Length - 1).ToArray()
            If Command = Packet.PacketCommand.SEND_TORQUE_VALUE Then TorqueValue = BitConverter.ToInt16(Rest, 0)
            Replies += 1

            ' Readings: lift down, forward, 240 V power; health check and cal values all zero.
            Dim Data() As Byte = New Byte() {}
            If Command = Packet.PacketCommand.GET_READINGS Then Data = New Byte(18) {} : Data(16) = &H21 : Data(18) = 1
            If Command = Packet.PacketCommand.GET_READINGS AndAlso Mode = "short" Then Data = New Byte(3) {}
            If Command = Packet.PacketCommand.HEALTH_CHECK Then Data = New Byte(10) {}
            If Command = Packet.PacketCommand.GET_CAL_VALUES Then Data = New Byte(11) {}
            Dim Frame As New List(Of Byte) From {Command, CByte(4 + Data.Length), 0}
            Frame.AddRange(Data)
            Dim Checksum As Byte = 0
            For Each b As Byte In Frame : Checksum = Packet.UpdateChecksum(Checksum, b) : Next
            Frame.Add(If(Mode = "checksum" OrElse (Mode = "retry" AndAlso Replies Mod 2 = 1), CByte((Checksum + 1) And &HFF), Checksum))
            If Mode = "echo" Then Frame(0) = CByte(Command Xor 1)
            Port.Write(Frame.ToArray(), 0, Frame.Count)
        Loop
    End Sub
End Module
