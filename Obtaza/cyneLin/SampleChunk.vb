' Holds one channel's samples together with their format; the array is grown by replacing it
' rather than in place.
Namespace cyneLin
Friend Class SampleChunk

    Private _Samples() As Double = {}
    Private _Format As SampleFormatInfo

    Friend Sub New(ByVal Format As SampleFormatInfo)
        _Format = Format
    End Sub

    Friend Sub New(ByVal Format As SampleFormatInfo, ByVal Samples() As Double)
        _Format = Format
        ' The constructor copies the caller's array, whereas the Samples setter keeps the very
        ' array it is given.
        ReDim _Samples(Samples.Length - 1)
        Samples.CopyTo(_Samples, 0)
    End Sub

    Public ReadOnly Property SampleFormat() As SampleFormatInfo
        Get
            Return _Format
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _Samples.Length
        End Get
    End Property

    Public Property Samples() As Double()
        Get
            Return _Samples
        End Get
        Friend Set(ByVal value() As Double)
            _Samples = value
        End Set
    End Property

    Friend Sub Append(ByVal Samples() As Double)
        ' Concat builds a new array on each call, so an array obtained earlier from Samples no
        ' longer reflects the chunk.
        _Samples = _Samples.Concat(Samples).ToArray
    End Sub

End Class
End Namespace
