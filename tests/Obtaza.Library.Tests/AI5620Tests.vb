''' <summary>
''' Connecting to the AI-5620 and the errors a wrong serial number gives, against the stand-in.
''' </summary>
<Collection("Instrument")>
Public Class AI5620ConnectTests

    <Fact>
    Public Sub ConnectBySerialShowsSerialAndFirmwareAndDisconnectFreesTheUnit()
        ' Close sits in Finally so the unit is released even when an assertion fails. The Connect
        ' after End Try depends on that release.
        Dim TE = AI5620_TE_Simulator.Connect("SN140001")
        Try
            Assert.True(TE.IsConnected)
            Assert.Equal("SN140001", TE.SerialNumber.ToString)
            ' CStr uses Version's widening conversion, and minor 40 prints as "1.40".
            Assert.Equal("1.40", CStr(TE.Info.FirmwareVersion))
        Finally
            TE.Close()
        End Try
        ' IsConnected is still readable after Close, which is what lets the test check the closed
        ' state.
        Assert.False(TE.IsConnected)
        ' The stand-in refuses a second open of a connected unit, so this shows Close let it go.
        AI5620_TE_Simulator.Connect("SN140001").Close()
    End Sub

    <Fact>
    Public Sub ConnectToAnyUnitFindsTheAI5620()
        ' Called without a serial, Connect returns SN140001 here, as the asserts below show.
        Dim TE = AI5620_TE_Simulator.Connect()
        Try
            Assert.Equal("SN140001", TE.SerialNumber.ToString)
            Assert.Equal("1.40", CStr(TE.Info.FirmwareVersion))
        Finally
            TE.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AnInvalidSerialIsRefusedAndOneNoUnitHasFindsNothing()
        ' The two bad serials fail in different ways. A malformed serial throws ArgumentException
        ' with exactly this message, while a well-formed serial with no matching unit returns
        ' Nothing, so callers must check the result.
        Assert.Equal("Serial number SN12 is not valid", Assert.Throws(Of ArgumentException)(Function() AI5620_TE_Simulator.Connect("SN12")).Message)
        Assert.Null(AI5620_TE_Simulator.Connect("SN140002"))
    End Sub

End Class

''' <summary>
''' The AI-5620 and the AI-7280 on the other end of its line, connected once for the AI5620Tests.
''' </summary>
Public Class AI5620Units
    Implements IDisposable

    ''' <summary>
    ''' These initialisers open both units once, when xUnit builds the class fixture. All tests in
    ''' AI5620Tests share them, and Dispose closes them after the last test.
    ''' </summary>
    Public ReadOnly TE As AI5620_TE_Simulator = AI5620_TE_Simulator.Connect("SN140001")
    Public ReadOnly CO As AI7280_CO_Simulator = AI7280_CO_Simulator.Connect("SN120001")

    Public Sub Dispose() Implements IDisposable.Dispose
        TE.Close()
        CO.Close()
    End Sub
End Class

''' <summary>
''' The AI-5620's jobs, each through the calls its demo page makes, against the stand-in. The
''' AI-7280 is the far end that sees what the AI-5620 puts on the line. Every test starts from
''' default settings.
''' </summary>
<Collection("Instrument")>
Public Class AI5620Tests
    Implements IClassFixture(Of AI5620Units)

    Private ReadOnly TE As AI5620_TE_Simulator, CO As AI7280_CO_Simulator

    ''' <summary>
    ''' xUnit creates a fresh instance per test, so this runs before every test. Both units are
    ''' reset, and both detection lists are re-enabled and emptied, so one test's detections cannot
    ''' satisfy another test's Seen or Single checks.
    ''' </summary>
    Public Sub New(Units As AI5620Units)
        TE = Units.TE
        CO = Units.CO
        CO.ResetToDefaultSettings()
        TE.ResetToDefaultSettings()
        For Each List In {TE.DetectedSignals, CO.DetectedSignals}
            ' Enable must be set back each time because the DTMF test turns the list off.
            List.Enable = True
            List.Clear()
        Next
    End Sub

    ''' <summary>
    ''' Shorthand for building intervals: ms(200) is a 200 ms TimeInterval.
    ''' </summary>
    Private Shared Function ms(Value As Double) As TimeInterval
        Return TimeInterval.InMilliseconds(Value)
    End Function

    ''' <summary>Level (Vrms) and frequency (Hz) the AI-7280's meter reads on the line.</summary>
    Private Function FarEnd() As Tuple(Of Double, Double)
        ' Level and Freq start as Nothing and are filled by GetMeasurements through its ByRef
        ' parameters.
        Dim Level As SignalLevel = Nothing, Freq As Frequency = Nothing
        CO.Meter.GetMeasurements(Level, Freq)
        ' Rounding lets tests compare with exact equality. A 0.2 Vrms, 500 Hz tone reads as
        ' Tuple(0.2, 500.0), and silence reads as level 0.0.
        Return Tuple.Create(Math.Round(Level.ToVrms.Value, 3), Math.Round(Freq.Value))
    End Function

    Private Sub OffHook()
        TE.TelInt.GoOffHook()
        ' GoOffHook only issues the command. The assert waits until the AI-7280 sees the loop, so
        ' later steps that need loop current have it.
        Assert.True(Within(1, Function() CO.Status.IsOffHook), "the AI-7280 sees the loop")
    End Sub

