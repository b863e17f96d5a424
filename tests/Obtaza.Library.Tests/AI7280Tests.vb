''' <summary>
''' The AI-7280's jobs, against the stand-in instrument. The AI-5620 on the same line is the
''' far end that sees what the AI-7280 puts out.
''' </summary>
<Collection("Instrument")>
Public Class AI7280Tests

    ''' <summary>
    ''' Connects the AI-7280 first and the AI-5620 second, then runs the test with both. The Finally
    ''' block closes both units even when an assertion throws. TE starts as Nothing so that, if the
    ''' AI-5620 fails to connect, only the AI-7280 is closed. If the AI-7280 connect fails, nothing
    ''' was opened, which is why it sits outside the Try.
    ''' </summary>
    Private Shared Sub WithBoth(Test As Action(Of AI7280_CO_Simulator, AI5620_TE_Simulator))
        Dim CO = AI7280_CO_Simulator.Connect("SN120001")
        Dim TE As AI5620_TE_Simulator = Nothing
        Try
            TE = AI5620_TE_Simulator.Connect("SN140001")
            ' Tests that count the bursts, pulses and digits arriving at the far end read this
            ' list, so it is enabled before any generator starts.
            TE.DetectedSignals.Enable = True
            Test(CO, TE)
        Finally
            If TE IsNot Nothing Then TE.Close()
            CO.Close()
        End Try
    End Sub

#Region " Connect "

    <Fact>
    Public Sub ConnectBySerialShowsTheUnitAndDisconnectReleasesIt()
        Dim CO = AI7280_CO_Simulator.Connect("SN120001")
        Try
            ' Close sits in Finally so the unit is released even if one of these assertions fails.
            ' The IsConnected check after the block then shows that Close changed the state.
            Assert.True(CO.IsConnected)
            Assert.Equal("SN120001", CO.SerialNumber.ToString)
            Assert.NotEqual("", CStr(CO.Info.FirmwareVersion))
        Finally
            CO.Close()
        End Try
        Assert.False(CO.IsConnected)
        ' The stand-in refuses a second open of a connected unit, so this shows Close let it go.
        AI7280_CO_Simulator.Connect("SN120001").Close()
    End Sub

    <Fact>
    Public Sub ConnectToAnyUnitFindsTheAI7280AndLeavesTheOtherUnitFree()
        ' Connect with no serial must pick the AI-7280's serial. Opening the AI-5620 by its own
        ' serial while CO is still open shows that unit was not taken.
        Dim CO = AI7280_CO_Simulator.Connect()
        Try
            Assert.Equal("SN120001", CO.SerialNumber.ToString)
            AI5620_TE_Simulator.Connect("SN140001").Close()
        Finally
            CO.Close()
        End Try
    End Sub

#End Region

