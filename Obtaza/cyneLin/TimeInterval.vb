' Represents a signed time span stored in seconds, with a millisecond factory and view, an
' absolute value, and arithmetic that returns new second-valued instances. TimeStamp subtraction
' produces these, and dividing a count by an interval yields a Frequency.
Option Strict On

Namespace cyneLin

Public Class TimeInterval
    Inherits PhysicalMeasure

    Friend Sub New(ByVal Value As UnitQuantity)
        MyBase.New(Value)
    End Sub

    Public Shared Function InSeconds(ByVal Seconds As Double) As TimeInterval
        Return New TimeInterval(New UnitQuantity(Seconds, UnitQuantity.UnitSystem.Seconds))
    End Function

    Public Shared Function InMilliseconds(ByVal ms As Double) As TimeInterval
        ' 250 ms is stored as 0.25 s.
        Return New TimeInterval(New UnitQuantity(ms / 1000, UnitQuantity.UnitSystem.Seconds))
    End Function

    Public ReadOnly Property ValueInMilliseconds() As Double
        Get
            Return Value * 1000
        End Get
    End Property

    Public Function Abs() As TimeInterval
        ' A non-negative interval returns this same instance; only a negative one produces a new
        ' object.
        If Value >= 0 Then Return Me
        Return InSeconds(Math.Abs(Value))
    End Function

    Public Shared Operator +(ByVal X As TimeInterval, ByVal Y As TimeInterval) As TimeInterval
        Return InSeconds(X.Value + Y.Value)
    End Operator

    Public Shared Operator -(ByVal F1 As TimeInterval, ByVal F2 As TimeInterval) As TimeInterval
        Return InSeconds(F1.Value - F2.Value)
    End Operator

    Public Shared Operator /(ByVal F1 As TimeInterval, ByVal Denominator As Double) As TimeInterval
        Return InSeconds(F1.Value / Denominator)
    End Operator

    Public Shared Operator *(ByVal F1 As TimeInterval, ByVal Multiplier As Double) As TimeInterval
        Return InSeconds(F1.Value * Multiplier)
    End Operator

    Public Shared Operator *(ByVal Multiplier As Double, ByVal F1 As TimeInterval) As TimeInterval
        Return InSeconds(F1.Value * Multiplier)
    End Operator

    Public Shared Operator /(ByVal Numerator As Double, ByVal Denominator As TimeInterval) As Frequency
        ' Cycles over time: 1 / 0.002 s gives 500 Hz. A zero interval gives infinite hertz, which
        ' Capacitance.GetImpedance treats as a short.
        Return Frequency.InHz(Numerator / Denominator.Value)
    End Operator
End Class

End Namespace
