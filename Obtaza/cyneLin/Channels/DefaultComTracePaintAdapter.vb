' Concrete adapter with unchanged painting; ToString gives its selector label.
Namespace cyneLin.Channels
Friend Class DefaultComTracePaintAdapter
    Inherits ComTracePaintAdapter

    Public Overrides Function ToString() As String
        Return "Show Trace Labels"
    End Function
End Class
End Namespace
