' Names an eighth-order weighting filter, passing its fixed order up through the WeightingFilter
' constructor.
Namespace cyneLin
Public Class CMessageFilter : Inherits WeightingFilter
    Public Sub New()
        MyBase.New(8)
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "C-Message Filter"
        End Get
    End Property
End Class
End Namespace
