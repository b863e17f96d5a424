Option Strict On

Namespace cyneLin

''' <summary>
''' Holds a non-negative resistance in ohms. The kilohm and megohm factories scale their input to
''' ohms and hand it to InOhms, and the arithmetic operators likewise rebuild their result through
''' InOhms. The two ValueIn properties scale the stored ohms back down. GetImpedance returns a real
''' impedance, and IImpedance callers reach it through a private wrapper.
''' </summary>
Public Class Resistance
    Inherits PhysicalMeasure
    Implements IImpedance

    Friend Sub New(ByVal Value As UnitQuantity)
        MyBase.New(Value)
    End Sub

    Public Shared Function InOhms(ByVal Ohms As Double) As Resistance
        ' Every factory and operator funnels through here, so a difference or product that comes
        ' out negative throws ArgumentException.
        If Ohms < 0 Then Throw New ArgumentException("Resistance values must be non-negative")
        Return New Resistance(New UnitQuantity(Ohms, UnitQuantity.UnitSystem.Ohms))
    End Function

    Public Shared Function InKilohms(ByVal KiloOhms As Double) As Resistance
        ' 1.5 kilohms is stored as 1500 ohms.
        Return InOhms(KiloOhms * 1000)
    End Function

    Public Shared Function InMegohms(ByVal MegaOhms As Double) As Resistance
        ' 2.2 megohms is stored as 2,200,000 ohms, and a negative argument throws in InOhms.
        Return InOhms(MegaOhms * 1000000)
    End Function

    Public ReadOnly Property ValueInKilohms() As Double
        Get
            ' A stored 4700 ohms reads back as 4.7.
            Return _Value.Value / 1000
        End Get
    End Property

    Public ReadOnly Property ValueInMegohms() As Double
        Get
            Return _Value.Value / 1000000
        End Get
    End Property

    Public Shared Operator +(ByVal F1 As Resistance, ByVal F2 As Resistance) As Resistance
        Return InOhms(F1.Value + F2.Value)
    End Operator

    Public Shared Operator -(ByVal F1 As Resistance, ByVal F2 As Resistance) As Resistance
        ' Subtracting 150 ohms from 100 ohms gives -50, which InOhms rejects.
        Return InOhms(F1.Value - F2.Value)
    End Operator

    Public Shared Operator /(ByVal F1 As Resistance, ByVal Denominator As Double) As Resistance
        ' A zero Denominator gives infinity, or NaN when the resistance is also zero. Both pass
        ' InOhms because neither compares below zero.
        Return InOhms(F1.Value / Denominator)
    End Operator

    Public Shared Operator *(ByVal F1 As Resistance, ByVal Multiplier As Double) As Resistance
        ' A negative Multiplier throws unless the resistance is zero, since -0 does not compare
        ' below zero.
        Return InOhms(F1.Value * Multiplier)
    End Operator

    Public Shared Operator *(ByVal Multiplier As Double, ByVal F1 As Resistance) As Resistance
        Return InOhms(F1.Value * Multiplier)
    End Operator

    Friend Function GetImpedance(ByVal Freq As Frequency) As ComplexNumber
        ' Purely real, so the frequency is ignored.
        Return New ComplexNumber(Value, 0)
    End Function

    ''' <summary>
    ''' Exposes the Friend GetImpedance to callers that only hold an IImpedance.
    ''' </summary>
    Private Function IImpedance_GetImpedance(ByVal Freq As Frequency) As ComplexNumber Implements IImpedance.GetImpedance
        Return GetImpedance(Freq)
    End Function

    Private ReadOnly Property Name() As String Implements IImpedance.Name
        Get
            ' The number only, with no unit suffix.
            Return Value.ToString
        End Get
    End Property
End Class

End Namespace
