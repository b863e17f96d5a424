' Describes a high-pass filter by order, classification and corner frequency. These values are
' fixed by the Friend constructor and are read through read-only properties.
Namespace cyneLin
    Public Class HighPassFilter
        Inherits Filter

        Private _Corner As Frequency
        Private _Classification As FilterClassification

        Friend Sub New(Order As Integer, Classification As FilterClassification, Corner As Frequency)
            MyBase.New(Order)
            _Corner = Corner
            _Classification = Classification
        End Sub

        Public ReadOnly Property Classification As FilterClassification
            Get
                Return _Classification
            End Get
        End Property

        Public ReadOnly Property CornerFrequency As Frequency
            Get
                Return _Corner
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                ' GetName returns Nothing for an undefined classification value. For Butterworth,
                ' the name is "Butterworth High Pass Filter Fc=" followed by the corner frequency.
                Return (System.Enum.GetName(GetType(FilterClassification), _Classification) & " High Pass Filter Fc=") & CornerFrequency
            End Get
        End Property
    End Class
End Namespace
