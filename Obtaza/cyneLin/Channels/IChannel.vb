' Internal channel contract: receive Communication objects, write raw bytes, flush the receiver,
' and report open state, active state and statistics. Packet and command timeouts are in
' milliseconds, and callbacks handle exceptions, packet timeouts and checksum failures.
Namespace cyneLin.Channels

#Region " Shared Delegate "

    Friend Delegate Sub ReceivedPacketHandler(ByVal P As Packet)

#End Region

#Region " Interface "

    Friend Interface IChannel

        Sub Received(ByVal X As Communication)

        ReadOnly Property IsOpen() As Boolean

        ReadOnly Property IsActive() As Boolean

        Sub OnException(ByVal E As System.Exception)

        Property PacketTimeoutMs() As Integer

        ReadOnly Property Statistics() As ChannelStats

        Property CommandTimeoutMs() As Integer

        Sub Write(ByVal data As Byte())

        Sub FlushReceiver()

        Sub OnPacketTimeout()

        Sub OnChecksumFailure()

    End Interface

#End Region

End Namespace
