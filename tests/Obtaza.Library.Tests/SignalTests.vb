''' <summary>
''' Signal descriptions handed to the generators or built from detections: DTMF, CAS, multi-tone
''' sequences, cadences, ringing and pulse dialing.
''' </summary>
Public Class SignalTests

    <Fact>
    Public Sub DTMFKeysAndFrequenciesMapBothWays()
        ' The order of the two frequencies does not matter.
        Assert.Equal("5"c, DTMF.GetKey(Frequency.InHz(770), Frequency.InHz(1336)))
        Assert.Equal("5"c, DTMF.GetKey(Frequency.InHz(1336), Frequency.InHz(770)))
        ' 1300 Hz matches no DTMF column, so the key comes back as '?'.
        Assert.Equal("?"c, DTMF.GetKey(Frequency.InHz(770), Frequency.InHz(1300)))
        ' The second argument is a percentage offset: row '1' is 697 Hz, and 697 × 1.02 = 710.94.
        Assert.Equal(710.94, DTMF.GetRowFrequency("1"c, 2).Value, 2)
        Assert.Equal("#"c, New DTMF("#"c, SignalLevel.IndBV(-10)).Key)
        Assert.Throws(Of ArgumentException)(Function() New DTMF("X"c, SignalLevel.IndBV(-10)))
    End Sub

    <Fact>
    Public Sub DTMFDialingIsASequenceOfDigitsAndGaps()
        ' Each digit becomes one tone and one cadence interval: 100 ms on, then 50 ms off.
        Dim Dial = DTMF.CreateDTMFDialing("123", SignalLevel.IndBV(-10), TimeInterval.InMilliseconds(100), TimeInterval.InMilliseconds(50))
        Assert.Equal(3, Dial.Tones.Count)
        Assert.Equal("2"c, DirectCast(Dial.Tones(1), DTMFDigit).Key)
        Assert.Equal(3, Dial.Cadence.IntervalCount)
        Assert.Equal(100.0, Dial.Cadence.OnTime(2).ValueInMilliseconds, 6)
        Assert.Equal(50.0, Dial.Cadence.OffTime(0).ValueInMilliseconds, 6)
    End Sub

    <Fact>
    Public Sub DualTonesSplitTheTotalLevelByTwist()
        Dim C = New CAS(SignalLevel.InVrms(1), TimeInterval.InMilliseconds(80))
        Assert.Equal(80.0, C.Duration.ValueInMilliseconds, 6)
        Assert.Equal(2130.0, C.LowTone.Frequency.Value)
        Assert.Equal(2750.0, C.HighTone.Frequency.Value)
        ' The total is split by power: with no twist each tone is √0.5 Vrms, and √(0.5 + 0.5) = 1.
        Assert.Equal(Math.Sqrt(0.5), C.LowTone.Level.Value, 6)
        Dim Twisted = New CAS(SignalLevel.InVrms(1), UnitlessQuantity.IndB(20 * Math.Log10(2)), TimeInterval.InMilliseconds(80))
        Assert.Equal(2.0, Twisted.Twist.Value, 6)
        ' With a twist of 2 the tones differ, but their combined RMS stays at the 1 Vrms total.
        Assert.Equal(1.0, Math.Sqrt(Twisted.LowTone.Level.Value ^ 2 + Twisted.HighTone.Level.Value ^ 2), 6)
        Dim Three = New MultiToneSignal(SignalLevel.InVrms(1), Frequency.InHz(950), Frequency.InHz(1400), Frequency.InHz(1800))
        ' Three tones share 1 Vrms by power, so each is 1/√3.
        Assert.Equal(1 / Math.Sqrt(3), Three.Tones(2).Level.Value, 6)
        ' Steps 0, 2, 0, −2 have a peak of 2 and an RMS of √(8 / 4) = √2, so the crest factor is
        ' 2/√2 = √2.
        Assert.Equal(Math.Sqrt(2), CustomWaveShape.Create("Steps", {0, 2, 0, -2}).CrestFactor, 6)
    End Sub

    <Fact>
    Public Sub MultiToneSequenceNeedsOneCadenceIntervalPerTone()
        ' The five times pair up as three on intervals (330, 330, 380 ms) separated by zero gaps.
        Dim SIT = New Cadence(TimeInterval.InMilliseconds(330), TimeInterval.InMilliseconds(0), TimeInterval.InMilliseconds(330), TimeInterval.InMilliseconds(0), TimeInterval.InMilliseconds(380))
        Dim Lvl = SignalLevel.IndBm(-24)
        Dim Seq = MultiToneSequence.Create("SIT", SIT, New Tone(Lvl, Frequency.InHz(950)), New Tone(Lvl, Frequency.InHz(1400)), New Tone(Lvl, Frequency.InHz(1800)))
        Assert.Equal(3, Seq.Tones.Count)
        Assert.Equal(380.0, Seq.Cadence.OnTime(2).ValueInMilliseconds, 6)
        ' A single tone for a three-interval cadence is refused.
        Assert.Throws(Of ArgumentException)(Function() MultiToneSequence.Create("SIT", SIT, New Tone(Lvl, Frequency.InHz(950))))
    End Sub

    <Fact>
    Public Sub CadencesPairOnAndOffTimesForRinging()
        ' Three times give two intervals; the second has no off time, which reads as 0.
        Dim Double_ = New Cadence(TimeInterval.InSeconds(0.4), TimeInterval.InSeconds(0.2), TimeInterval.InSeconds(0.4))
        Assert.Equal(2, Double_.IntervalCount)
        Assert.Equal(0.0, Double_.OffTime(1).Value)
        ' Only intervals 0 and 1 exist.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Double_.OnTime(2))
        Assert.Equal(2, Cadence.AdjacentTiming(TimeInterval.InSeconds(1), TimeInterval.InSeconds(2)).IntervalCount)
        ' With no repeat count the cadence repeats forever.
        Dim NorthAmerican = New RepeatingCadence("N-American", TimeInterval.InSeconds(2), TimeInterval.InSeconds(4))
        Assert.True(NorthAmerican.RepeatForever)
        ' A count of 3 makes the cadence finite; here IsActiveAfter is True.
        Dim Three = New RepeatingCadence("Three", 3, True, TimeInterval.InSeconds(2), TimeInterval.InSeconds(4))
        Assert.False(Three.RepeatForever)
        Assert.True(Three.IsActiveAfter)
        Dim Burst = New RingingBurst(SignalLevel.InVrms(70), Frequency.InHz(20), DCVoltage.InVolts(-48), NorthAmerican.OnTime(0))
        ' The name is built from the level, the frequency and the 2 s on time; the DC voltage does
        ' not appear in it.
        Assert.Equal("Ringing (70.0 Vrms,20.0 Hz) 2s ", Burst.Name)
        Assert.Equal(SignalType.Ringing, Burst.SignalType)
    End Sub

    <Fact>
    Public Sub PulseDialingDigitsCountBreaksAndMakes()
        Dim Three = New PulseDialingDigit("3"c)
        ' Digit 3 is three pulses, each a break and a make: 6 transitions.
        Assert.Equal(6, Three.LinestateTransitionCount)
        ' The defaults are a 65 ms break and a 35 ms make (10 pulses per second, 65% break). No
        ' make follows the last break, so 3 × 65 + 2 × 35 = 265 ms.
        Assert.Equal(265.0, Three.Duration.ValueInMilliseconds, 6)
        Assert.Equal(10.0, Three.PulsesPerSecond.Value, 6)
        Assert.Equal(65.0, Three.BreakPercentage, 6)
        Assert.Equal(10, New PulseDialingDigit("0"c).PulseCount)
        Dim ByRate = New PulseDialingDigit("3"c, Frequency.InHz(10), 65)
        ' At 10 pulses per second each pulse is 100 ms, split 65% break (65 ms) and 35% make (35
        ' ms).
        Assert.Equal(65.0, ByRate.AverageBreakInterval.ValueInMilliseconds, 6)
        Assert.Equal(35.0, ByRate.AverageMakeInterval.ValueInMilliseconds, 6)
    End Sub

    <Fact>
    Public Sub PulseDialingRefusesBadDigitsAndIntervals()
        ' '#' has no pulse-dialing form.
        Assert.Throws(Of ArgumentException)(Function() New PulseDialingDigit("#"c))
        ' The zero interval is the make. Digit 2 needs a make between its two breaks, so it is
        ' refused. Digit 1 has one break and no make, so it lasts 65 ms.
        Assert.Throws(Of ArgumentException)(Function() New PulseDialingDigit("2"c, TimeInterval.InSeconds(0), TimeInterval.InMilliseconds(65)))
        Assert.Equal(65.0, New PulseDialingDigit("1"c, TimeInterval.InSeconds(0), TimeInterval.InMilliseconds(65)).Duration.ValueInMilliseconds, 6)
    End Sub

End Class
