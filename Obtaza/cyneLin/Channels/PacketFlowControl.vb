' Defines two flow-control packets: one switching flow on or off for a single port, and one with
' no fields whose only member is its fixed ToString text.
Namespace cyneLin.Channels
    Friend Class PacketFlowControlMarkII
        Inherits FlowControlPacket
        Public ReadOnly Port As Byte = 0
        Public ReadOnly FlowOn As Boolean = False
        ''' <summary>
        ''' Both fields are assigned only here, so a packet's port and flow state cannot change
        ''' after construction.
        ''' </summary>
        Friend Sub New(ByVal Port As Byte, ByVal FlowOn As Boolean)
            MyBase.New()
            Me.Port = Port
            Me.FlowOn = FlowOn
        End Sub
        Public Overrides Function ToString() As String
            Return "Flow control packet [Port " & Port & " FlowOn=" & FlowOn & "]"
        End Function
    End Class

    Friend Class PacketShutUp
        Inherits FlowControlPacket
        Public Overrides Function ToString() As String
            Return "Shut Up Packet"
        End Function
    End Class
End Namespace
