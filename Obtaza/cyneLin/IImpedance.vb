' A named impedance that gives a complex value at any frequency.
Namespace cyneLin

    Public Interface IImpedance

        Function GetImpedance(ByVal Freq As Frequency) As ComplexNumber

        ReadOnly Property Name() As String

    End Interface

End Namespace
