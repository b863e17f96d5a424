Namespace cyneLin.Channels
    ''' <summary>Allows access to the full 16Kb FIFO for downloading packets</summary>
    Friend Class PacketLongBinary
        Inherits PacketBinary
        Friend Sub New(Payload() As Byte)
            MyBase.New(255, Payload)
            ' 16384 bytes is the full FIFO size; the base constructor has already run when this
            ' check throws.
            If Payload.Length > 16384 Then Throw New ArgumentException("Cannot create packet: Payload length " & Payload.Length & " exceeds maximum for this packet type (16384)")
        End Sub
    End Class

End Namespace
