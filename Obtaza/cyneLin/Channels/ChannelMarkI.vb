' A Channel whose only addition is a PacketCodecMarkI decoder, which the constructor registers
' after the base Channel is built.
Option Explicit On
Option Strict On

Imports Obtaza.aiLibrary

Namespace cyneLin.Channels

    Friend Class ChannelMarkI
        Inherits Channel

        Friend Sub New(ByVal ExceptionHandler As ChannelExceptionDelegate)
            MyBase.New(ExceptionHandler)
            MyBase.AddDecoder(New PacketCodecMarkI)
        End Sub

    End Class
End Namespace