#Region " General "

    <Fact>
    Public Sub ResetToDefaultSettingsPutsEveryPartBack()
        ' One setting is changed in each part (hook, impedance, tone, meter speed, digital output,
        ' threshold), so the reset below must restore every one of them.
        TE.TelInt.GoOffHook()
        TE.TelInt.ACImpedance = ResistiveImpedance.InOhms(900)
        TE.ToneB.Generate(New Tone(SignalLevel.InVrms(0.2), Frequency.InHz(700)))
        TE.Meter.AcMeasurementSpeed = AI5620_TE_Simulator.ACMeasurementSpeed.Slow
        TE.DigitalIO.OutputA = AI5620_TE_Simulator.DigitalIOManager.OutputAState.Output_High
        TE.LineState.ThresholdOffHookCurrent = DCCurrent.InMilliAmps(12)
        TE.ResetToDefaultSettings()
        ' The third argument is the decimal precision. The defaults are 10 mA off hook and 1 mA on
        ' hook.
        Assert.Equal(10.0, TE.LineState.ThresholdOffHookCurrent.ValueInMilliAmps, 3)
        Assert.Equal(1.0, TE.LineState.ThresholdOnHookCurrent.ValueInMilliAmps, 3)
        Assert.False(TE.TelInt.IsOffHook)
        Assert.True(Impedance.Resistive_600 = TE.TelInt.ACImpedance)
        Assert.False(TE.ToneB.IsActive)
        Assert.Equal(AI5620_TE_Simulator.ACMeasurementSpeed.Medium, TE.Meter.AcMeasurementSpeed)
        Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.OutputAState.Output_Low, TE.DigitalIO.OutputA)
        ' A level of 0 at the far end shows ToneB actually left the line, not just that IsActive
        ' went False.
        Assert.Equal(0.0, FarEnd().Item1)
    End Sub

    <Fact>
    Public Sub DebugWindowShowsTheCommunicationTrace()
        ' Going off hook first puts a command into the trace for both checks to find.
        TE.TelInt.GoOffHook()
        ' HOP 40 is TelInt.OffHook in the AI-5620's table.
        Assert.Contains(TE.Trace.Cast(Of Object), Function(Item) Item.ToString.StartsWith("Command >HN40=1"))
        ' WinForms controls must be used on the thread that created them, so the form is created,
        ' inspected and closed entirely inside this lambda.
        ControlTests.OnUIThread(
            Sub()
                Using Debug = TE.CreateDebugForm()
                    Debug.Show()
                    ' DoEvents lets the newly shown form handle its queued messages before it is
                    ' inspected.
                    Windows.Forms.Application.DoEvents()
                    Assert.Contains(TE.SerialNumber.ToString, Debug.Text)
                    Dim Lists As New List(Of aiControlsNet.aiReportList)
                    ' The walk recurses through Controls, so report lists are found however deeply
                    ' they are nested in containers.
                    Dim Walk As Action(Of Windows.Forms.Control) =
                        Sub(C)
                            If TypeOf C Is aiControlsNet.aiReportList Then Lists.Add(DirectCast(C, aiControlsNet.aiReportList))
                            For Each Child As Windows.Forms.Control In C.Controls
                                Walk(Child)
                            Next
                        End Sub
                    Walk(Debug)
                    ' The check passes if any report list holds an entry starting "Command ", the
                    ' same prefix the trace uses.
                    Assert.Contains(Lists, Function(L) L.List IsNot Nothing AndAlso L.List.Cast(Of Object).Any(Function(Item) Item.ToString.StartsWith("Command ")))
                    Debug.Close()
                    ' Once closed, the form is no longer visible, and Using then disposes it.
                    Assert.False(Debug.Visible)
                End Using
            End Sub)
    End Sub

#End Region

