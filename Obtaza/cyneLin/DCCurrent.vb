' Represents a direct current held in amps, with a milliamp factory and view. Each arithmetic
' operator rebuilds a new amp-valued instance from the raw Doubles. The constructor is Protected,
' so code outside the class hierarchy gets instances only from InAmps or InMilliAmps.
Namespace cyneLin

Public Class DCCurrent
    Inherits PhysicalMeasure

    Protected Sub New(ByVal Amps As Double)
        MyBase.New(New UnitQuantity(Amps, UnitQuantity.UnitSystem.Amps))
    End Sub

    Public Shared Function InMilliAmps(ByVal mA As Double) As DCCurrent
        ' 250 mA becomes 0.25 A; ValueInMilliAmps reverses this by multiplying by 1000.
        Return New DCCurrent(mA / 1000)
    End Function

    Public Shared Function InAmps(ByVal A As Double) As DCCurrent
        Return New DCCurrent(A)
    End Function

    Public ReadOnly Property ValueInMilliAmps() As Double
        Get
            Return Value * 1000
        End Get
    End Property

    Public Shared Operator +(ByVal F1 As DCCurrent, ByVal F2 As DCCurrent) As DCCurrent
        Return InAmps(F1.Value + F2.Value)
    End Operator

    Public Shared Operator -(ByVal F1 As DCCurrent, ByVal F2 As DCCurrent) As DCCurrent
        Return InAmps(F1.Value - F2.Value)
    End Operator

    Public Shared Operator /(ByVal F1 As DCCurrent, ByVal Denominator As Double) As DCCurrent
        ' Division follows Double rules: a zero denominator yields infinity or NaN rather than an
        ' exception.
        Return InAmps(F1.Value / Denominator)
    End Operator

    Public Shared Operator *(ByVal F1 As DCCurrent, ByVal Multiplier As Double) As DCCurrent
        Return InAmps(F1.Value * Multiplier)
    End Operator

    Public Shared Operator *(ByVal Multiplier As Double, ByVal F1 As DCCurrent) As DCCurrent
        Return InAmps(F1.Value * Multiplier)
    End Operator
End Class

End Namespace
