' Represents a frequency stored in hertz, with a kHz factory and view, percentage shifting,
' ordering through IComparable, and arithmetic that produces new Hz-valued instances. Other types
' feed into it: dividing by a TimeInterval yields a Frequency, and Capacitance reads its Value as
' hertz in the impedance formula.
Option Strict On

Namespace cyneLin

Public Class Frequency
    Inherits PhysicalMeasure
    Implements IComparable

    Friend Sub New(ByVal Value As UnitQuantity)
        MyBase.New(Value)
    End Sub

    Public Function PercentShift(ByVal Percent As Double) As Frequency
        ' Percent is relative: 1000 Hz shifted by 10 gives 1000 × 1.1 = 1100 Hz, and shifted by
        ' -50 gives 500 Hz.
        Return InHz(Value * (1 + (Percent / 100)))
    End Function

    Public Shared Function InHz(ByVal Hz As Double) As Frequency
        Return New Frequency(New UnitQuantity(Hz, UnitQuantity.UnitSystem.Hz))
    End Function

    Public Shared Function InkHz(ByVal kHz As Double) As Frequency
        ' 2.5 kHz is stored as 2500 Hz.
        Return New Frequency(New UnitQuantity(kHz * 1000, UnitQuantity.UnitSystem.Hz))
    End Function

    Public ReadOnly Property ValueInkHz() As Double
        Get
            Return Value / 1000
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim R As Frequency = TryCast(obj, Frequency)
        If R Is Nothing Then Throw New ArgumentException("Cannot compare " & obj.ToString & " to Frequency")
        ' Compares the raw hertz Doubles; an argument of any other type raises ArgumentException.
        Return Value.CompareTo(R.Value)
    End Function

    Public Shared Operator +(ByVal F1 As Frequency, ByVal F2 As Frequency) As Frequency
        Return InHz(F1.Value + F2.Value)
    End Operator

    Public Shared Operator -(ByVal F1 As Frequency, ByVal F2 As Frequency) As Frequency
        Return InHz(F1.Value - F2.Value)
    End Operator

    Public Shared Operator /(ByVal F1 As Frequency, ByVal Value As Double) As Frequency
        Return InHz(F1.Value / Value)
    End Operator

    Public Shared Operator *(ByVal F1 As Frequency, ByVal Value As Double) As Frequency
        Return InHz(F1.Value * Value)
    End Operator

    Public Shared Operator *(ByVal Value As Double, ByVal F1 As Frequency) As Frequency
        Return InHz(F1.Value * Value)
    End Operator
End Class

End Namespace
