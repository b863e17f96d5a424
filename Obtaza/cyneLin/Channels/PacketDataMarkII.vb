' Holds a data payload addressed to a one-byte port, copying the caller's bytes into its own array
' when built.
Imports System.Windows.Forms

Namespace cyneLin.Channels
    Friend Class PacketDataMarkII
        Inherits DataPacket
        Public ReadOnly Port As Byte = 0
        Public ReadOnly Payload() As Byte = {}

        Friend Sub New(ByVal Payload() As Byte, ByVal Port As Byte)
            MyBase.New()
            Me.Port = Port
            ' An empty payload makes this ReDim to -1, a zero-length array, so ToString then
            ' reports PayloadLength=0.
            ReDim Me.Payload(Payload.Length - 1)
            Array.Copy(Payload, Me.Payload, Payload.Length)
        End Sub

        Public Overrides Function ToString() As String
            Return "Data [Type=" & "1" & " Port=" & Port & " PayloadLength=" & Payload.Length & "]"
        End Function
    End Class

End Namespace