#Region " Telephone Interface "

    <Fact>
    Public Sub HookAndConnectionChangeTheLoop()
        With TE.TelInt
            ' The OffHook helper also waits for the far end, so the disconnect below removes a
            ' loop the AI-7280 had already seen.
            OffHook()
            Assert.True(.IsOffHook)
            Assert.Equal(Telephone_Line_State.Off_Hook, .LineState)
            .Disconnect()
            Assert.True(.IsDisconnected)
            Assert.Equal(Telephone_Line_State.Disconnected, .LineState)
            Assert.True(Within(1, Function() Not CO.Status.IsOffHook))
            ' Connect brings the loop back as off hook without a new GoOffHook, so the hook state
            ' survives a disconnect.
            .Connect()
            Assert.False(.IsDisconnected)
            Assert.True(Within(1, Function() CO.Status.IsOffHook))
            .GoOnHook()
            Assert.Equal(Telephone_Line_State.On_Hook, .LineState)
            Assert.True(Within(1, Function() Not CO.Status.IsOffHook))
        End With
    End Sub

    <Fact>
    Public Sub FlashIsABriefOnHookTheFarEndDetects()
        OffHook()
        ' A 200 ms flash is measured edge to edge at the far end, and 180–220 ms allows 20 ms
        ' either way.
        TE.TelInt.Generate(New LineFlash(ms(200)))
        Assert.True(Within(2, Function() Seen(Of DetectedLineFlash)(CO.DetectedSignals).Any))
        Dim Flash = Seen(Of DetectedLineFlash)(CO.DetectedSignals).Single
        Assert.InRange((Flash.TrailingEdge.Time - Flash.LeadingEdge.Time).ValueInMilliseconds, 180, 220)
        ' After the flash the interface is off hook again.
        Assert.True(TE.TelInt.IsOffHook)
    End Sub

    <Fact>
    Public Sub ImpedancesAndTerminationSettingsAreSetAndResetToDefaults()
        With TE.TelInt
            Dim Listed = .FixedImpedancesAvailable
            ' Exactly two fixed impedances are listed, in this order, so Listed(1) is "German-ZR".
            Assert.Equal({"TBR-21", "German-ZR"}, Listed.Select(Function(Z) Z.Name))
            .ACImpedance = Listed(1)
            ' Assert.Same shows the property hands back the very object that was assigned.
            Assert.Same(Listed(1), .ACImpedance)
            .Balance = Listed(0)
            Assert.Same(Listed(0), .Balance)
            .ACImpedance = ResistiveImpedance.InOhms(900)
            Assert.Equal(900.0, DirectCast(.ACImpedance, ResistiveImpedance).Resistance.Value)
            ' 900 Ω is accepted and 1200 Ω throws, so the resistive limit lies between those two
            ' values.
            Assert.Throws(Of ArgumentToHighException)(Sub() .ACImpedance = ResistiveImpedance.InOhms(1200))
            .ACTerminationMode = AI5620_TE_Simulator.ACTerminationSetting.Connected
            .ACTerminationBandwidth = AI5620_TE_Simulator.TerminationBandwidth.Wideband
            .FixedTermination = AI5620_TE_Simulator.FixedTerminationValue.Resistive_600R
            .HighGainMuteTx = True
            .FastSettle = True
            Assert.Equal(AI5620_TE_Simulator.ACTerminationSetting.Connected, .ACTerminationMode)
            Assert.Equal(AI5620_TE_Simulator.TerminationBandwidth.Wideband, .ACTerminationBandwidth)
            Assert.Equal(AI5620_TE_Simulator.FixedTerminationValue.Resistive_600R, .FixedTermination)
            Assert.True(.HighGainMuteTx)
            Assert.True(.FastSettle)
            ' Resetting only the telephone interface restores all of these settings.
            .ResetToDefaults()
            Assert.True(Impedance.Resistive_600 = .ACImpedance)
            Assert.True(Impedance.Resistive_600 = .Balance)
            Assert.Equal(AI5620_TE_Simulator.ACTerminationSetting.Connected_OffHook, .ACTerminationMode)
            Assert.Equal(AI5620_TE_Simulator.TerminationBandwidth.Normal, .ACTerminationBandwidth)
            Assert.Equal(AI5620_TE_Simulator.FixedTerminationValue.None, .FixedTermination)
            Assert.False(.HighGainMuteTx)
            Assert.False(.FastSettle)
        End With
    End Sub

    <Fact>
    Public Sub RingerLoadAndDCResistancesAreSetAndTheOffHookOneCarriesTheLoop()
        Dim Limits = TE.Capabilities
        With TE.TelInt
            .RingerLoad = 3
            Assert.Equal(3.0, .RingerLoad)
            ' 3 is accepted, but 7 is refused with NotSupportedException rather than a range
            ' exception.
            Assert.Throws(Of NotSupportedException)(Sub() .RingerLoad = 7)
            .OnHookDCResistance = Resistance.InKilohms(10)
            Assert.Equal(10.0, .OnHookDCResistance.ValueInKilohms, 6)
            .SetMaximumOnHookDCResistance()
            ' This sets the resistance to the maximum that Capabilities reports.
            Assert.True(Limits.OnHookDCResistanceMaximum = .OnHookDCResistance)
            .OffHookDCResistance = Resistance.InOhms(500)
            Assert.Equal(500.0, .OffHookDCResistance.Value)
            ' The AI-7280 feeds 26 mA, which drops 13 V across 500 Ω.
            OffHook()
            Assert.Equal(13.0, TE.Meter.Voltage.Value, 1)
            .ResetToDefaults()
            Assert.Equal(0.0, .RingerLoad)
            ' The default off-hook resistance is 150 Ω, the value behind the 3.9 V readings in
            ' later tests (26 mA × 150 Ω).
            Assert.Equal(150.0, .OffHookDCResistance.Value)
            ' The reset also puts the interface back on hook.
            Assert.False(.IsOffHook)
        End With
    End Sub

