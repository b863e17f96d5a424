' Codec for ASCII text messages ended by a carriage return (byte 13). Encode writes a Command's
' text plus the CR to the channel. Decode collects bytes in RX across calls and passes each
' finished line to the channel as a Response, and Reset drops any partial line.
Option Strict On
Imports System.Text


Namespace cyneLin.Channels
Friend Class CommandCodec ' defines channels as text commands that end with a charactar.  commands are objects of type Command.
    Inherits Codec
    Private s As New ASCIIEncoding()
    Protected Const cCommandDelimiter As Byte = 13
    Private RX As String = ""

    Public Overrides Sub Decode(ByVal Data() As Byte, ByVal Index As Integer, ByVal Count As Integer)
        For i As Integer = 0 To Count - 1
            ' Both exits abandon the rest of this buffer and leave any partial line in RX.
            If Not _Channel.IsActive Then Exit For
            If Not _Channel.IsOpen Then Exit Sub
            If Data(Index + i) = cCommandDelimiter Then
                ' Consecutive carriage returns produce no empty Response. Any other byte, line
                ' feeds included, joins the text.
                If RX.Length > 0 Then
                    _Channel.Received(New Response(RX))
                    RX = ""
                End If
            Else
                RX = RX & Chr(Data(Index + i))
            End If
        Next
    End Sub

    Public Overrides Function CheckTimeouts() As Boolean
        Return False ' no timeouts 
    End Function

    Public Overrides Sub Reset()
        RX = ""
    End Sub

    Public Overrides Function Encode(ByVal C As Communication) As Integer
        Dim Cmd As Command = TryCast(C, Command)
        If Cmd Is Nothing Then Return 0
        Dim b() As Byte = s.GetBytes(Cmd.CommandText & vbCr)
        _Channel.Write(b)
        Return b.Length
    End Function

    Public Overrides ReadOnly Property EncodedLength(ByVal C As Communication) As Integer
        Get
            Dim Cmd As Command = TryCast(C, Command)
            If Cmd Is Nothing Then Return 0
            ' Counts one byte per ASCII character plus the CR, matching Encode, so ID? gives 4.
            Return Cmd.CommandText.Length + 1
        End Get
    End Property

End Class
End Namespace
