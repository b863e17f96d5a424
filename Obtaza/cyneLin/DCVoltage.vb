' Represents a DC voltage held in volts. InVolts is the only public way to build one, and each
' arithmetic operator returns a new instance made through it from the raw Double values.
Namespace cyneLin

Public Class DCVoltage
    Inherits PhysicalMeasure

    Protected Sub New(ByVal Voltage As Double)
        MyBase.New(New UnitQuantity(Voltage, UnitQuantity.UnitSystem.Volts))
    End Sub

    Public Shared Function InVolts(ByVal Voltage As Double) As DCVoltage
        Return New DCVoltage(Voltage)
    End Function

    Public Shared Operator +(ByVal F1 As DCVoltage, ByVal F2 As DCVoltage) As DCVoltage
        Return InVolts(F1.Value + F2.Value)
    End Operator

    Public Shared Operator -(ByVal F1 As DCVoltage, ByVal F2 As DCVoltage) As DCVoltage
        Return InVolts(F1.Value - F2.Value)
    End Operator

    Public Shared Operator /(ByVal F1 As DCVoltage, ByVal Denominator As Double) As DCVoltage
        ' A zero denominator gives infinity or NaN by Double rules rather than throwing.
        Return InVolts(F1.Value / Denominator)
    End Operator

    Public Shared Operator *(ByVal F1 As DCVoltage, ByVal Multiplier As Double) As DCVoltage
        Return InVolts(F1.Value * Multiplier)
    End Operator

    Public Shared Operator *(ByVal Multiplier As Double, ByVal F1 As DCVoltage) As DCVoltage
        ' This mirror overload lets the scalar appear on either side of the multiplication.
        Return InVolts(F1.Value * Multiplier)
    End Operator
End Class

End Namespace
