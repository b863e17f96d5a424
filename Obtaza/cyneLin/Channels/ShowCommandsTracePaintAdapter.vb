' Paint adapter that shows each item's actual content instead of its trace name. It uses the
' command text, the response text, a string packet's payload, or a byte packet's payload decoded
' as ASCII, and anything else falls back to the base text. ToString supplies its selector label.
Imports Obtaza.aiControlsNet

Namespace cyneLin.Channels
Friend Class ShowCommandsTracePaintAdapter
    Inherits ComTracePaintAdapter

    Public Overrides Function ToString() As String
        Return "Show actual contents as text"
    End Function

    Protected Overrides Function GetText() As String
        Dim Cmd As Command = TryCast(_Item, Command)
        If Cmd IsNot Nothing Then
            Return Cmd.CommandText
        End If
        Dim Response As Response = TryCast(_Item, Response)
        If Response IsNot Nothing Then
            Return Response.ResponseText
        End If

        Dim D As PacketDataString = TryCast(_Item, PacketDataString)
        If D IsNot Nothing Then
            Return D.Payload
        End If

        Dim M As PacketDataMarkII = TryCast(_Item, PacketDataMarkII)
        If M IsNot Nothing Then
            Return System.Text.Encoding.ASCII.GetString(M.Payload)
        End If

        Return MyBase.GetText()
    End Function
End Class
End Namespace
