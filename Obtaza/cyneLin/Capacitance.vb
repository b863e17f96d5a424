' Represents a capacitance held in farads and, through IImpedance, turns it into a complex
' impedance at a given frequency. The scaled factories divide down to farads before storing, so
' Value from any of them is in farads, and GetImpedance uses it directly in the reactance formula.
Option Strict On

Namespace cyneLin

Public Class Capacitance
    Inherits PhysicalMeasure
    Implements IImpedance

    Friend Sub New(ByVal Value As UnitQuantity)
        MyBase.New(Value)
    End Sub

    Public Shared Function InFarads(ByVal Capacitance As Double) As Capacitance
        Return New Capacitance(New UnitQuantity(Capacitance, UnitQuantity.UnitSystem.Farads))
    End Function

    Public Shared Function InMicroFarads(ByVal Capacitance As Double) As Capacitance
        ' 4.7 µF is stored as 4.7 / 1e6 = 4.7e-6 F.
        Return New Capacitance(New UnitQuantity(Capacitance / 1000000, UnitQuantity.UnitSystem.Farads))
    End Function

    Public Shared Function InNanoFarads(ByVal Capacitance As Double) As Capacitance
        Return New Capacitance(New UnitQuantity(Capacitance / 1000000000, UnitQuantity.UnitSystem.Farads))
    End Function

    Public Shared Function InPicoFarads(ByVal Capacitance As Double) As Capacitance
        Return New Capacitance(New UnitQuantity(Capacitance / 1000000000000, UnitQuantity.UnitSystem.Farads))
    End Function

    Public Function GetImpedance(ByVal Freq As Frequency) As ComplexNumber Implements IImpedance.GetImpedance
        ' An infinite frequency gives a short, zero impedance, which is the limit of 1/(2πfC) as f
        ' grows.
        If Double.IsInfinity(Freq.Value) Then Return ComplexNumber.Zero
        'wtf does negative frequency capacitance mean??? well, infinity then...
        If Freq.Value <= 0 Then Return ComplexNumber.Infinity

        ' Purely reactive, -1/(2πfC): 1 µF at 1 kHz gives 2π·1000·1e-6 ≈ 0.006283, so about
        ' -j159.2 Ω.
        Return New ComplexNumber(0, -1 / (Math.PI * 2 * Freq.Value * Value))
    End Function

    Private ReadOnly Property Name() As String Implements IImpedance.Name
        Get
            ' Value here is the inherited Double, so the name is the bare number in farads with no
            ' unit suffix.
            Return Value.ToString
        End Get
    End Property
End Class

End Namespace
