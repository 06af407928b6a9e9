''' <summary>
''' A reply packet: the command framing of Packet plus a status, which the GetBytesUpdateStatus
''' override passes to GetBytesUpdate when the bytes are written.
''' </summary>
Friend Class ResponsePacket
    Inherits Packet

    ''' <summary>
    ''' The reply status, set only by the constructors.
    ''' </summary>
    Public ReadOnly Status As QuareNo.ResponseStatus

    ' ----------------------------------------------------------------------------------------------------------------------------
    ' CONSTRUCTOR - Constructor for a Response Packet.
    ' ----------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal Command As PacketCommand, ByVal Status As QuareNo.ResponseStatus)
        ' This overload attaches no data payload, only the command and status.
        MyBase.New(Command)

        'Set the status
        Me.Status = Status
    End Sub
    Public Sub New(ByVal Command As PacketCommand, ByVal Status As QuareNo.ResponseStatus, ByVal Data() As Byte)
        ' Overload for replies that carry data; the payload goes to the base class.
        MyBase.New(Command, Data)

        'Set the Status
        Me.Status = Status
    End Sub

	' -----------------------------------------------------------------------------------------------------------
	' GetBytesUpdateStatus - Override specific to ResponsePacket to insert the Status.
	' -----------------------------------------------------------------------------------------------------------
	Public Overrides Sub GetBytesUpdateStatus(ms As IO.MemoryStream, ByRef Checksum As Integer)
		' Get the bytes
		GetBytesUpdate(ms, Checksum, Status)

	End Sub

End Class
