' Names an eighth-order weighting filter; its fixed order passes through WeightingFilter to
' Filter.
Namespace cyneLin
Public Class AWeightingFilter : Inherits WeightingFilter
    Public Sub New()
        MyBase.New(8)
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "A-Weighting Filter"
        End Get
    End Property
End Class
End Namespace