#Region " Ringing "

    ''' <summary>The cadences the ringing panel offers; the AI-5620 sees the bursts and gaps of the first cycle.</summary>
    <Theory>
    <InlineData("Single")>
    <InlineData("Double")>
    <InlineData("Triple")>
    Public Sub RingingCadenceReachesTheAI5620(Kind As String)
        ' Shorthand for building the millisecond intervals of the cadences below.
        Dim ms = Function(x As Double) TimeInterval.InMilliseconds(x)
        ' Gaps defaults to an empty array because a single burst has no gap, and the gap check
        ' below only runs from the second burst on.
        Dim Pattern As Cadence = Nothing, OnTimes As Double() = Nothing, Gaps As Double() = {}
        Select Case Kind
            ' Each case pairs a cadence with the burst lengths and gaps, in ms, expected in its
            ' first cycle. For example, Double is 500 on, 500 off, 500 on, then a 3.5 s pause, so
            ' OnTimes is {500, 500} and Gaps is {500}.
            Case "Single" : Pattern = New Cadence("Single 1 second ring", TimeInterval.InSeconds(1.0)) : OnTimes = {1000}
            Case "Double" : Pattern = New RepeatingCadence("Double Ring", ms(500), ms(500), ms(500), TimeInterval.InSeconds(3.5)) : OnTimes = {500, 500} : Gaps = {500}
            Case "Triple" : Pattern = New RepeatingCadence("Triple Ring", ms(250), ms(250), ms(250), ms(250), ms(250), TimeInterval.InSeconds(3.0)) : OnTimes = {250, 250, 250} : Gaps = {250, 250}
        End Select
        WithBoth(
            Sub(CO, TE)
                ' 60 Vrms at 25 Hz on 48 V DC. The 25 Hz is what every detected burst's frequency
                ' is checked against below.
                CO.RingGenerator.Generate(New Ringing(SignalLevel.InVrms(60), Frequency.InHz(25), DCVoltage.InVolts(48), Waveshape.Sinusoiodal), Pattern)
                ' The allowance is the total ringing time in seconds plus 3. For Triple that is
                ' 0.75 + 3 = 3.75 s to see at least three bursts.
                Assert.True(Within(OnTimes.Sum / 1000 + 3, Function() Seen(Of DetectedRingingBurst)(TE.DetectedSignals).Count >= OnTimes.Length))
                Dim Bursts = Seen(Of DetectedRingingBurst)(TE.DetectedSignals)
                For i = 0 To OnTimes.Length - 1
                    ' Each burst must last its expected length within 60 ms. For example, a 250 ms
                    ' Triple burst must measure 190 to 310 ms.
                    Assert.InRange(Bursts(i).Duration.ValueInMilliseconds, OnTimes(i) - 60, OnTimes(i) + 60)
                    Assert.Equal(25.0, Bursts(i).Frequency.Value, 0)
                    ' The gap is this burst's start minus the previous burst's end (start plus
                    ' duration). For Double, a first burst at t lasting 500 and a second at t +
                    ' 1000 give 500, which must fall in 440 to 560.
                    If i > 0 Then Assert.InRange((Bursts(i).Time - (Bursts(i - 1).Time + Bursts(i - 1).Duration)).ValueInMilliseconds, Gaps(i - 1) - 60, Gaps(i - 1) + 60)
                Next
                ' Only a repeating cadence is still running after its first cycle, so it is
                ' stopped here for the inactive check that follows to pass.
                If TypeOf Pattern Is RepeatingCadence Then
                    Assert.True(CO.RingGenerator.IsActive)
                    CO.RingGenerator.StopGenerator()
                End If
                ' A single cadence ends by itself; a repeating one when stopped.
                Assert.True(Within(2, Function() Not CO.RingGenerator.IsActive))
                ' Clearing the list and waiting 600 ms, longer than any gap above, shows no
                ' further burst arrives once the generator is idle.
                TE.DetectedSignals.Clear()
                Threading.Thread.Sleep(600)
                Assert.Empty(Seen(Of DetectedRingingBurst)(TE.DetectedSignals))
            End Sub)
    End Sub

    <Fact>
    Public Sub RingingUpdateStopAndResetToDefaults()
        WithBoth(
            Sub(CO, TE)
                With CO.RingGenerator
                    .Generate(New Ringing(SignalLevel.InVrms(40), Frequency.InHz(20), DCVoltage.InVolts(30), Waveshape.Sinusoiodal))
                    Assert.True(Within(2, Function() TE.Status.IsRingingDetected))
                    ' Update changes level, frequency, DC and shape while ringing continues. The
                    ' AI-5620's meter must settle within 1 Hz of the new 50 Hz before the level is
                    ' read.
                    .Update(New Ringing(SignalLevel.InVrms(70), Frequency.InHz(50), DCVoltage.InVolts(20), Waveshape.Square))
                    Assert.True(Within(2, Function() Math.Abs(TE.Meter.Frequency.Value - 50) < 1))
                    Assert.Equal(70.0, TE.Meter.UnFilteredLevel.ToVrms.Value, 1)
                    .StopGenerator()
                    Assert.False(.IsActive)
                    ' After StopGenerator, the AI-5620's list must hold at least one ringing
                    ' burst.
                    Assert.True(Within(2, Function() Seen(Of DetectedRingingBurst)(TE.DetectedSignals).Count >= 1))
                    ' Each default checked here differs from the last Update's values, so every
                    ' assertion shows a reset rather than a leftover setting.
                    .ResetToDefaults()
                    Assert.Equal(60.0, .Level.ToVrms.Value, 1)
                    Assert.Equal(22.0, .Freq.Value, 1)
                    Assert.Equal(48.0, .DC.Value, 1)
                    Assert.Same(Waveshape.Sinusoiodal, .Shape)
                End With
            End Sub)
    End Sub

#End Region

#Region " Metering pulses, meter "

    <Fact>
    Public Sub MeteringPulsesByCountStopByThemselvesAndIndefiniteOnesUntilStopped()
        WithBoth(
            Sub(CO, TE)
                ' 100 ms pulses of 12 kHz at 0.5 Vrms, reused for both the counted and the
                ' indefinite run.
                Dim Pulse As New MeteringPulse(SignalLevel.InVrms(0.5), Frequency.InHz(12000), TimeInterval.InMilliseconds(100))
                With CO.MeteringPulseGenerator
                    ' With a count of 3 and a 250 ms period, the run lasts about 750 ms. The 3 s
                    ' allowance for it to end by itself is well above that.
                    .Generate(Pulse, TimeInterval.InMilliseconds(250), 3)
                    Assert.True(.IsActive)
                    Assert.False(.IsGeneratingIndefinitely)
                    Assert.True(Within(3, Function() Not .IsActive))
                    Assert.True(Within(1, Function() Seen(Of DetectedMeteringPulse)(TE.DetectedSignals).Count >= 3))
                    Dim Pulses = Seen(Of DetectedMeteringPulse)(TE.DetectedSignals)
                    ' Exactly three, so a counted run must not emit an extra pulse.
                    Assert.Equal(3, Pulses.Count)
                    Assert.Equal(12000.0, Pulses(0).Frequency.Value, 0)
                    ' The 100 ms pulse is accepted within 40 ms either way.
                    Assert.InRange(Pulses(0).Duration.ValueInMilliseconds, 60, 140)
                    TE.DetectedSignals.Clear()
                    ' Without a count the generator runs until stopped. Five pulses at a 250 ms
                    ' period need a little over a second of the 3 s allowed.
                    .Generate(Pulse, TimeInterval.InMilliseconds(250))
                    Assert.True(.IsGeneratingIndefinitely)
                    Assert.True(Within(3, Function() Seen(Of DetectedMeteringPulse)(TE.DetectedSignals).Count >= 5))
                    .StopGenerator()
                    Assert.False(.IsActive)
                    ' The first sleep lets a pulse already under way be reported before the list
                    ' is cleared. The next 500 ms, two periods, must then bring no pulse.
                    Threading.Thread.Sleep(300)
                    TE.DetectedSignals.Clear()
                    Threading.Thread.Sleep(500)
                    Assert.Empty(Seen(Of DetectedMeteringPulse)(TE.DetectedSignals))
                End With
            End Sub)
    End Sub

    <Fact>
    Public Sub MeterReadsTheToneAndTheLoopFromTheAI5620()
        WithBoth(
            Sub(CO, TE)
                ' The AI-5620 goes off hook so loop current flows, and its tone gives the
                ' AI-7280's meter a signal to read.
                TE.TelInt.GoOffHook()
                TE.ToneA.Generate(New Tone(SignalLevel.InVrms(0.3), Frequency.InHz(1200)))
                Try
                    Threading.Thread.Sleep(300)
                    Dim Level As SignalLevel = Nothing, Freq As Frequency = Nothing, Notched As SignalLevel = Nothing
                    Dim Voltage As DCVoltage = Nothing, Current As DCCurrent = Nothing, Unbalanced As DCCurrent = Nothing
                    ' One call fills all six ByRef arguments. The unbalanced current is read but
                    ' not checked.
                    CO.Meter.GetMeasurements(Level, Freq, Notched, Voltage, Current, Unbalanced)
                    Assert.Equal(0.3, Level.ToVrms.Value, 2)
                    Assert.Equal(1200.0, Freq.Value, 0)
                    Assert.Equal(0.3, Notched.ToVrms.Value, 2)
                    ' 3.9 V and 26 mA off hook are the same values the DC recording test expects
                    ' at its off-hook end.
                    Assert.Equal(3.9, Voltage.Value, 1)
                    Assert.Equal(26.0, Current.ValueInMilliAmps, 1)
                    ' Reading the filter back as a HighPassFilter shows the property keeps both
                    ' the filter kind and its 2000 Hz corner.
                    CO.Meter.MeasurementFilter = Filter.ButterworthHighPass(Frequency.InHz(2000))
                    Assert.Equal(2000.0, DirectCast(CO.Meter.MeasurementFilter, HighPassFilter).CornerFrequency.Value)
                Finally
                    ' Each change made above is undone here, even when an assertion failed.
                    CO.Meter.MeasurementFilter = Nothing
                    TE.ToneA.StopGenerator()
                    TE.TelInt.GoOnHook()
                End Try
            End Sub)
    End Sub

#End Region

#Region " Recording "

    ''' <summary>The 16-bit samples of one channel of a wave file the download wrote.</summary>
    Private Shared Function WaveChannel(Path As String, Channel As Integer) As Double()
        ' The wave file is opened only for its sample count and channel count, and closed before
        ' its raw bytes are read.
        Dim W = aiLibrary.WaveFile.Open(Path)
        Dim n = CInt(W.SampleCount), c = W.NumChannels
        W.Close()
        Dim Bytes = IO.File.ReadAllBytes(Path)
        ' The samples are taken to be the last n * c * 2 bytes of the file. For example, 1000
        ' two-channel samples fill 4000 bytes, so in a 4044-byte file Data is 44.
        Dim Data = Bytes.Length - n * c * 2
        ' Frames are interleaved, so sample i of a channel sits at Data + (i * c + Channel) * 2.
        ' With c = 2, sample 3 of channel 1 is at Data + 14.
        Return Enumerable.Range(0, n).Select(Function(i) CDbl(BitConverter.ToInt16(Bytes, Data + (i * c + Channel) * 2))).ToArray()
    End Function

    <Fact>
    Public Sub ACRecordingRecordsTheLineAndDownloadsItToAWaveFile()
        ' A GUID in the temp file name keeps repeated or parallel runs apart. The file is deleted
        ' in Finally.
        Dim P = IO.Path.Combine(IO.Path.GetTempPath(), "a72ac" & Guid.NewGuid.ToString("N") & ".wav")
        WithBoth(
            Sub(CO, TE)
                TE.ToneA.Generate(New Tone(SignalLevel.InVrms(1), Frequency.InHz(1000)))
                Try
                    With CO.ACRecording
                        ' 10000 is also the highest RecordedSamples accepted after the 400 ms
                        ' recording below.
                        .StartRecordingIndefinitely(AI7280_CO_Simulator.ACRecordingManager.LowSampleRate, 10000)
                        Assert.True(.IsRecordingIndefinitely)
                        Threading.Thread.Sleep(400)
                        .StopRecording()
                        Assert.False(.IsRecording)
                        Assert.InRange(.RecordedSamples, 4000, 10000)
                        Dim Done As SampleWriter = Nothing
                        ' The download reports completion by handing its writer to the callback.
                        ' Waiting until Done is set shows the file is written before it is read.
                        .StartDownload(New WaveSampleWriter(P), Sub(w) Done = w)
                        Assert.True(Within(5, Function() Done IsNot Nothing))
                        Assert.False(.IsDownloading)
                        Dim Samples = WaveChannel(P, 0)
                        Assert.Equal(.RecordedSamples, Samples.Length)
                        ' 1 Vrms with 10 V, the larger range limit, at 32767 steps.
                        Dim Rms = Math.Sqrt(Samples.Average(Function(x) x * x)) / 3276.7
                        Assert.Equal(1.0, Rms, 1)
                    End With
                    ' Bytes 24 to 27 of a standard WAV header hold the sample rate, which must be
                    ' 19531 here.
                    Assert.Equal(19531, BitConverter.ToInt32(IO.File.ReadAllBytes(P), 24))
                Finally
                    TE.ToneA.StopGenerator()
                    IO.File.Delete(P)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub DCRecordingOfACountStopsByItselfAndDownloadsTheLoopToAWaveFile()
        Dim P = IO.Path.Combine(IO.Path.GetTempPath(), "a72dc" & Guid.NewGuid.ToString("N") & ".wav")
        WithBoth(
            Sub(CO, TE)
                Try
                    With CO.DCRecording
                        ' A 1000-sample recording that must stop by itself. Going off hook 400 ms
                        ' in splits it into an on-hook part and an off-hook part.
                        .StartRecording(1000)
                        Assert.True(.IsRecording)
                        Threading.Thread.Sleep(400)
                        TE.TelInt.GoOffHook()
                        Assert.True(Within(3, Function() Not .IsRecording))
                        Assert.InRange(.RecordedSamples, 990, 1000)
                        Dim Done As SampleWriter = Nothing
                        .StartDownload(New WaveSampleWriter(P), Sub(w) Done = w)
                        Assert.True(Within(5, Function() Done IsNot Nothing))
                        ' Voltage and current with 204.7, the larger range limit, at 32767 steps.
                        Dim Volts = WaveChannel(P, 0).Select(Function(x) x * 204.7 / 32767).ToArray()
                        Dim MilliAmps = WaveChannel(P, 1).Select(Function(x) x * 204.7 / 32767).ToArray()
                        Assert.Equal(.RecordedSamples, Volts.Length)
                        ' Sample 50 lies in the on-hook part (48 V, no current) and sample 950 in
                        ' the off-hook part (3.9 V, 26 mA). This holds only if the hook change
                        ' falls between them.
                        Assert.Equal(48.0, Volts(50), 0)
                        Assert.Equal(0.0, MilliAmps(50), 0)
                        Assert.Equal(3.9, Volts(950), 0)
                        Assert.Equal(26.0, MilliAmps(950), 0)
                    End With
                Finally
                    TE.TelInt.GoOnHook()
                    IO.File.Delete(P)
                End Try
            End Sub)
    End Sub

#End Region

#Region " Generators and detectors shared with the AI-5620 "

    ''' <summary>What the AI-5620 measures on the line once it has settled.</summary>
    Private Shared Function Line(TE As AI5620_TE_Simulator) As Tuple(Of Double, Double)
        ' A 150 ms wait lets the meter settle. Level and frequency come back as a tuple so callers
        ' can compare both in one assertion.
        Threading.Thread.Sleep(150)
        Return Tuple.Create(TE.Meter.UnFilteredLevel.ToVrms.Value, TE.Meter.Frequency.Value)
    End Function

    <Fact>
    Public Sub EachToneGeneratorStartsUpdatesAndStops()
        WithBoth(
            Sub(CO, TE)
                ' The four tone generators get 500, 750, 1000 and 1250 Hz in turn. Each must read
                ' 0 after it stops, before the next one starts.
                Dim Gens = {CO.ToneA, CO.ToneB, CO.ToneC, CO.ToneD}
                For i = 0 To 3
                    Dim Gen = Gens(i), F = 500.0 + 250 * i
                    Gen.Generate(New Tone(SignalLevel.InVrms(0.2), Frequency.InHz(F)), Phase.InDegrees(0))
                    Assert.True(Gen.IsActive)
                    ' Tuple equality compares both items exactly, so the meter must report these
                    ' exact values.
                    Assert.Equal(Tuple.Create(0.2, F), Line(TE))
                    ' Update doubles the level and adds 100 Hz without restarting the generator.
                    Gen.Update(New Tone(SignalLevel.InVrms(0.4), Frequency.InHz(F + 100)))
                    Assert.Equal(Tuple.Create(0.4, F + 100), Line(TE))
                    Gen.StopGenerator()
                    Assert.False(Gen.IsActive)
                    Assert.Equal(0.0, Line(TE).Item1)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub NoiseGeneratorStartsAndStopsAtOnce()
        WithBoth(
            Sub(CO, TE)
                CO.NoiseGenerator.Generate(SignalLevel.InVrms(0.1))
                Assert.True(CO.NoiseGenerator.IsActive)
                ' The noise level is checked to three decimals.
                Assert.Equal(0.1, Line(TE).Item1, 3)
                CO.NoiseGenerator.StopGenerator()
                Assert.False(CO.NoiseGenerator.IsActive)
                Assert.Equal(0.0, Line(TE).Item1)
            End Sub)
    End Sub

    <Fact>
    Public Sub PatternGeneratorRepeatsATwoToneSignalUntilStopped()
        WithBoth(
            Sub(CO, TE)
                ' The DTMF pair of '5' in the 0.25 s on, 0.25 s off cadence of the patterns panel.
                Dim Five As New MultiToneSignal("770 + 1336 Hz", SignalLevel.IndBm(-10), Frequency.InHz(770), Frequency.InHz(1336))
                ' The signal is on for 250 ms and off for 250 ms, and it repeats until stopped.
                CO.PatternGenerator.Generate(Five, New RepeatingCadence("0.25 s on, 0.25 s off", TimeInterval.InMilliseconds(250), TimeInterval.InMilliseconds(250)))
                ' Three digits fit in the 2 s allowance with room to spare, since each cycle takes
                ' 500 ms.
                Assert.True(Within(2, Function() Seen(Of DetectedDTMFDigit)(TE.DetectedSignals).Count >= 3))
                Assert.True(CO.PatternGenerator.IsActive)
                ' Every digit detected so far must be a '5' lasting 200 to 300 ms, the 250 ms on
                ' time within 50 ms.
                Assert.All(Seen(Of DetectedDTMFDigit)(TE.DetectedSignals), Sub(d)
                                                              Assert.Equal("5"c, d.Key)
                                                              Assert.InRange(d.Duration.ValueInMilliseconds, 200, 300)
                                                          End Sub)
                CO.PatternGenerator.StopGenerator()
                Assert.True(Within(2, Function() Not CO.PatternGenerator.IsActive))
                ' Once the pattern has stopped, none of ToneA to ToneD may still be reserved.
                Assert.DoesNotContain(True, {CO.ToneA.IsReserved, CO.ToneB.IsReserved, CO.ToneC.IsReserved, CO.ToneD.IsReserved})
                ' The 300 ms wait lets a digit in progress be reported before clearing. The 600 ms
                ' that follow, more than one 500 ms cycle, must bring none.
                Threading.Thread.Sleep(300)
                TE.DetectedSignals.Clear()
                Threading.Thread.Sleep(600)
                Assert.Empty(Seen(Of DetectedDTMFDigit)(TE.DetectedSignals))
            End Sub)
    End Sub

    <Fact>
    Public Sub AMGeneratorPutsTheCarrierOnTheLineUpdatesAndStops()
        WithBoth(
            Sub(CO, TE)
                With CO.AMGenerator
                    ' The AI-5620's meter must read the 0.3 Vrms, 1000 Hz values given first in
                    ' the AMTone.
                    .Generate(New AMTone(SignalLevel.InVrms(0.3), Frequency.InHz(1000), Waveshape.Sinusoiodal, 50, Frequency.InHz(20), Waveshape.Sinusoiodal))
                    Assert.True(.IsActive)
                    Assert.Equal(Tuple.Create(0.3, 1000.0), Line(TE))
                    .Update(New AMTone(SignalLevel.InVrms(0.5), Frequency.InHz(1500), Waveshape.Sinusoiodal, 30, Frequency.InHz(25), Waveshape.Sinusoiodal))
                    Assert.Equal(Tuple.Create(0.5, 1500.0), Line(TE))
                    .StopGenerator()
                    Assert.False(.IsActive)
                    Assert.Equal(0.0, Line(TE).Item1)
                End With
                ' Or on Booleans evaluates both sides, and both flags must be False.
                Assert.False(CO.ToneA.IsReserved Or CO.ToneB.IsReserved)
            End Sub)
    End Sub

    <Fact>
    Public Sub EchoGeneratorReturnsTheFarEndThroughEachTapUntilStoppedOrReset()
        WithBoth(
            Sub(CO, TE)
                ' The far-end tone is the signal the echo taps send back toward the AI-5620.
                TE.ToneA.Generate(New Tone(SignalLevel.InVrms(0.5), Frequency.InHz(1000)))
                Try
                    With CO.EchoGenerator
                        ' Taps 0 and 1 are set, and tap 2 is set to Nothing.
                        .SetEcho(0, New Echo(TimeInterval.InMilliseconds(10), UnitlessQuantity.InAbsolute(0.5)))
                        .SetEcho(1, New Echo(TimeInterval.InMilliseconds(20), UnitlessQuantity.InAbsolute(0.25)))
                        .SetEcho(2, Nothing)
                        .Generate()
                        ' The tone and its two echoes: 0.5 * sqrt(1 + 0.5^2 + 0.25^2).
                        Assert.Equal(0.573, Line(TE).Item1, 3)
                        .StopGenerator()
                        ' With the echo stopped, only the 0.5 Vrms tone remains.
                        Assert.Equal(0.5, Line(TE).Item1, 3)
                        .Generate()
                        ' ResetToDefaults on a running generator leaves it inactive. Generating
                        ' again afterwards gives only the bare 0.5 Vrms tone, with no echo added.
                        .ResetToDefaults()
                        Assert.False(.IsActive)
                        .Generate()
                        Assert.Equal(0.5, Line(TE).Item1, 3)
                        .StopGenerator()
                    End With
                Finally
                    TE.ToneA.StopGenerator()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub MFGeneratorDialsADTMFSequenceTheAI5620Reads()
        WithBoth(
            Sub(CO, TE)
                ' Ten DTMF digits are dialed. The completion action must arrive within 5 s of
                ' waiting.
                CO.MFGenerator.Generate(DTMF.CreateDTMFDialing("5550100123", SignalLevel.IndBV(-8), UnitlessQuantity.IndB(3), 100 / 1000.0, TimeInterval.InMilliseconds(100), TimeInterval.InMilliseconds(200)))
                Assert.NotNull(CO.Wait.Until(ActionType.MF_Generator_Completed, TimeInterval.InSeconds(5)))
                Assert.True(Within(1, Function() Seen(Of DetectedDTMFDigit)(TE.DetectedSignals).Count >= 10))
                ' The detected keys, joined in order, must match the dialed string, so no digit is
                ' lost, repeated or reordered.
                Assert.Equal("5550100123", New String(Seen(Of DetectedDTMFDigit)(TE.DetectedSignals).Select(Function(d) d.Key).ToArray()))
            End Sub)
    End Sub

    <Fact>
    Public Sub DetectedSignalsListsTheAI5620sHookDigitAndFSK()
        WithBoth(
            Sub(CO, TE)
                ' CO's list is enabled and cleared so that only the events of this test are
                ' counted.
                CO.DetectedSignals.Enable = True
                CO.DetectedSignals.Clear()
                TE.TelInt.GoOffHook()
                Try
                    TE.MFGenerator.Generate(New DTMFDigit("7"c, SignalLevel.IndBV(-8), TimeInterval.InMilliseconds(150)))
                    Dim VMWI = TIA.SDMF_VMWI_Message(True)
                    ' The FSK message is scheduled 400 ms after the AI-5620's current time, later
                    ' than the 150 ms digit.
                    TE.FSKGenerator.Generate(New FSKCallerIDTransmission(VMWI, 0, 80, 1, 2, FSKPhysicalSettings.GetDefaults()), TE.Time.Now() + TimeInterval.InMilliseconds(400))
                    ' The three events expected are the hook change, the digit and the FSK
                    ' transmission.
                    Assert.True(Within(3, Function() CO.DetectedSignals.Count >= 3))
                    ' Extract returns the entries and empties the list, as the zero count that
                    ' follows shows.
                    Dim Found = CO.DetectedSignals.Extract()
                    Assert.Equal(0, CO.DetectedSignals.Count)
                    Assert.Contains(Found.OfType(Of DetectedLineStateChange), Function(s) s.State = Telephone_Line_State.Off_Hook)
                    Assert.Equal("7"c, Found.OfType(Of DetectedDTMFDigit).Single.Key)
                    ' The received FSK bytes must equal the sent message's bytes.
                    Assert.Equal(VMWI.GetBytes(), Found.OfType(Of DetectedFSKTransmission).Single.Data.GetBytes())
                Finally
                    TE.TelInt.GoOnHook()
                End Try
            End Sub)
    End Sub

#End Region

End Class