#End Region

#Region " Generators "

    ''' <summary>The FSK page's messages, sent with its settings; the AI-7280 decodes each.</summary>
    <Theory>
    <InlineData("MDMF", True)>
    <InlineData("MDMF", False)>
    <InlineData("SDMF", True)>
    <InlineData("SDMF", False)>
    Public Sub CallerIDMessageReachesTheAI7280(Format As String, CallSetup As Boolean)
        Dim Data As FSKCallerIDData
        Dim When_ = New CallerIDDateTime(12, 15, 9, 30)
        ' The four cases pick four messages: MDMF call setup, MDMF VMWI on, SDMF calling number
        ' delivery and SDMF VMWI off.
        If Format = "MDMF" Then
            Data = If(CallSetup, TIA.CallSetupMessage(When_, "Example Caller", "5550100123"), TIA.MDMF_VMWI_Message(True))
        Else
            Data = If(CallSetup, TIA.CallingNumberDeliveryMessage(When_, "5550100123"), TIA.SDMF_VMWI_Message(False))
        End If
        Dim Physical = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.InVrms(0.1))
        TE.FSKGenerator.Generate(New FSKCallerIDTransmission(Data, 0, 180, 1, 3, Physical))
        Assert.True(Within(3, Function() Seen(Of DetectedFSKTransmission)(CO.DetectedSignals).Any))
        Dim Heard = Seen(Of DetectedFSKTransmission)(CO.DetectedSignals).Single.Data
        ' The message must match byte for byte, and its name must match too, so the far end has to
        ' decode both content and message type.
        Assert.Equal(Data.GetBytes(), Heard.GetBytes())
        Assert.Equal(Data.Name, Heard.Name)
        ' After the message is decoded, the generator must also drop its busy state.
        Assert.True(Within(1, Function() Not TE.FSKGenerator.IsBusy))
    End Sub

    <Fact>
    Public Sub TonesAToDAndNoiseReachTheLineUpdateAndStop()
        Dim Generators = {TE.ToneA, TE.ToneB, TE.ToneC, TE.ToneD}
        For I = 0 To 3
            ' The four generators use 500, 750, 1000 and 1250 Hz, and Update adds 100 Hz to each.
            Dim F = 500 + 250 * I
            With Generators(I)
                .Generate(New Tone(SignalLevel.InVrms(0.2), Frequency.InHz(F), Waveshape.Sinusoiodal), Phase.InDegrees(0))
                Assert.True(.IsActive)
                ' FarEnd is read straight after Generate, with no wait, so the tone must already
                ' be on the line.
                Assert.Equal(Tuple.Create(0.2, CDbl(F)), FarEnd())
                .Update(New Tone(SignalLevel.InVrms(0.4), Frequency.InHz(F + 100), Waveshape.Square))
                Assert.Equal(Tuple.Create(0.4, CDbl(F + 100)), FarEnd())
                ' Update also changes the waveshape, and Shape returns the shared Waveshape.Square
                ' instance.
                Assert.Same(Waveshape.Square, .Shape)
                .StopGenerator()
                Assert.False(.IsActive)
                Assert.Equal(0.0, FarEnd().Item1)
            End With
        Next
        TE.NoiseGenerator.Generate(SignalLevel.InVrms(0.3))
        ' 0.3 must equal FarEnd's rounded level exactly, and the condition also requires the
        ' generator to be active.
        Assert.True(Within(1, Function() TE.NoiseGenerator.IsActive AndAlso FarEnd().Item1 = 0.3))
        TE.NoiseGenerator.StopGenerator()
        Assert.True(Within(1, Function() Not TE.NoiseGenerator.IsActive AndAlso FarEnd().Item1 = 0))
    End Sub

    <Fact>
    Public Sub PatternGeneratorCadencesASignalUntilStopped()
        Dim Busy = New MultiToneSignal("Busy (480 + 620 Hz)", SignalLevel.IndBm(-21), Frequency.InHz(480), Frequency.InHz(620))
        TE.PatternGenerator.Generate(Busy, New RepeatingCadence("0.25 s on, 0.25 s off", ms(250), ms(250)))
        Assert.True(Within(1, Function() TE.PatternGenerator.IsActive))
        Dim Levels As New List(Of Double)
        Dim sw = Stopwatch.StartNew()
        ' Samples are taken every 20 ms for one second, about 50 readings.
        While sw.ElapsedMilliseconds < 1000
            Levels.Add(FarEnd().Item1)
            Threading.Thread.Sleep(20)
        End While
        ' This counts switches between silent (0) and non-zero samples. One second of 250 ms on,
        ' 250 ms off gives about four, and 3–5 allows for where sampling starts in the cycle.
        Dim Changes = Enumerable.Range(1, Levels.Count - 1).Count(Function(K) (Levels(K) = 0) <> (Levels(K - 1) = 0))
        Assert.InRange(Changes, 3, 5)
        ' The target is rounded to 3 places, as FarEnd rounds, so at least one on-phase sample
        ' must match the −21 dBm level exactly.
        Assert.Contains(Math.Round(SignalLevel.IndBm(-21).ToVrms.Value, 3), Levels)
        TE.PatternGenerator.StopGenerator()
        Assert.True(Within(1, Function() Not TE.PatternGenerator.IsActive))
        Assert.Equal(0.0, FarEnd().Item1)
        ' After the stop, neither ToneA nor ToneB is left reserved.
        Assert.False(TE.ToneA.IsReserved Or TE.ToneB.IsReserved)
    End Sub

    <Fact>
    Public Sub AMGeneratorPutsTheCarrierOnTheLineUpdatesAndStops()
        With TE.AMGenerator
            .Generate(New AMTone(SignalLevel.InVrms(0.5), Frequency.InkHz(3), Waveshape.Sinusoiodal, 50, Frequency.InHz(100), Waveshape.Sinusoiodal))
            Assert.True(.IsActive)
            ' The meter reads the carrier, 0.5 Vrms at 3000 Hz, not the 100 Hz modulation.
            Assert.Equal(Tuple.Create(0.5, 3000.0), FarEnd())
            .Update(New AMTone(SignalLevel.InVrms(0.3), Frequency.InkHz(2), Waveshape.Sinusoiodal, 30, Frequency.InHz(100), Waveshape.Sinusoiodal))
            Assert.Equal(Tuple.Create(0.3, 2000.0), FarEnd())
            .StopGenerator()
            Assert.False(.IsActive)
            Assert.Equal(0.0, FarEnd().Item1)
        End With
        Assert.False(TE.ToneA.IsReserved Or TE.ToneB.IsReserved)
    End Sub

    <Fact>
    Public Sub EchoGeneratorReturnsTheFarEndThroughItsTapsUntilStoppedOrReset()
        ' The far-end tone starts before going off hook, so the AI-5620 has a signal to echo once
        ' the loop is up.
        CO.ToneA.Generate(New Tone(SignalLevel.InVrms(0.4), Frequency.InHz(1000)))
        OffHook()
        With TE.EchoGenerator
            Assert.Equal(3, .TapCount)
            .SetEcho(0, New Echo(ms(10), UnitlessQuantity.InAbsolute(0.5)))
            ' Passing Nothing clears tap 1, which then reads back as zero gain.
            .SetEcho(1, Nothing)
            .SetEcho(2, New Echo(ms(20), UnitlessQuantity.InAbsolute(0.25)))
            Assert.Equal(10.0, .GetEcho(0).Delay.ValueInMilliseconds)
            Assert.Equal(0.0, .GetEcho(1).Gain.Value)
            Assert.Equal(0.25, .GetEcho(2).Gain.Value)
            .Generate()
            Assert.True(.IsActive)
            ' What the AI-5620 sends back: the far end's tone through the two taps.
            TE.Signals.MeterSource = AI5620_TE_Simulator.SignalSource.TelInt_Transmit
            ' The two taps return 0.4 × 0.5 = 0.2 Vrms and 0.4 × 0.25 = 0.1 Vrms. Their powers
            ' add, giving √0.05 ≈ 0.224 Vrms.
            Assert.Equal(Math.Sqrt(0.2 ^ 2 + 0.1 ^ 2), TE.Meter.Level.ToVrms.Value, 3)
            .StopGenerator()
            Assert.False(.IsActive)
            Assert.Equal(0.0, TE.Meter.Level.ToVrms.Value)
            .Generate()
            ' ResetToDefaults stops a running echo and clears the taps.
            .ResetToDefaults()
            Assert.False(.IsActive)
            Assert.Equal(0.0, .GetEcho(0).Gain.Value)
        End With
    End Sub

#End Region

#Region " Meter, digital I/O, detected signals "

    <Fact>
    Public Sub MeterReadsWhatIsOnTheLineAndTheLoop()
        TE.ToneC.Generate(New Tone(SignalLevel.InVrms(0.25), Frequency.InHz(1200)))
        OffHook()
        ' The notch sits on the tone's own frequency, so Notched reads 0 while Unfiltered and
        ' Level keep 0.25 Vrms.
        TE.Meter.NotchFilterBank = Filter.Notch(Frequency.InHz(1200))
        Dim Unfiltered, Level, Notched As SignalLevel, Freq As Frequency, Volts As DCVoltage, Current As DCCurrent, CommonMode As DCVoltage
        ' One call fills all seven ByRef outputs, in the order given.
        TE.Meter.GetMeasurements(Unfiltered, Level, Freq, Notched, Volts, Current, CommonMode)
        Assert.Equal(0.25, Unfiltered.ToVrms.Value, 3)
        Assert.Equal(0.25, Level.ToVrms.Value, 3)
        Assert.Equal(1200.0, Freq.Value, 0)
        Assert.Equal(0.0, Notched.ToVrms.Value, 3)
        ' 26 mA from the AI-7280 through the 150 Ω off-hook resistance.
        Assert.Equal(3.9, Volts.Value, 2)
        Assert.Equal(26.0, Current.ValueInMilliAmps, 2)
        TE.Meter.AcMeasurementSpeed = AI5620_TE_Simulator.ACMeasurementSpeed.Very_Slow
        TE.Meter.DCMeasurementSpeed = AI5620_TE_Simulator.DCMeasurementSpeed.Slow
        Assert.Equal(AI5620_TE_Simulator.ACMeasurementSpeed.Very_Slow, TE.Meter.AcMeasurementSpeed)
        Assert.Equal(AI5620_TE_Simulator.DCMeasurementSpeed.Slow, TE.Meter.DCMeasurementSpeed)
    End Sub

    <Fact>
    Public Sub DigitalOutputsAndInputModeAreSetReadAndReset()
        With TE.DigitalIO
            .OutputA = AI5620_TE_Simulator.DigitalIOManager.OutputAState.FSK_Decoder_Output
            .OutputB = AI5620_TE_Simulator.DigitalIOManager.OutputBState.Ringing_Detect
            .OutputC = AI5620_TE_Simulator.DigitalIOManager.OutputCState.Output_High
            .InputAMode = AI5620_TE_Simulator.DigitalIOManager.InputAFunction.Hook_Switch_Control
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.OutputAState.FSK_Decoder_Output, .OutputA)
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.OutputBState.Ringing_Detect, .OutputB)
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.OutputCState.Output_High, .OutputC)
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.InputAFunction.Hook_Switch_Control, .InputAMode)
            Assert.Equal({False, False}, .GetDigitalInputs())
            .ResetToDefaults()
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.OutputAState.Output_Low, .OutputA)
            ' OutputB's default is spelled OutputLow, without the underscore the other outputs
            ' use.
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.OutputBState.OutputLow, .OutputB)
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.OutputCState.Output_Low, .OutputC)
            Assert.Equal(AI5620_TE_Simulator.DigitalIOManager.InputAFunction.General_Purpose_Input, .InputAMode)
        End With
    End Sub

    <Fact>
    Public Sub DTMFDigitOnTheLineIsAwaitedAndListedWhileTheListIsEnabled()
        ' The wait starts on another task before the digit is sent. The 100 ms sleep gives it time
        ' to begin waiting.
        Dim Waiting = Task.Run(Function() TE.Wait.Until(SignalType.DTMF, TimeInterval.InSeconds(3)))
        Threading.Thread.Sleep(100)
        CO.MFGenerator.Generate(New DTMFDigit("7"c, SignalLevel.IndBV(-10), ms(200)))
        Dim Heard = Assert.IsType(Of DetectedDTMFDigit)(Waiting.Result)
        Assert.Equal("7"c, Heard.Key)
        ' Extract returns the listed signals and empties the list, which is why Seen then finds no
        ' DTMF digit.
        Dim Listed = TE.DetectedSignals.Extract().OfType(Of DetectedDTMFDigit).Single
        Assert.Equal("7"c, Listed.Key)
        Assert.InRange(Listed.Duration.ValueInMilliseconds, 180, 220)
        Assert.Empty(Seen(Of DetectedDTMFDigit)(TE.DetectedSignals))
        ' The far end must be idle before the second digit is sent.
        Assert.True(Within(1, Function() Not CO.MFGenerator.IsBusy))
        ' With the list disabled, Wait.Until still returns the digit, but nothing is added to the
        ' list.
        TE.DetectedSignals.Enable = False
        CO.MFGenerator.Generate(New DTMFDigit("8"c, SignalLevel.IndBV(-10), ms(100)))
        Assert.NotNull(TE.Wait.Until(SignalType.DTMF, TimeInterval.InSeconds(3)))
        Assert.Empty(Seen(Of DetectedDTMFDigit)(TE.DetectedSignals))
    End Sub

#End Region

#Region " MF generator: the kinds of signal its page offers "

    <Fact>
    Public Sub SpecialInformationToneSequenceSendsItsThreeTonesInTurn()
        Dim Third = ms(330)
        Dim Lvl = SignalLevel.IndBV(-10)
        TE.MFGenerator.Generate(MultiToneSequence.Create("Special Information Tone (No Circuit Found)", Cadence.AdjacentTiming(Third, Third, Third),
                                                         New Tone(Lvl, Frequency.InHz(985)), New Tone(Lvl, Frequency.InHz(1428)), New Tone(Lvl, Frequency.InHz(1776))))
        Dim Heard As New List(Of Double)
        ' The condition records each new non-zero frequency as it appears. It turns True only once
        ' something has been heard and the generator is idle, so Heard ends up holding the tone
        ' order.
        Assert.True(Within(2, Function()
                                  Dim F = FarEnd().Item2
                                  If F > 0 AndAlso (Heard.Count = 0 OrElse Heard.Last <> F) Then Heard.Add(F)
                                  Return Heard.Count > 0 AndAlso Not TE.MFGenerator.IsBusy
                              End Function))
        Assert.Equal({985.0, 1428.0, 1776.0}, Heard)
    End Sub

    <Fact>
    Public Sub CASToneIsHeardWithItsFrequenciesAndDuration()
        TE.MFGenerator.Generate(New CAS(SignalLevel.IndBV(-5), ms(80)))
        Assert.True(Within(2, Function() Seen(Of DetectedCAS)(TE.DetectedSignals).Any))
        Dim Heard = Seen(Of DetectedCAS)(TE.DetectedSignals).Single
        Assert.Equal(2130.0, Heard.LowTone.Frequency.Value, 0)
        Assert.Equal(2750.0, Heard.HighTone.Frequency.Value, 0)
        ' 80 ms was requested, and 65–95 ms is accepted.
        Assert.InRange(Heard.Duration.ValueInMilliseconds, 65, 95)
    End Sub

    <Fact>
    Public Sub DTMFDigitAndDialingSequenceReachTheAI7280()
        TE.MFGenerator.Generate(New DTMFDigit("3"c, SignalLevel.IndBV(-10), ms(250)))
        Assert.True(Within(2, Function() Seen(Of DetectedDTMFDigit)(CO.DetectedSignals).Any))
        Assert.Equal("3"c, Seen(Of DetectedDTMFDigit)(CO.DetectedSignals).Single.Key)
        Assert.True(Within(1, Function() Not TE.MFGenerator.IsBusy))
        CO.DetectedSignals.Clear()
        TE.MFGenerator.Generate(DTMF.CreateDTMFDialing("5550100123", SignalLevel.IndBV(-8), UnitlessQuantity.IndB(3), 100 / 1000.0, ms(100), ms(200)))
        ' The test waits until at least ten digits arrive, then checks all of them in order.
        Assert.True(Within(4, Function() Seen(Of DetectedDTMFDigit)(CO.DetectedSignals).Count >= 10))
        Assert.Equal("5550100123", String.Concat(Seen(Of DetectedDTMFDigit)(CO.DetectedSignals).Select(Function(D) D.Key)))
        Assert.True(Within(1, Function() Not TE.MFGenerator.IsBusy))
    End Sub

    <Fact>
    Public Sub MorseSequenceLastsAsLongAsItsCadence()
        Dim Dit = ms(50), Dah = ms(150)
        Dim Beep = New Tone(SignalLevel.InVrms(0.25), Frequency.InHz(1200))
        ' The cadence has 18 intervals for 9 beeps. Twelve 50 ms dit intervals plus six 150 ms dah
        ' intervals total 600 + 900 = 1500 ms.
        Dim SOS = MultiToneSequence.Create("Morse code SOS", New Cadence(Dit, Dit, Dit, Dit, Dit, Dit, Dah, Dah, Dah, Dah, Dah, Dah, Dit, Dit, Dit, Dit, Dit, Dit),
                                           Beep, Beep, Beep, Beep, Beep, Beep, Beep, Beep, Beep)
        Dim Done = Task.Run(Function() TE.Wait.Until(ActionType.MF_Generator_Completed, TimeInterval.InSeconds(4)))
        Threading.Thread.Sleep(100)
        ' The stopwatch starts just before Generate and is read after completion, so the range
        ' measures the whole sequence.
        Dim sw = Stopwatch.StartNew()
        TE.MFGenerator.Generate(SOS)
        Assert.True(Within(1, Function() TE.MFGenerator.IsActive))
        Assert.NotNull(Done.Result)
        ' Three dits, three dahs and three dits, each followed by an equal gap.
        Assert.InRange(sw.ElapsedMilliseconds, 1450, 1750)
    End Sub

#End Region

#Region " Pulse dialing, status, protection "

    <Fact>
    Public Sub PulseDialedDigitIsCountedByTheAI7280()
        ' Dialing while on hook throws, and only the end of the message is checked.
        Assert.EndsWith("Cannot start pulse dialing when telephone interface is on hook.",
                        Assert.ThrowsAny(Of Exception)(Sub() TE.PulseDialingGenerator.Generate(New PulseDialingDigit("3"c, ms(35), ms(65)))).Message)
        OffHook()
        Threading.Thread.Sleep(100)
        TE.PulseDialingGenerator.Generate(New PulseDialingDigit("3"c, ms(35), ms(65)))
        Assert.True(Within(1, Function() TE.PulseDialingGenerator.IsActive))
        Assert.True(Within(4, Function() Seen(Of DetectedPulseDialingDigit)(CO.DetectedSignals).Any))
        Assert.Equal("3"c, Seen(Of DetectedPulseDialingDigit)(CO.DetectedSignals).Single.Digit)
        ' This is read without waiting: once the far end has counted the digit, the generator is
        ' no longer active.
        Assert.False(TE.PulseDialingGenerator.IsActive)
    End Sub

    <Fact>
    Public Sub StatusFollowsLineStateLevelsAndLoop()
        ' On hook, the line voltage reads 48 V.
        Assert.True(Within(1, Function() TE.Status.LineState = Telephone_Line_State.On_Hook AndAlso TE.Status.LineVoltage.Value = 48))
        TE.ToneD.Generate(New Tone(SignalLevel.InVrms(0.3), Frequency.InHz(800)))
        TE.TelInt.GoOffHook()
        Assert.True(Within(1.5, Function() TE.Status.LineState = Telephone_Line_State.Off_Hook AndAlso TE.Status.LoopCurrent.ValueInMilliAmps > 0))
        Assert.Equal(26.0, TE.Status.LoopCurrent.ValueInMilliAmps, 1)
        ' 26 mA through the default 150 Ω gives 3.9 V.
        Assert.Equal(3.9, TE.Status.LineVoltage.Value, 1)
        Assert.Equal(0.3, TE.Status.FilteredLevel.ToVrms.Value, 3)
        Assert.Equal(800.0, TE.Status.MeterFrequency.Value, 0)
        TE.TelInt.GoOnHook()
        Assert.True(Within(1.5, Function() TE.Status.LineState = Telephone_Line_State.On_Hook AndAlso TE.Status.LoopCurrent.Value = 0))
    End Sub

    <Fact>
    Public Sub ResetProtectionReconnectsAfterAnOverload()
        ' Fed at constant voltage the loop current heats the 150 Ω off-hook load past 1 W.
        CO.TelInt.SourceMode = AI7280_CO_Simulator.TelIntSourceMode.Constant_Voltage
        TE.TelInt.GoOffHook()
        ' Constant-voltage feed trips protection, which disconnects the interface for the time
        ' being.
        Assert.True(Within(1, Function() TE.Protection.IsProtected))
        Assert.True(TE.Protection.IsTelIntDisconnectedTemporarily)
        Assert.True(TE.TelInt.IsDisconnected)
        ' The feed is switched back to constant current before the reset, so the reconnect does
        ' not repeat the overload.
        CO.TelInt.SourceMode = AI7280_CO_Simulator.TelIntSourceMode.Constant_Current
        TE.Protection.ResetToDefaults()
        Assert.False(TE.Protection.IsProtected)
        Assert.False(TE.TelInt.IsDisconnected)
        ' After the reset the interface is reconnected, and the far end sees it off hook again.
        Assert.True(Within(1, Function() CO.Status.IsOffHook))
    End Sub

#End Region

End Class
