' Codec contract: decode a byte range, reset, and encode a Communication to an Integer.
Namespace cyneLin.Channels

    Friend Interface ICodec

        Sub Decode(ByVal Data As Byte(), ByVal Index As Integer, ByVal Count As Integer)

        Sub Reset()

        Function Encode(ByVal C As Communication) As Integer

    End Interface

End Namespace
