''' <summary>
''' Concrete Packet for requests; both constructors pass their arguments straight to the base class.
''' </summary>
Friend Class RequestPacket
    Inherits Packet

    Public Sub New(ByVal Command As PacketCommand)
        MyBase.New(Command)
    End Sub

    Public Sub New(ByVal Command As PacketCommand, ByVal Data() As Byte)
        MyBase.New(Command, Data)
    End Sub
End Class
