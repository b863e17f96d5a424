' Base for weighting filters; subclasses pass an order and may override the fallback name given
' here.
Namespace cyneLin
''' <summary>
''' Describes a frequency weighting filter
''' </summary>
Public MustInherit Class WeightingFilter : Inherits Filter

    ''' <summary>
    ''' Forwards the order unchanged to Filter.
    ''' </summary>
    Protected Sub New(ByVal Order As Integer)
        MyBase.New(Order)
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Weighting Filter"
        End Get
    End Property
End Class
End Namespace
