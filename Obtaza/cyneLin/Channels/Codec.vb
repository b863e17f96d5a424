Namespace cyneLin.Channels
' defines a format of communication between one end of the channel to the other.
Friend MustInherit Class Codec
    Implements ICodec
    Protected _ForwardTo As ICodec
    Protected _Channel As IChannel
    ''' <summary>
    ''' Must be called before Decode or Encode, since derived codecs use _Channel directly.
    ''' </summary>
    Friend Sub Link(ByVal ReceiveTo As IChannel, Optional ByVal ForwardTo As ICodec = Nothing)
        _ForwardTo = ForwardTo
        _Channel = ReceiveTo
    End Sub

    Public MustOverride Sub Reset() Implements ICodec.Reset
    Public MustOverride Function CheckTimeouts() As Boolean
    Public MustOverride Sub Decode(ByVal Data() As Byte, ByVal Index As Integer, ByVal Count As Integer) Implements ICodec.Decode
    ''' <summary>
    ''' Encodes a communication item into the byte arry to the channel.
    ''' </summary>
    ''' <param name="C">Communication item to encode.</param>
    ''' <remarks>Returns number of bytes encoded.</remarks>
    Public MustOverride Function Encode(ByVal C As Communication) As Integer Implements ICodec.Encode

    ''' <summary>
    ''' The number of bytes the communication item takes when encoded; 0 for items this codec does
    ''' not handle.
    ''' </summary>
    Default Public MustOverride ReadOnly Property EncodedLength(ByVal C As Communication) As Integer

    ' supplies the given number of bytes from the Index into a new array and returns it.
    Protected Function ByteArraySubSet(ByVal Data() As Byte, ByVal Index As Integer, ByVal Count As Integer) As Byte()
        ' A zero or negative Count returns an empty array before Index is checked.
        If Count <= 0 Then
            Return {}
        End If
        If Index < 0 Or Index >= Data.Count Then
            Throw New IndexOutOfRangeException
        End If
        If Index + Count - 1 >= Data.Count Then
            Throw New IndexOutOfRangeException
        End If
        ' One element per copied byte; Index 2 with Count 3 copies Data(2) to Data(4).
        Dim Answer(Count - 1) As Byte
        Array.Copy(Data, Index, Answer, 0, Count)
        Return Answer
    End Function

End Class

End Namespace
