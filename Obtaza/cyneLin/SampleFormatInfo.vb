' Describes one sample stream: its source, its bit resolution and the largest and smallest values
' it can take. WaveSampleWriter scales samples from these limits, and Name and ToString give
' readable labels.
Namespace cyneLin
Public Class SampleFormatInfo

    ''' <summary>
    ''' The 16 is always replaced, since the only constructor sets the resolution.
    ''' </summary>
    Private _UnderlyingResolution As Integer = 16
    Private _MaxPossibleValue As Double
    Private _MinPossibleValue As Double
    Private _Source As SampleSource

    ''' <summary>
    ''' Maximum comes before minimum. WaveSampleWriter divides by the larger of their sizes, so two
    ''' zeros give an infinite scale factor.
    ''' </summary>
    Friend Sub New(ByVal Source As SampleSource, ByVal UnderlyingResolution As Integer, ByVal MaxPossibleValue As Double, ByVal MinPossibleValue As Double)
        _Source = Source
        _UnderlyingResolution = UnderlyingResolution
        _MaxPossibleValue = MaxPossibleValue
        _MinPossibleValue = MinPossibleValue
    End Sub

    Public ReadOnly Property Source() As SampleSource
        Get
            Return _Source
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' Underscores in the enum member name become spaces. A value not defined in
            ' SampleSource makes GetName return Nothing, and Replace then fails.
            Return System.Enum.GetName(GetType(cyneLin.SampleSource), _Source).Replace("_", " ")
        End Get
    End Property

    Public ReadOnly Property UnderlyingResolution() As Integer
        Get
            Return _UnderlyingResolution
        End Get
    End Property

    Public ReadOnly Property MaximumPossibleValue() As Double
        Get
            Return _MaxPossibleValue
        End Get
    End Property

    Public ReadOnly Property MinimumPossibleValue() As Double
        Get
            Return _MinPossibleValue
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Example: a 16-bit source with limits 10 and -10 prints its name followed by Samples @ 16
        ' bits/sample [10.0,-10.0].
        Return Name & " Samples @ " & _UnderlyingResolution & " bits/sample [" & _MaxPossibleValue.ToString("0.0") & "," & _MinPossibleValue.ToString("0.0") & "]"
    End Function

End Class
End Namespace
