''' <summary>
''' Jobs that rest on UnitlessQuantity: levels and FSK settings in dB, and ratios of levels.
''' </summary>
Public Class QuantityTests

    <Fact>
    Public Sub SignalLevelScaledByADecibelRatioUsesItsAbsoluteValue()
        ' 20·log10(2) ≈ 6.02 dB is an amplitude ratio of 2, so 1 Vrms becomes 2 Vrms.
        Dim Doubled = SignalLevel.InVrms(1) * UnitlessQuantity.IndB(20 * Math.Log10(2))
        Assert.Equal(2.0, Doubled.ToVrms.Value, 6)
        Dim Ratio = SignalLevel.InVrms(3) / SignalLevel.InVrms(1.5)
        Assert.Equal(2.0, Ratio.ToAbsolute.Value, 6)
        Assert.Equal("-6.00 dB", UnitlessQuantity.IndB(-6).ToString)
    End Sub

    <Fact>
    Public Sub FSKPhysicalSettingsTwistIsInDecibels()
        Dim Mark As SignalLevel = Nothing, Space As SignalLevel = Nothing
        ' A twist of 3 (about 9.54 dB) makes the two levels differ by a factor of 3 and average to
        ' the given 1 Vrms: (0.5 + 1.5) / 2 = 1.
        FSKPhysicalSettings.CalculateTwist(SignalLevel.InVrms(1), UnitlessQuantity.IndB(20 * Math.Log10(3)), Mark, Space)
        Assert.Equal(0.5, Mark.ToVrms.Value, 6)
        Assert.Equal(1.5, Space.ToVrms.Value, 6)
        Dim Settings = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.InVrms(1))
        ' With no twist argument the twist is 0 dB, a ratio of 1.
        Assert.Equal(1.0, Settings.Twist.ToAbsolute.Value, 6)
        Settings = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.InVrms(1), UnitlessQuantity.IndB(20 * Math.Log10(3)))
        Assert.Equal(3.0, Settings.Twist.ToAbsolute.Value, 6)
    End Sub

End Class
