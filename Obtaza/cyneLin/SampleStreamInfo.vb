' Adds a sample rate to a format by copying the four values of an existing SampleFormatInfo into a
' new instance.
Namespace cyneLin
Friend Class SampleStreamInfo
    Inherits SampleFormatInfo

    Private _SampleRate As Frequency

    Friend Sub New(ByVal fmt As SampleFormatInfo, ByVal SampleRate As Frequency)
        MyBase.New(fmt.Source, fmt.UnderlyingResolution, fmt.MaximumPossibleValue, fmt.MinimumPossibleValue)
        _SampleRate = SampleRate
    End Sub

    Public ReadOnly Property SampleRate() As Frequency
        Get
            Return _SampleRate
        End Get
    End Property
End Class
End Namespace
