' Names a tenth-order weighting filter; the order 10 is fixed here and passed to WeightingFilter.
Namespace cyneLin
Public Class O41PsosphometricFilter : Inherits WeightingFilter

    Public Sub New()
        MyBase.New(10)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ITU O.41 Psosphometric Weighting Filter"
        End Get
    End Property
End Class
End Namespace
