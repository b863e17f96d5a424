' Represents a signal amplitude that remembers which representation it was created in (Vrms, dBm
' or dBV), while the wrapped UnitQuantity holds the value in that form. Conversions between
' representations build new instances. The =, <, > and arithmetic operators first convert both
' sides to Vrms, so mixed representations combine by actual amplitude, and level-valued arithmetic
' results come back as Vrms. The two shared calculators treat the generator and termination
' impedances as a voltage divider at a given frequency, moving between the generator level and the
' level at the termination.
Option Strict On

Imports Obtaza.aiLibrary.UnitTest

Namespace cyneLin

''' <summary>
''' Absolute value expressed as a signal level; suitable for expressing amplitude of any DC or AC signal. 
''' </summary>
Public Class SignalLevel
    Inherits PhysicalMeasure

    ''' <summary>
    ''' The initial dBV is overwritten by the only constructor, so the field reflects the Spec
    ''' argument.
    ''' </summary>
    Private _Spec As LevelSpecification = LevelSpecification.dBV

    Friend Sub New(ByVal Value As UnitQuantity, ByVal Spec As SignalLevel.LevelSpecification)
        MyBase.New(Value)
        _Spec = Spec
    End Sub

    ReadOnly Property Specification() As LevelSpecification
        Get
            Return _Spec
        End Get
    End Property

    Public Function ToVrms() As SignalLevel
        ' Converts the stored quantity to linear form and relabels it Vrms; comparisons and
        ' arithmetic go through this conversion.
        Return New SignalLevel(_Value.ToAbsolute, LevelSpecification.Vrms)
    End Function

    ''' <summary>
    ''' Voltage at 0 dBm for a 600 Ω line: 1 mW into 600 Ω is sqrt(0.6) ≈ 0.7746 Vrms.
    ''' </summary>
    Const dBm600Ref As Double = 0.77459669
    Public Function TodBm() As SignalLevel
        Return New SignalLevel(_Value.ToDb(dBm600Ref, "m"), LevelSpecification.dBm)
    End Function

    Public Function TodB() As SignalLevel
        ' dBV uses a 1 V reference and no suffix tag, which is how it differs from dBm.
        Return New SignalLevel(_Value.ToDb(1, Nothing), LevelSpecification.dBV)
    End Function

    Public Function ToRepresentation(ByVal Spec As LevelSpecification) As SignalLevel
        Select Case Spec
            Case LevelSpecification.dBm : Return TodBm()
            Case LevelSpecification.Vrms : Return ToVrms()
            Case LevelSpecification.dBV : Return TodB()
            ' Any unlisted specification returns this same instance unconverted rather than
            ' throwing, unlike InRepresentation.
            Case Else : Return Me
        End Select
    End Function

    ''' <summary>
    ''' Create SignalLevel expressed in Vrms
    ''' </summary>
    Public Shared Function InVrms(ByVal Vrms As Double) As SignalLevel
        ' Because negative input is rejected here, every operator that builds its result through
        ' InVrms throws when that result goes negative.
        If Vrms < 0 Then Throw New ArgumentException("Signal levels expressed in Vrms cannot be negative")
        Return New SignalLevel(New UnitQuantity(Vrms, UnitQuantity.UnitSystem.Volts_RMS), LevelSpecification.Vrms)
    End Function

    Public Shared Function IndBm(ByVal dBm As Double) As SignalLevel
        ' Built with the dBm reference and the "m" tag, the same pair TodBm uses, so values from
        ' either path are in the same form.
        Return New SignalLevel(New UnitQuantity(dBm, dBm600Ref, UnitQuantity.UnitSystem.Volts_RMS, "m"), LevelSpecification.dBm)
    End Function

    Public Shared Function IndBV(ByVal dBV As Double) As SignalLevel
        Return New SignalLevel(New UnitQuantity(dBV, 1, UnitQuantity.UnitSystem.Volts_RMS, Nothing), LevelSpecification.dBV)
    End Function

    Public Shared Function InRepresentation(ByVal Value As Double, ByVal Specification As LevelSpecification) As SignalLevel
        Select Case Specification
            Case LevelSpecification.dBm : Return IndBm(Value)
            Case LevelSpecification.dBV : Return IndBV(Value)
            Case LevelSpecification.Vrms : Return InVrms(Value)
            ' Unlike ToRepresentation, an unknown specification throws here.
            Case Else : Throw New ArgumentException("Unknown or unsupported level specification")
        End Select
    End Function

    ''' <summary>
    ''' Determine output level of a generator such that it will yield the desired termination level
    ''' </summary>
    ''' <param name="DesiredLineLevel">Desired level of signal at termination point</param>
    ''' <param name="Freq">Signal frequency (for complex impedance calculation)</param>
    ''' <param name="GeneratorOutputZ">Generator output impedance</param>
    ''' <param name="TerminationZ">End of line terminating impedance</param>
    ''' <returns>The level to drive the generator for to achieve the desired level at the termination point</returns>
    Public Shared Function CalculateGeneratorLevel(ByVal DesiredLineLevel As SignalLevel, ByVal Freq As Frequency, _
        ByVal GeneratorOutputZ As IImpedance, ByVal TerminationZ As IImpedance) As SignalLevel

        ' Desired level, frequency and source impedance are mandatory, and a missing one raises
        ' NullReferenceException.
        If DesiredLineLevel Is Nothing OrElse Freq Is Nothing OrElse GeneratorOutputZ Is Nothing Then Throw New NullReferenceException
        ' No termination acts as an open circuit: no current flows, so the generator must produce
        ' exactly the desired level.
        If TerminationZ Is Nothing Then Return DesiredLineLevel

        Dim ZT As ComplexNumber = TerminationZ.GetImpedance(Freq)
        ' An infinite termination is likewise an open circuit, with no drop across the source.
        If ZT.IsInfinite Then Return DesiredLineLevel

        Dim ZG As ComplexNumber = GeneratorOutputZ.GetImpedance(Freq)
        If ZG.IsInfinite Then Throw New ArgumentException("Source impedance evaluates to infinite magnitude at " & Freq.ToString _
             & " and resulting signal level cannot be calcualted")
        ' A zero source impedance is an ideal source, so the line sees the generator level
        ' directly.
        If ZG.Magnitude <= 0 Then Return DesiredLineLevel

        ' Inverts the divider Vline = Vgen·ZT/(ZG+ZT). With a 600 Ω source and a 600 Ω load,
        ' |(600+600)/600| = 2, so a desired 0.775 Vrms needs 1.55 Vrms. The product goes through
        ' the Vrms operator, so this path returns Vrms, while the early returns keep the caller's
        ' representation.
        Return DesiredLineLevel * ((ZG + ZT) / ZT).Magnitude
    End Function

    ''' <summary>
    ''' Given a generator level, determine resulting level at a terminating impedance
    ''' </summary>
    ''' <param name="GeneratorLevel">The level in Vrms of the generator</param>
    ''' <param name="Freq">Frequency (for complex impedance calculation)</param>
    ''' <param name="GeneratorOutputZ">Generator output impedance</param>
    ''' <param name="TerminationZ">End of line terminating impedance</param>
    ''' <returns>The level in Vrms at the terminating impedance</returns>
    Public Shared Function CalculateTerminatedLineLevel(ByVal GeneratorLevel As SignalLevel, ByVal Freq As Frequency, _
                         ByVal GeneratorOutputZ As IImpedance, ByVal TerminationZ As IImpedance) As SignalLevel

        If GeneratorLevel Is Nothing OrElse Freq Is Nothing OrElse GeneratorOutputZ Is Nothing Then Throw New NullReferenceException
        If TerminationZ Is Nothing Then Return GeneratorLevel

        Dim ZT As ComplexNumber = TerminationZ.GetImpedance(Freq)
        If ZT.IsInfinite Then Return GeneratorLevel
        Dim ZG As ComplexNumber = GeneratorOutputZ.GetImpedance(Freq)
        ' An infinite source impedance lets no signal through, so the termination sees 0 Vrms,
        ' whereas the generator calculation throws in this case.
        If ZG.IsInfinite Then Return InVrms(0)
        If ZG.Magnitude <= 0 Then Return GeneratorLevel
        ' Divider ratio |ZT/(ZG+ZT)|: 1 Vrms through 600 Ω into 600 Ω gives 0.5 Vrms. With a 1 µF
        ' load at 1 kHz, about -j159 Ω, the ratio is 159/|600−j159| ≈ 159/620.7 ≈ 0.256.
        Return GeneratorLevel * (ZT / (ZG + ZT)).Magnitude
    End Function

    Public Enum LevelSpecification As Integer
        Vrms
        dBm
        dBV
    End Enum

    Public Shared Operator >(ByVal F1 As SignalLevel, ByVal F2 As SignalLevel) As Boolean
        ' Compared in Vrms so that a dBm level and a Vrms level order by actual amplitude; >= and
        ' <= come from PhysicalMeasure and compare the stored quantities instead.
        Return F1.ToVrms.Value > F2.ToVrms.Value
    End Operator

    Public Shared Operator <(ByVal F1 As SignalLevel, ByVal F2 As SignalLevel) As Boolean
        Return F1.ToVrms.Value < F2.ToVrms.Value
    End Operator

    Public Shared Operator =(ByVal F1 As SignalLevel, ByVal F2 As SignalLevel) As Boolean
        If F1 Is Nothing AndAlso F2 Is Nothing Then Return True
        If F1 Is Nothing Xor F2 Is Nothing Then Return False
        ' Nothing handling matches PhysicalMeasure, and set levels are equal when their Vrms
        ' values are exactly equal.
        Return F1.ToVrms.Value = F2.ToVrms.Value
    End Operator

    Public Shared Operator <>(ByVal F1 As SignalLevel, ByVal F2 As SignalLevel) As Boolean
        Return Not (F1 = F2)
    End Operator

    Public Shared Operator +(ByVal F1 As SignalLevel, ByVal F2 As SignalLevel) As SignalLevel
        ' Sums linear voltages, not decibels: 1 Vrms + 0.5 Vrms = 1.5 Vrms whatever the
        ' representations of the inputs.
        Return InVrms(F1.ToVrms.Value + F2.ToVrms.Value)
    End Operator

    Public Shared Operator -(ByVal F1 As SignalLevel, ByVal F2 As SignalLevel) As SignalLevel
        ' If F2 is larger, the difference is negative and InVrms throws ArgumentException.
        Return InVrms(F1.ToVrms.Value - F2.ToVrms.Value)
    End Operator

    Public Shared Operator /(ByVal F1 As SignalLevel, ByVal Denominator As Double) As SignalLevel
        ' Dividing by zero gives positive infinity, or NaN for a zero level, and neither trips the
        ' negative check in InVrms.
        Return InVrms(F1.ToVrms.Value / Denominator)
    End Operator

    Public Shared Operator *(ByVal F1 As SignalLevel, ByVal Multiplier As Double) As SignalLevel
        ' A negative multiplier makes InVrms throw.
        Return InVrms(F1.ToVrms.Value * Multiplier)
    End Operator

    Public Shared Operator *(ByVal Multiplier As Double, ByVal F1 As SignalLevel) As SignalLevel
        Return F1 * Multiplier
    End Operator

    Public Shared Operator *(ByVal F1 As SignalLevel, ByVal Multiplier As UnitlessQuantity) As SignalLevel
        ' Takes the unitless quantity's absolute form as the linear multiplier before scaling in
        ' Vrms.
        Return F1 * Multiplier.ToAbsolute.Value
    End Operator

    Public Shared Operator *(ByVal Multiplier As UnitlessQuantity, ByVal F1 As SignalLevel) As SignalLevel
        Return F1 * Multiplier
    End Operator

    Public Shared Operator /(ByVal Numerator As SignalLevel, ByVal Denominator As SignalLevel) As UnitlessQuantity
        ' The denominator is normalised to Vrms first so the zero check sees the linear value; a
        ' zero denominator gives positive infinity even when the numerator is also zero.
        Denominator = Denominator.ToVrms
        If Denominator.Value = 0 Then
            Return UnitlessQuantity.InAbsolute(Double.PositiveInfinity)
            'NaN returned if 0/0, but i won't do a NaN check just in case the conversion screws things up...
        End If
        ' 2 Vrms over 0.5 Vrms gives an absolute ratio of 4.
        Return UnitlessQuantity.InAbsolute(Numerator.ToVrms.Value / Denominator.Value)
    End Operator

    <UnitTestMethod()> Private Shared Sub UnitTest()
        ' Checks that a Vrms level keeps its value and formats with two decimals and the Vrms
        ' suffix.
        Dim X As SignalLevel = SignalLevel.InVrms(1)
        If X.Value <> 1 Then Throw New Exception("Invalid value")
        If X.ToString <> "1.00 Vrms" Then Throw New Exception("Unexpected ToString")
    End Sub

End Class

End Namespace
