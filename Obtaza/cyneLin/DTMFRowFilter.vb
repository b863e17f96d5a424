Namespace cyneLin
    ''' <summary>
    ''' A 14th order filter that can be used to detect the bottom four characters of the DTMF character set
    ''' </summary>
    Public Class DTMFRowFilter
        Inherits Filter

        Public Sub New()
            ' The order is fixed at 14, and this filter takes no frequency parameters.
            MyBase.New(14)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "DTMF Row Filter"
            End Get
        End Property
    End Class
End Namespace
