Namespace cyneLin
    ''' <summary>
    ''' An eighth order filter that can be used to detect the upper two characters of a DTMF character
    ''' </summary>
    Public Class DTMFColumnFilter
        Inherits Filter

        Public Sub New()
            ' The order is fixed at 8, and this filter takes no frequency parameters.
            MyBase.New(8)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "DTMF Column Filter"
            End Get
        End Property
    End Class
End Namespace
