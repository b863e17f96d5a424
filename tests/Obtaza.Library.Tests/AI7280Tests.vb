''' <summary>
''' The AI-7280's jobs, against the stand-in instrument. The AI-5620 on the same line is the
''' far end that sees what the AI-7280 puts out.
''' </summary>
<Collection("Instrument")>
Public Class AI7280Tests

    Private Shared Sub WithBoth(Test As Action(Of AI7280_CO_Simulator, AI5620_TE_Simulator))
        Dim CO = AI7280_CO_Simulator.Connect("SN120001")
        Dim TE As AI5620_TE_Simulator = Nothing
        Try
            TE = AI5620_TE_Simulator.Connect("SN140001")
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
    <InlineData("NorthAmerican")>
    <InlineData("Double")>
    <InlineData("Triple")>
    Public Sub RingingCadenceReachesTheAI5620(Kind As String)
        Dim ms = Function(x As Double) TimeInterval.InMilliseconds(x)
        Dim Pattern As Cadence = Nothing, OnTimes As Double() = Nothing, Gaps As Double() = {}
        Select Case Kind
            Case "Single" : Pattern = New Cadence("Single 1 second ring", TimeInterval.InSeconds(1.0)) : OnTimes = {1000}
            Case "NorthAmerican" : Pattern = New RepeatingCadence("Standard North American Ringing", TimeInterval.InSeconds(2.0), TimeInterval.InSeconds(4.0)) : OnTimes = {2000}
            Case "Double" : Pattern = New RepeatingCadence("Double Ring", ms(500), ms(500), ms(500), TimeInterval.InSeconds(3.5)) : OnTimes = {500, 500} : Gaps = {500}
            Case "Triple" : Pattern = New RepeatingCadence("Triple Ring", ms(250), ms(250), ms(250), ms(250), ms(250), TimeInterval.InSeconds(3.0)) : OnTimes = {250, 250, 250} : Gaps = {250, 250}
        End Select
        WithBoth(
            Sub(CO, TE)
                CO.RingGenerator.Generate(New Ringing(SignalLevel.InVrms(60), Frequency.InHz(25), DCVoltage.InVolts(48), Waveshape.Sinusoiodal), Pattern)
                Assert.True(Within(OnTimes.Sum / 1000 + 3, Function() Seen(Of DetectedRingingBurst)(TE.DetectedSignals).Count >= OnTimes.Length))
                Dim Bursts = Seen(Of DetectedRingingBurst)(TE.DetectedSignals)
                For i = 0 To OnTimes.Length - 1
                    Assert.InRange(Bursts(i).Duration.ValueInMilliseconds, OnTimes(i) - 60, OnTimes(i) + 60)
                    Assert.Equal(25.0, Bursts(i).Frequency.Value, 0)
                    If i > 0 Then Assert.InRange((Bursts(i).Time - (Bursts(i - 1).Time + Bursts(i - 1).Duration)).ValueInMilliseconds, Gaps(i - 1) - 60, Gaps(i - 1) + 60)
                Next
                If TypeOf Pattern Is RepeatingCadence Then
                    Assert.True(CO.RingGenerator.IsActive)
                    CO.RingGenerator.StopGenerator()
                End If
                ' A single cadence ends by itself; a repeating one when stopped.
                Assert.True(Within(2, Function() Not CO.RingGenerator.IsActive))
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
                    .Update(New Ringing(SignalLevel.InVrms(70), Frequency.InHz(50), DCVoltage.InVolts(20), Waveshape.Square))
                    Assert.True(Within(2, Function() Math.Abs(TE.Meter.Frequency.Value - 50) < 1))
                    Assert.Equal(70.0, TE.Meter.UnFilteredLevel.ToVrms.Value, 1)
                    .StopGenerator()
                    Assert.False(.IsActive)
                    Assert.True(Within(2, Function() Seen(Of DetectedRingingBurst)(TE.DetectedSignals).Count >= 1))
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
                Dim Pulse As New MeteringPulse(SignalLevel.InVrms(0.5), Frequency.InHz(12000), TimeInterval.InMilliseconds(100))
                With CO.MeteringPulseGenerator
                    .Generate(Pulse, TimeInterval.InMilliseconds(250), 3)
                    Assert.True(.IsActive)
                    Assert.False(.IsGeneratingIndefinitely)
                    Assert.True(Within(3, Function() Not .IsActive))
                    Assert.True(Within(1, Function() Seen(Of DetectedMeteringPulse)(TE.DetectedSignals).Count >= 3))
                    Dim Pulses = Seen(Of DetectedMeteringPulse)(TE.DetectedSignals)
                    Assert.Equal(3, Pulses.Count)
                    Assert.Equal(12000.0, Pulses(0).Frequency.Value, 0)
                    Assert.InRange(Pulses(0).Duration.ValueInMilliseconds, 60, 140)
                    TE.DetectedSignals.Clear()
                    .Generate(Pulse, TimeInterval.InMilliseconds(250))
                    Assert.True(.IsGeneratingIndefinitely)
                    Assert.True(Within(3, Function() Seen(Of DetectedMeteringPulse)(TE.DetectedSignals).Count >= 5))
                    .StopGenerator()
                    Assert.False(.IsActive)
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
                TE.TelInt.GoOffHook()
                TE.ToneA.Generate(New Tone(SignalLevel.InVrms(0.3), Frequency.InHz(1200)))
                Try
                    Threading.Thread.Sleep(300)
                    Dim Level As SignalLevel = Nothing, Freq As Frequency = Nothing, Notched As SignalLevel = Nothing
                    Dim Voltage As DCVoltage = Nothing, Current As DCCurrent = Nothing, Unbalanced As DCCurrent = Nothing
                    CO.Meter.GetMeasurements(Level, Freq, Notched, Voltage, Current, Unbalanced)
                    Assert.Equal(0.3, Level.ToVrms.Value, 2)
                    Assert.Equal(1200.0, Freq.Value, 0)
                    Assert.Equal(0.3, Notched.ToVrms.Value, 2)
                    Assert.Equal(3.9, Voltage.Value, 1)
                    Assert.Equal(26.0, Current.ValueInMilliAmps, 1)
                Finally
                    TE.ToneA.StopGenerator()
                    TE.TelInt.GoOnHook()
                End Try
            End Sub)
    End Sub

