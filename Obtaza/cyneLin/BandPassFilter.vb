' Describes a band-pass filter by order, classification and center frequency. These values are
' fixed by the Friend constructor, so instances come from factories inside the assembly such as
' Filter.BandPass.
Namespace cyneLin
    Public Class BandPassFilter
        Inherits Filter

        Private _CenterFreq As Frequency
        Private _Classification As FilterClassification

        Friend Sub New(Order As Integer, Classification As FilterClassification, Center As Frequency)
            MyBase.New(Order)
            _CenterFreq = Center
            _Classification = Classification
        End Sub

        Public ReadOnly Property CenterFrequency As Frequency
            Get
                Return _CenterFreq
            End Get
        End Property

        Public ReadOnly Property Classification As FilterClassification
            Get
                Return _Classification
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                ' GetName returns Nothing for an undefined classification value, so the name then
                ' starts directly with the fixed band-pass text.
                Return (System.Enum.GetName(GetType(FilterClassification), _Classification) & " Band Pass Filter @ ") & _CenterFreq
            End Get
        End Property
    End Class
End Namespace
