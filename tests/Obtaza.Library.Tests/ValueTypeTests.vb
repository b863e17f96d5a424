''' <summary>
''' Value types and their unit formatting, impedances and terminated levels: the numbers every
''' generator, meter and status panel shows.
''' </summary>
Public Class ValueTypeTests

    <Fact>
    Public Sub SignalLevelConvertsBetweenVrmsDbmAndDbv()
        Assert.Equal("1.00 Vrms", SignalLevel.InVrms(1).ToString)
        ' 0 dBm is 1 mW into 600 Ω: √(0.001 × 600) ≈ 0.7746 Vrms.
        Assert.Equal(0.7746, SignalLevel.IndBm(0).ToVrms.Value, 4)
        ' 20·log10(0.5) ≈ −6.02 dBV.
        Assert.Equal(-6.02, SignalLevel.InVrms(0.5).ToRepresentation(SignalLevel.LevelSpecification.dBV).Value, 2)
        Assert.Equal(0.0, SignalLevel.InVrms(0.7746).TodBm.Value, 3)
        ' Levels are compared by voltage across representations: 1 V > 0.7746 V.
        Assert.True(SignalLevel.IndBV(0) > SignalLevel.IndBm(0))
        ' Levels add as voltages, 1 + 1 = 2, not as powers.
        Assert.Equal(2.0, (SignalLevel.IndBV(0) + SignalLevel.IndBV(0)).Value, 6)
        ' 9 is not a defined representation.
        Assert.Throws(Of ArgumentException)(Sub() SignalLevel.InRepresentation(1, CType(9, SignalLevel.LevelSpecification)))
    End Sub

    <Fact>
    Public Sub MeasuresScaleToMetricPrefixesWhenShown()
        Assert.Equal("1.20 kHz", Frequency.InkHz(1.2).ToString)
        ' Dividing 1 by a time gives a frequency: 1 / 20 ms = 50 Hz.
        Assert.Equal(50.0, (1 / TimeInterval.InMilliseconds(20)).Value, 6)
        ' The text of a TimeInterval ends with a space.
        Assert.Equal("80.00 ms ", TimeInterval.InMilliseconds(80).ToString)
        Assert.Equal("-48.0 V", DCVoltage.InVolts(-48).ToString)
        Assert.Equal("25.0 mA", DCCurrent.InMilliAmps(25).ToString)
        Assert.Equal("150 nF", Capacitance.InNanoFarads(150).ToString)
        ' Angles wrap within one turn and keep their sign: 370° becomes 10°, and −370° becomes
        ' −10°.
        Assert.Equal(10.0, Phase.InDegrees(370).ValueInDegrees, 6)
        Assert.Equal(-10.0, Phase.InDegrees(-370).ValueInDegrees, 6)
        Assert.Equal(Math.PI / 2, Phase.InDegrees(90).ValueInRadians, 6)
    End Sub

    <Fact>
    Public Sub MagnitudesThatCannotBeNegativeRefuseIt()
        ' A SignalLevel or a Resistance cannot go below zero, so a negative difference throws. A
        ' DCVoltage difference may be negative.
        Assert.Throws(Of ArgumentException)(Function() SignalLevel.InVrms(1) - SignalLevel.InVrms(2))
        Assert.Throws(Of ArgumentException)(Function() Resistance.InOhms(600) - Resistance.InOhms(900))
        Assert.Equal(-0.3, (DCVoltage.InVolts(0.1) - DCVoltage.InVolts(0.4)).Value, 6)
    End Sub

    <Fact>
    Public Sub ComplexNumbersMultiplyAndDivide()
        ' (1 + 2i)(3 + 4i) = 3 + 4i + 6i + 8i² = −5 + 10i.
        Dim P = New ComplexNumber(1, 2) * New ComplexNumber(3, 4)
        Assert.Equal(-5.0, P.Real, 9)
        Assert.Equal(10.0, P.Imaginary, 9)
        ' 1 / (3 + 4i) = (3 − 4i) / 25 = 0.12 − 0.16i. The magnitude of 3 + 4i is √(9 + 16) = 5.
        Dim Q = 1.0 / New ComplexNumber(3, 4)
        Assert.Equal(0.12, Q.Real, 9)
        Assert.Equal(-0.16, Q.Imaginary, 9)
        Assert.Equal(5.0, New ComplexNumber(3, 4).Magnitude, 9)
        ' A number counts as infinite when one part is infinite, even if the other is NaN.
        Assert.True(New ComplexNumber(Double.PositiveInfinity, Double.NaN).IsInfinite)
    End Sub

    <Fact>
    Public Sub UnitsFormatterFormatsAsItsDocumentationSays()
        ' Engineering format scales to a metric prefix: 1240 becomes 1.24 k, and 0.5 becomes 500
        ' m.
        Assert.Equal("1.24 kW", aiLibrary.UnitsFormatter.FormatEngineering(1240, "W"))
        Assert.Equal("500 mV", aiLibrary.UnitsFormatter.FormatEngineering(0.5, "V"))
        Assert.Equal("0.12", aiLibrary.UnitsFormatter.FormatSigFigs(0.1234, 2))
        ' With these arguments the trailing zero is kept, giving "1.10".
        Assert.Equal("1.10", aiLibrary.UnitsFormatter.FormatSigFigs(1.1, 3, 2, False))
        Assert.Equal("1:30.23", aiLibrary.UnitsFormatter.SecondsToTimeString(90.234, False, 2))
        ' By default the time rounds to whole seconds and carries into the minute: 119.7 s becomes
        ' 2:00.
        Assert.Equal("2:00", aiLibrary.UnitsFormatter.SecondsToTimeString(119.7))
        ' Large values are written in full, with no exponent.
        Assert.Equal("3000000000", aiLibrary.UnitsFormatter.FormatSigFigs(3000000000.0))
        ' The culture sets the decimal separator.
        Assert.Equal("1,24 kW", aiLibrary.UnitsFormatter.FormatEngineering(1240, "W", Globalization.CultureInfo.GetCultureInfo("de-DE")))
    End Sub

    <Fact>
    Public Sub SerialNumberFindsItsModel()
        ' Parse trims the spaces around the text.
        Dim SN = SerialNumber.Parse(" SN140001 ")
        Assert.True(SN.IsValid)
        Assert.Equal("AI-5620", aiModel.GetModel(SN).Name)
        Assert.True(SerialNumber.Parse("SN129950").IsDemoUnit)
        ' "SN12" has too few digits: it is invalid and finds no model.
        Assert.False(SerialNumber.Parse("SN12").IsValid)
        Assert.Null(aiModel.GetModel(SerialNumber.Parse("SN12")))
        ' A number can be valid and still match no model.
        Assert.Null(aiModel.GetModel(SerialNumber.Create(990001)))
        Assert.False(SerialNumber.Create(999999).NextSerialNumber.IsValid)
        ' ToString and Parse round-trip, and the = operator compares the values.
        Assert.True(SerialNumber.Parse(SerialNumber.Create(12345).ToString) = SerialNumber.Create(12345))
    End Sub

    <Fact>
    Public Sub NetworksCombineAndCapacitanceIsNegativeReactance()
        Dim F = Frequency.InHz(1000)
        ' 600 ∥ 900 = 600 × 900 / 1500 = 360 Ω. In series they give 1500 Ω.
        Assert.Equal(360.0, New ParallelImpedance(Impedance.Resistive_600, Impedance.Resistive_900).GetImpedance(F).Real, 6)
        Assert.Equal(1500.0, New SeriesImpedance(Impedance.Resistive_600, Impedance.Resistive_900).GetImpedance(F).Real, 6)
        ' At 1 kHz, 1 µF is −1 / (2π × 1000 × 10⁻⁶) ≈ −159.15 Ω.
        Assert.Equal(-159.15, Capacitance.InMicroFarads(1).GetImpedance(F).Imaginary, 2)
        ' TBR_21 is 270 Ω plus 750 Ω parallel with 150 nF. At 1 kHz the capacitor is −j1061.0 Ω,
        ' and 750 ∥ −j1061.0 = 500.1 − j353.5; adding 270 gives 770.1 − j353.5.
        Dim Z = Impedance.TBR_21.GetImpedance(F)
        Assert.Equal(770.1, Z.Real, 1)
        Assert.Equal(-353.5, Z.Imaginary, 1)
        Assert.True(Impedance.TBR_21 = New ComplexImpedance(Resistance.InOhms(270), Resistance.InOhms(750), Capacitance.InNanoFarads(150)))
        Assert.True(Impedance.Resistive_600 <> Impedance.Resistive_900)
    End Sub

    <Fact>
    Public Sub GeneratorAndTerminatedLevelsAreInverseDividers()
        Dim F = Frequency.InHz(1000)
        ' Equal 600 Ω source and load halve the generator voltage, so 1 Vrms on the line needs 2
        ' Vrms. The terminated level reverses that.
        Dim Gen = SignalLevel.CalculateGeneratorLevel(SignalLevel.InVrms(1), F, Impedance.Resistive_600, Impedance.Resistive_600)
        Assert.Equal(2.0, Gen.ToVrms.Value, 6)
        Assert.Equal(1.0, SignalLevel.CalculateTerminatedLineLevel(Gen, F, Impedance.Resistive_600, Impedance.Resistive_600).Value, 6)
        ' 0 dBm is 0.7746 Vrms. The generator level is the line level × |Zs + Zl| / |Zl| = 0.7746
        ' × 1414.96 / 847.36 ≈ 1.2935.
        Gen = SignalLevel.CalculateGeneratorLevel(SignalLevel.IndBm(0), F, Impedance.Resistive_600, Impedance.TBR_21)
        Assert.Equal(1.29345, Gen.Value, 5)
        Assert.Equal(0.7746, SignalLevel.CalculateTerminatedLineLevel(Gen, F, Impedance.Resistive_600, Impedance.TBR_21).Value, 4)
    End Sub

    <Fact>
    Public Sub OpenCircuitsPassOrBlockTheLevel()
        ' At 0 Hz a capacitor's reactance is infinite, so 1 F acts as an open circuit.
        Dim Open = Capacitance.InFarads(1)
        Dim DC = Frequency.InHz(0)
        Dim Level = SignalLevel.InVrms(1)
        ' An open load draws no current, so nothing drops and the same instance comes back.
        Assert.Same(Level, SignalLevel.CalculateGeneratorLevel(Level, DC, Impedance.Resistive_600, Open))
        ' A load of Nothing is handled the same way.
        Assert.Same(Level, SignalLevel.CalculateTerminatedLineLevel(Level, DC, Impedance.Resistive_600, Nothing))
        ' An open source passes nothing to the line, so the level is 0.
        Assert.Equal(0.0, SignalLevel.CalculateTerminatedLineLevel(Level, DC, Open, Impedance.Resistive_600).Value)
        ' No finite generator level can drive the line through an open source, so this throws.
        Assert.Throws(Of ArgumentException)(Sub() SignalLevel.CalculateGeneratorLevel(Level, DC, Open, Impedance.Resistive_600))
    End Sub

End Class