#End Region

#Region " Recording "

    ''' <summary>The 16-bit samples of one channel of a wave file the download wrote.</summary>
    Private Shared Function WaveChannel(Path As String, Channel As Integer) As Double()
        Dim W = aiLibrary.WaveFile.Open(Path)
        Dim n = CInt(W.SampleCount), c = W.NumChannels
        W.Close()
        Dim Bytes = IO.File.ReadAllBytes(Path)
        Dim Data = Bytes.Length - n * c * 2
        Return Enumerable.Range(0, n).Select(Function(i) CDbl(BitConverter.ToInt16(Bytes, Data + (i * c + Channel) * 2))).ToArray()
    End Function

    <Fact>
    Public Sub ACRecordingRecordsTheLineAndDownloadsItToAWaveFile()
        Dim P = IO.Path.Combine(IO.Path.GetTempPath(), "a72ac" & Guid.NewGuid.ToString("N") & ".wav")
        WithBoth(
            Sub(CO, TE)
                TE.ToneA.Generate(New Tone(SignalLevel.InVrms(1), Frequency.InHz(1000)))
                Try
                    With CO.ACRecording
                        .StartRecordingIndefinitely(AI7280_CO_Simulator.ACRecordingManager.LowSampleRate, 10000)
                        Assert.True(.IsRecordingIndefinitely)
                        Threading.Thread.Sleep(400)
                        .StopRecording()
                        Assert.False(.IsRecording)
                        Assert.InRange(.RecordedSamples, 4000, 10000)
                        Dim Done As SampleWriter = Nothing
                        .StartDownload(New WaveSampleWriter(P), Sub(w) Done = w)
                        Assert.True(Within(5, Function() Done IsNot Nothing))
                        Assert.False(.IsDownloading)
                        Dim Samples = WaveChannel(P, 0)
                        Assert.Equal(.RecordedSamples, Samples.Length)
                        ' 1 Vrms over the +/-10 V range of 65536 steps.
                        Dim Rms = Math.Sqrt(Samples.Average(Function(x) x * x)) / 3276.8
                        Assert.Equal(1.0, Rms, 1)
                    End With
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
                        .StartRecording(1000)
                        Assert.True(.IsRecording)
                        Threading.Thread.Sleep(400)
                        TE.TelInt.GoOffHook()
                        Assert.True(Within(3, Function() Not .IsRecording))
                        Assert.InRange(.RecordedSamples, 990, 1000)
                        Dim Done As SampleWriter = Nothing
                        .StartDownload(New WaveSampleWriter(P), Sub(w) Done = w)
                        Assert.True(Within(5, Function() Done IsNot Nothing))
                        ' Voltage and current over +/-204.7 in 65536 steps.
                        Dim Volts = WaveChannel(P, 0).Select(Function(x) x * 409.4 / 65536).ToArray()
                        Dim MilliAmps = WaveChannel(P, 1).Select(Function(x) x * 409.4 / 65536).ToArray()
                        Assert.Equal(.RecordedSamples, Volts.Length)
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

#Region " Examples (COExamples.cs, Sweeps.cs) "

    ''' <summary>The sound caller ID messages the AI-5620 has decoded so far.</summary>
    Private Shared Function CallerIDs(TE As AI5620_TE_Simulator) As List(Of DetectedFSKTransmission)
        Return Seen(Of DetectedFSKTransmission)(TE.DetectedSignals).Where(Function(x) TypeOf x.Data Is FSKCallerIDData AndAlso x.Data.Problems.Count = 0).ToList()
    End Function

    <Fact>
    Public Sub FrequencySweepStepsToneAFromStartToStop()
        WithBoth(
            Sub(CO, TE)
                ' Sweeps.LinearFrequencySweep: 100 Hz to 1100 Hz in 6 points, 150 ms at each.
                Dim Gen = CO.ToneA, Meter As ISignalMeter = CO.Meter
                Dim StartF = Frequency.InHz(100), StopF = Frequency.InHz(1100), Points = 6
                Dim Heard As New List(Of Double)
                Assert.False(Gen.IsReserved)
                Dim StepF = (StopF - StartF) / (Points - 1)
                Gen.Generate(New Tone(SignalLevel.InVrms(1), StartF), Phase.InDegrees(0))
                For i = 0 To Points - 1
                    Threading.Thread.Sleep(150)
                    Dim Level As SignalLevel = Nothing, Freq As Frequency = Nothing
                    Meter.GetMeasurements(Level, Freq)
                    Assert.Equal(1.0, Level.ToVrms.Value, 2)
                    Heard.Add(TE.Meter.Frequency.Value)
                    If i = Points - 1 Then Exit For
                    Gen.Frequency += StepF
                Next
                Gen.StopGenerator()
                Assert.Equal({100.0, 300.0, 500.0, 700.0, 900.0, 1100.0}, Heard)
                Assert.False(Gen.IsActive)
            End Sub)
    End Sub

    <Fact>
    Public Sub CallerIDAfterRingComesInTheSilenceAfterTheBurst()
        WithBoth(
            Sub(CO, TE)
                ' COExamples.SendCallerIDAfterRing
                Dim r As New RingingBurst(SignalLevel.InVrms(60), Frequency.InHz(22), DCVoltage.InVolts(48), TimeInterval.InSeconds(1))
                Dim d As FSKCallerIDData = TIA.CallSetupMessage(New CallerIDDateTime(12, 15, 9, 0), "Example Caller", "5550100123")
                Dim p = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.IndBV(-8), UnitlessQuantity.IndB(-2))
                Dim t As New FSKCallerIDTransmission(d, 100, 140, 1, 3, p)
                Dim generateAt = CO.Time.Now() + TimeInterval.InMilliseconds(500)
                CO.RingGenerator.Generate(r, generateAt)
                CO.FSKGenerator.Generate(t, generateAt + r.Duration + TimeInterval.InMilliseconds(200))
                Assert.NotNull(CO.Wait.Until(ActionType.FSK_Generator_Finished, TimeInterval.InSeconds(5)))

                Assert.True(Within(1, Function() CallerIDs(TE).Count = 1))
                Dim Ring = Seen(Of DetectedRingingBurst)(TE.DetectedSignals).Single
                Dim CID = CallerIDs(TE).Single
                Assert.InRange(Ring.Duration.ValueInMilliseconds, 950, 1050)
                Assert.InRange((CID.Time - (Ring.Time + Ring.Duration)).ValueInMilliseconds, 150, 250)
                Dim Data = DirectCast(CID.Data, FSKCallerIDData)
                Assert.Equal("Example Caller", Data.CallingName)
                Assert.Equal("5550100123", Data.CallingNumber)
            End Sub)
    End Sub

    <Fact>
    Public Sub CASThenCallerIDComeFiftyMillisecondsApart()
        WithBoth(
            Sub(CO, TE)
                ' COExamples.Send_CAS_CallerID
                Dim cas As New CAS(SignalLevel.IndBm(-5), TimeInterval.InMilliseconds(80))
                Dim p = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.IndBV(-8), UnitlessQuantity.IndB(-2))
                Dim d As FSKData = ETSI.CallSetupMessage(CallerIDDateTime.Now(), "John Doe", "5551234")
                Dim t As New FSKCallerIDTransmission(d, 100, 140, 1, 3, p)
                CO.FSKGenerator.Configure(t)
                Dim [when] = CO.Time.Now() + TimeInterval.InMilliseconds(500)
                CO.MFGenerator.Generate(cas, [when])
                CO.FSKGenerator.Generate([when] + cas.Duration + TimeInterval.InMilliseconds(50))
                Assert.NotNull(CO.Wait.Until(ActionType.FSK_Generator_Finished, TimeInterval.InSeconds(5)))

                Assert.True(Within(1, Function() CallerIDs(TE).Count = 1))
                Dim Alert = Seen(Of DetectedCAS)(TE.DetectedSignals).Single
                Dim CID = CallerIDs(TE).Single
                Assert.InRange(Alert.Duration.ValueInMilliseconds, 60, 100)
                Assert.InRange((CID.Time - (Alert.Time + Alert.Duration)).ValueInMilliseconds, 20, 80)
                Assert.Equal("John Doe", DirectCast(CID.Data, FSKCallerIDData).CallingName)
                Assert.Equal("5551234", DirectCast(CID.Data, FSKCallerIDData).CallingNumber)
            End Sub)
    End Sub

    <Fact>
    Public Sub CallerIDWithABadChecksumIsNotTakenForCallerID()
        WithBoth(
            Sub(CO, TE)
                ' COExamples.Send_CallerID_With_Bad_Checksum
                Dim p = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.IndBV(-8), UnitlessQuantity.IndB(-2))
                Dim d As FSKData = TIA.CallSetupMessage(CallerIDDateTime.Now(), TIA.ReasonForAbsence.Out_Of_Area, "5551234")
                Dim b As Byte = d.GetByte(d.ByteCount - 1)
                b = CByte((b - 1) And 255)
                d.SetByte(d.ByteCount - 1, b)
                Dim TX As New FSKCallerIDTransmission(d, 0, 140, 2, 3, p)
                CO.FSKGenerator.Generate(TX)
                Assert.NotNull(CO.Wait.Until(ActionType.FSK_Generator_Finished, TimeInterval.InSeconds(5)))

                Assert.True(Within(1, Function() Seen(Of DetectedFSKTransmission)(TE.DetectedSignals).Count = 1))
                Assert.Empty(CallerIDs(TE))
                Assert.Contains("checksum", Seen(Of DetectedFSKTransmission)(TE.DetectedSignals).Single.Data.Problems.Single.ToString)
            End Sub)
    End Sub

    ''' <summary>COExamples.ElongateStopBits: ten extra stop bits after bytes 0, 8, 16...</summary>
    Private Shared Sub ElongateStopBits(TX As FSKCallerIDTransmission)
        Dim b As BitPattern = TX.BitPattern
        b.Clear()
        b.AddAlternatingBits(100, False)
        b.AddSetBits(TX.MarkBits)
        For i = 0 To TX.Message.ByteCount - 1
            b.AddClearedBits(1)
            b.AddByte_LSBFirst(TX.Message.GetByte(i))
            b.AddSetBits(1)
            If i Mod 8 = 0 Then b.AddSetBits(10)
        Next
        b.AddSetBits(TX.MarkOutBits)
    End Sub

    <Fact>
    Public Sub CallerIDWithStopBitStuffingIsSentAsEncodedAndStillDecoded()
        WithBoth(
            Sub(CO, TE)
                ' COExamples.Send_CallerID_With_Stopbit_Stuffing
                Dim d As FSKData = TIA.CallSetupMessage(CallerIDDateTime.Now(), TIA.ReasonForAbsence.Out_Of_Area, "5551234")
                Dim TX As New FSKCallerIDTransmission(d, 0, 100, 1, 2, FSKPhysicalSettings.GetDefaults(), AddressOf ElongateStopBits)
                Dim Plain As New FSKCallerIDTransmission(d, 0, 100, 1, 2, FSKPhysicalSettings.GetDefaults())
                CO.FSKGenerator.Generate(TX)
                Assert.NotNull(CO.Wait.Until(ActionType.FSK_Generator_Finished, TimeInterval.InSeconds(5)))

                Assert.True(Within(1, Function() CallerIDs(TE).Count = 1))
                Dim CID = CallerIDs(TE).Single
                Assert.Equal("5551234", DirectCast(CID.Data, FSKCallerIDData).CallingNumber)
                ' The extra alternating and stop bits make it longer than the default framing.
                Assert.InRange(CID.Duration.ValueInMilliseconds, TX.Duration.ValueInMilliseconds - 20, TX.Duration.ValueInMilliseconds + 20)
                Assert.True(TX.Duration.ValueInMilliseconds > Plain.Duration.ValueInMilliseconds + 100)
            End Sub)
    End Sub

    <Fact>
    Public Sub CallerIDWithNoiseIsCoveredByTheNoiseAndStillDecoded()
        WithBoth(
            Sub(CO, TE)
                ' COExamples.Send_CallerID_With_Noise
                Dim p As New FSKPhysicalSettings(Frequency.InHz(1204), Frequency.InHz(2104), SignalLevel.IndBm(-6), UnitlessQuantity.IndB(2), Frequency.InHz(1200))
                Dim d As FSKCallerIDData = TIA.MDMF_VMWI_Message(True)
                Dim t As New FSKCallerIDTransmission(d, 0, 100, 1, 4, p)
                Dim [when] = CO.Time.Now() + TimeInterval.InSeconds(1)
                CO.FSKGenerator.Generate(t, [when])
                CO.NoiseGenerator.Generate(SignalLevel.IndBm(-30), [when] - TimeInterval.InMilliseconds(100))
                CO.NoiseGenerator.StopGenerator([when] + t.Duration + TimeInterval.InMilliseconds(100))

                ' What the AI-5620 measures on the line, in ms from the FSK start on the AI-7280's clock.
                Dim Heard As New List(Of Tuple(Of Double, Double))
                Dim Start = 0.0, [End] = t.Duration.ValueInMilliseconds
                Do
                    Dim Now_ = (CO.Time.Now() - [when]).ValueInMilliseconds
                    Heard.Add(Tuple.Create(Now_, TE.Meter.UnFilteredLevel.ToVrms.Value))
                    If Now_ > [End] + 300 Then Exit Do
                    Threading.Thread.Sleep(5)
                Loop
                Dim Noise = SignalLevel.IndBm(-30).ToVrms.Value
                Dim LevelsIn = Function(FromMs As Double, ToMs As Double) Heard.Where(Function(h) h.Item1 >= FromMs AndAlso h.Item1 <= ToMs).Select(Function(h) h.Item2).ToList()
                Assert.All(LevelsIn(Start - 400, Start - 130), Sub(x) Assert.True(x < Noise / 10))
                Assert.All(LevelsIn(Start - 80, Start - 20), Sub(x) Assert.Equal(Noise, x, 3))
                Assert.All(LevelsIn([End] + 20, [End] + 80), Sub(x) Assert.Equal(Noise, x, 3))
                Assert.All(LevelsIn([End] + 130, [End] + 300), Sub(x) Assert.True(x < Noise / 10))
                ' The AI-7280 reports the scheduled stop once its clock has passed it.
                Dim Stopped = CO.Wait.Until(ActionType.Noise_Generator_Stopped, TimeInterval.InSeconds(3))
                Assert.InRange((Stopped - [when]).ValueInMilliseconds, [End] + 95, [End] + 105)
                Assert.False(CO.NoiseGenerator.IsActive)

                Assert.True(Within(1, Function() CallerIDs(TE).Count = 1))
                Assert.Equal(d.GetBytes(), DirectCast(CallerIDs(TE).Single.Data, FSKData).GetBytes())
            End Sub)
    End Sub

#End Region

#Region " Generators and detectors shared with the AI-5620 "

    ''' <summary>What the AI-5620 measures on the line once it has settled.</summary>
    Private Shared Function Line(TE As AI5620_TE_Simulator) As Tuple(Of Double, Double)
        Threading.Thread.Sleep(150)
        Return Tuple.Create(TE.Meter.UnFilteredLevel.ToVrms.Value, TE.Meter.Frequency.Value)
    End Function

    <Fact>
    Public Sub EachToneGeneratorStartsUpdatesAndStops()
        WithBoth(
            Sub(CO, TE)
                Dim Gens = {CO.ToneA, CO.ToneB, CO.ToneC, CO.ToneD}
                For i = 0 To 3
                    Dim Gen = Gens(i), F = 500.0 + 250 * i
                    Gen.Generate(New Tone(SignalLevel.InVrms(0.2), Frequency.InHz(F)), Phase.InDegrees(0))
                    Assert.True(Gen.IsActive)
                    Assert.Equal(Tuple.Create(0.2, F), Line(TE))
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
                CO.PatternGenerator.Generate(Five, New RepeatingCadence("0.25 s on, 0.25 s off", TimeInterval.InMilliseconds(250), TimeInterval.InMilliseconds(250)))
                Assert.True(Within(2, Function() Seen(Of DetectedDTMFDigit)(TE.DetectedSignals).Count >= 3))
                Assert.True(CO.PatternGenerator.IsActive)
                Assert.All(Seen(Of DetectedDTMFDigit)(TE.DetectedSignals), Sub(d)
                                                              Assert.Equal("5"c, d.Key)
                                                              Assert.InRange(d.Duration.ValueInMilliseconds, 200, 300)
                                                          End Sub)
                CO.PatternGenerator.StopGenerator()
                Assert.True(Within(2, Function() Not CO.PatternGenerator.IsActive))
                Assert.DoesNotContain(True, {CO.ToneA.IsReserved, CO.ToneB.IsReserved, CO.ToneC.IsReserved, CO.ToneD.IsReserved})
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
                    .Generate(New AMTone(SignalLevel.InVrms(0.3), Frequency.InHz(1000), Waveshape.Sinusoiodal, 50, Frequency.InHz(20), Waveshape.Sinusoiodal))
                    Assert.True(.IsActive)
                    Assert.Equal(Tuple.Create(0.3, 1000.0), Line(TE))
                    .Update(New AMTone(SignalLevel.InVrms(0.5), Frequency.InHz(1500), Waveshape.Sinusoiodal, 30, Frequency.InHz(25), Waveshape.Sinusoiodal))
                    Assert.Equal(Tuple.Create(0.5, 1500.0), Line(TE))
                    .StopGenerator()
                    Assert.False(.IsActive)
                    Assert.Equal(0.0, Line(TE).Item1)
                End With
                Assert.False(CO.ToneA.IsReserved Or CO.ToneB.IsReserved)
            End Sub)
    End Sub

    <Fact>
    Public Sub EchoGeneratorReturnsTheFarEndThroughEachTapUntilStoppedOrReset()
        WithBoth(
            Sub(CO, TE)
                TE.ToneA.Generate(New Tone(SignalLevel.InVrms(0.5), Frequency.InHz(1000)))
                Try
                    With CO.EchoGenerator
                        .SetEcho(0, New Echo(TimeInterval.InMilliseconds(10), UnitlessQuantity.InAbsolute(0.5)))
                        .SetEcho(1, New Echo(TimeInterval.InMilliseconds(20), UnitlessQuantity.InAbsolute(0.25)))
                        .SetEcho(2, Nothing)
                        .Generate()
                        ' The tone and its two echoes: 0.5 * sqrt(1 + 0.5^2 + 0.25^2).
                        Assert.Equal(0.573, Line(TE).Item1, 3)
                        .StopGenerator()
                        Assert.Equal(0.5, Line(TE).Item1, 3)
                        .Generate()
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
                CO.MFGenerator.Generate(DTMF.CreateDTMFDialing("5550100123", SignalLevel.IndBV(-8), UnitlessQuantity.IndB(3), 100 / 1000.0, TimeInterval.InMilliseconds(100), TimeInterval.InMilliseconds(200)))
                Assert.NotNull(CO.Wait.Until(ActionType.MF_Generator_Completed, TimeInterval.InSeconds(5)))
                Assert.True(Within(1, Function() Seen(Of DetectedDTMFDigit)(TE.DetectedSignals).Count >= 10))
                Assert.Equal("5550100123", New String(Seen(Of DetectedDTMFDigit)(TE.DetectedSignals).Select(Function(d) d.Key).ToArray()))
            End Sub)
    End Sub

    <Fact>
    Public Sub DetectedSignalsListsTheAI5620sHookDigitAndFSK()
        WithBoth(
            Sub(CO, TE)
                CO.DetectedSignals.Enable = True
                CO.DetectedSignals.Clear()
                TE.TelInt.GoOffHook()
                Try
                    TE.MFGenerator.Generate(New DTMFDigit("7"c, SignalLevel.IndBV(-8), TimeInterval.InMilliseconds(150)))
                    Dim VMWI = TIA.SDMF_VMWI_Message(True)
                    TE.FSKGenerator.Generate(New FSKCallerIDTransmission(VMWI, 0, 80, 1, 2, FSKPhysicalSettings.GetDefaults()), TE.Time.Now() + TimeInterval.InMilliseconds(400))
                    Assert.True(Within(3, Function() CO.DetectedSignals.Count >= 3))
                    Dim Found = CO.DetectedSignals.Extract()
                    Assert.Equal(0, CO.DetectedSignals.Count)
                    Assert.Contains(Found.OfType(Of DetectedLineStateChange), Function(s) s.State = Telephone_Line_State.Off_Hook)
                    Assert.Equal("7"c, Found.OfType(Of DetectedDTMFDigit).Single.Key)
                    Assert.Equal(VMWI.GetBytes(), Found.OfType(Of DetectedFSKTransmission).Single.Data.GetBytes())
                Finally
                    TE.TelInt.GoOnHook()
                End Try
            End Sub)
    End Sub

#End Region

End Class
