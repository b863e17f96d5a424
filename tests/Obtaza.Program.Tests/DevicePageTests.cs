/*
 * Tests that open a connected device page through OnConnectedPage, fill in its controls by name,
 * click its buttons, and then check what the page shows or what the AI-5620 detected on the line.
 * Each click must return an empty result before anything else is checked. OnExamples wraps the
 * AI-7280 Examples tests: it opens a second session to unit SN140001 with signal detection on, and
 * closes it when the test ends. Seen and CallerIDs read that unit's detected-signal list, and the
 * timing tests compare timestamps taken on that unit's clock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Obtaza.Controls;
using Obtaza.cyneLin;
using Xunit;
using static Obtaza.Tests.DemoFormTests;

namespace Obtaza.Tests
{
    /// <summary>
    /// The sub-tabs of the AI-5620 and AI-7280 pages that run the program's own code, each page
    /// connected to the stand-in instrument; the other unit on the line is the far end.
    /// </summary>
    [Collection("Instrument")]
    public class DevicePageTests
    {
        /// <summary>
        /// Reads DetectedSignals by index from 0 to Count - 1 and keeps the items of type T. The
        /// result is a snapshot, so a test that waits for new detections must call this again on
        /// each check.
        /// </summary>
        static List<T> Seen<T>(AI5620_TE_Simulator TE) =>
            Enumerable.Range(0, TE.DetectedSignals.Count).Select(TE.DetectedSignals.Item).OfType<T>().ToList();

        /// <summary>The sound caller ID messages the AI-5620 has decoded so far.</summary>
        static List<DetectedFSKTransmission> CallerIDs(AI5620_TE_Simulator TE) =>
            Seen<DetectedFSKTransmission>(TE).Where(x => x.Data is FSKCallerIDData && x.Data.Problems.Count == 0).ToList();

        /// <summary>Runs the test on the AI-7280 page's Examples sub-tab, the AI-5620 listening.</summary>
        static void OnExamples(Action<DeviceCtrl, AI5620_TE_Simulator> Test)
        {
            // Page 0 is the AI-5620 page and page 1 the AI-7280 page, so this sub-tab drives the
            // AI-7280.
            OnConnectedPage(1, "tabExamples", Page =>
            {
                // A session of the test's own, separate from the page's, so the test can watch
                // what the AI-7280 puts on the line.
                var TE = AI5620_TE_Simulator.Connect("SN140001");
                try
                {
                    // Enabled before the test runs so that the signals produced by its clicks are
                    // recorded.
                    TE.DetectedSignals.Enable = true;
                    Test(Page, TE);
                }
                finally
                {
                    // Runs even when an assertion throws, so the session never outlives the test.
                    TE.Close();
                }
            });
        }

        [Fact]
        public void GeneralShowsModelUnitAndConnection()
        {
            OnConnectedPage(0, "tab_General", Page =>
            {
                Assert.Equal("AI-5620", Find<Label>(Page, "lbl_Model").Text);
                // The unit ID and the USB serial are those the connected unit reports.
                Assert.Equal("0000001400000001", Find<Label>(Page, "lbl_UnitID").Text);
                Assert.Equal("USB [Serial=SN140001 AI-5620 TE Simulator]", Find<Label>(Page, "lbl_ConnectedVia").Text);
            });
        }

        [Fact]
        public void TerminatedLevelsWorksOutTheGeneratorLevelAndGeneratesIt()
        {
            OnConnectedPage(0, "tabLevels", Page =>
            {
                var Levels = Find<TerminatedLevels>(Page, "TermLevels");
                Find<TextBox>(Levels, "txt_Level").Text = "0.5";
                Find<TextBox>(Levels, "txt_Freq").Text = "1000";
                // 0.5 Vrms into the 600 Ω termination behind the interface's 600 Ω: 1 Vrms.
                AssertShows(Levels, "lbl_GeneratorSourceZ", Impedance.Resistive_600.ToString());
                AssertShows(Levels, "lbl_GeneratorLevel", SignalLevel.InVrms(1).ToString());
                // An empty result from Generate, then a measured 1 Vrms at 1000 Hz, shows the
                // computed level really reached the line.
                Assert.Empty(Click(Find<Button>(Levels, "btn_Generate")));
                AssertShows(Levels, "lbl_MeasuredSignal", SignalLevel.InVrms(1) + " @ " + Frequency.InHz(1000));

                // A resistive termination of 1200 Ω: 0.5 * 1800 / 1200. None below 1 Ω.
                Find<RadioButton>(Levels, "rb_Resistive").Checked = true;
                Find<TextBox>(Levels, "txt_Resistance").Text = "1200";
                // With the 600 Ω source, 0.5 * (1200 + 600) / 1200 gives 0.75.
                AssertShows(Levels, "lbl_GeneratorLevel", SignalLevel.InVrms(0.75).ToString());
                Find<TextBox>(Levels, "txt_Resistance").Text = "0";
                // A zero resistance shows "?" in place of a level.
                AssertShows(Levels, "lbl_GeneratorLevel", "?");
            });
        }

        [Fact]
        public void TelephoneInterfaceShowsTheUnitsSettingsAndKeepsThem()
        {
            // Sets the unit up through a session that is closed before the page opens, so the page
            // can only show these values by reading them from the unit.
            var TE = AI5620_TE_Simulator.Connect("SN140001");
            // The test expects the complex AC option, so the last fixed impedance counts as
            // complex.
            var Complex = TE.TelInt.FixedImpedancesAvailable.Last();
            try
            {
                TE.TelInt.ACImpedance = Complex;
                TE.TelInt.RingerLoad = 2;
            }
            finally
            {
                TE.Close();
            }
            OnConnectedPage(0, "tabTelInt", Page =>
            {
                var TelInt = Find<AI5620TelInt>(Page, "TelIntCtrl");
                Assert.True(Find<RadioButton>(TelInt, "rb_ComplexAC").Checked);
                Assert.Equal(Complex, Find<ComboBox>(TelInt, "cbo_ACImpedance").SelectedItem);
                // The combo box holds doubles, and a boxed int 2 would not equal them, hence 2.0.
                Assert.Equal(2.0, Find<ComboBox>(TelInt, "cbo_REN").SelectedItem);
            });
        }

        [Fact]
        public void RingingResetToDefaultsShowsTheDefaults()
        {
            OnConnectedPage(1, "tabRinging", Page =>
            {
                var Ringing = Find<RingingCtrl>(Page, "RingingCtrl");
                Find<TextBox>(Ringing, "txt_Freq").Text = "25";
                // Sends 25 Hz to the unit first, so the reset has a non-default value to undo.
                Assert.Empty(Click(Find<Button>(Ringing, "btn_UpdateRinging")));
                Assert.Empty(Click(Find<Button>(Ringing, "btn_ResetToDefaults")));
                // The expected text comes from Frequency.Value.ToString(), so its formatting
                // matches what the box shows.
                Assert.Equal(Frequency.InHz(22).Value.ToString(), Find<TextBox>(Ringing, "txt_Freq").Text);
            });
        }

        [Fact]
        public void FrequencySweepStepsToneAFromStartToStop()
        {
            OnExamples((Page, TE) =>
            {
                // Six points from 100 to 1100 Hz are (1100 - 100) / 5 = 200 Hz apart.
                Find<TextBox>(Page, "txt_Points").Text = "6";
                Find<TextBox>(Page, "txt_linger").Text = "150";
                var Heard = new List<double>();
                var Sweeping = true;
                var Listener = new Thread(() =>
                {
                    // Volatile, since the test thread clears this flag while the listener is
                    // reading it.
                    while (Volatile.Read(ref Sweeping))
                    {
                        // Level and frequency from one exchange, so the sweep's stop can't come between them.
                        SignalLevel Level = null, Filtered = null, Notch = null;
                        Frequency Freq = null;
                        TE.Meter.GetMeasurements(ref Level, ref Filtered, ref Freq, ref Notch);
                        // Skips readings with no level, so silence around the steps is not taken
                        // for a frequency.
                        if (Level.ToVrms().Value > 0)
                            Heard.Add(Freq.Value);
                        // Polling every 20 ms against a linger of 150 sees each step several
                        // times; Distinct keeps each frequency once, in the order first heard.
                        Thread.Sleep(20);
                    }
                });
                Listener.Start();
                Assert.Empty(Click(Find<Button>(Page, "btn_FrequencySweep")));
                // Cleared only after Click returns, so the listener has covered the whole sweep.
                Volatile.Write(ref Sweeping, false);
                // Joined before Heard is read, because a List is not safe to read while another
                // thread adds to it.
                Listener.Join();
                Assert.Equal(new[] { 100.0, 300, 500, 700, 900, 1100 }, Heard.Distinct());
                // Zero level once the sweep is done: the generator is left off.
                Assert.Equal(0.0, TE.Meter.UnFilteredLevel.ToVrms().Value);
            });
        }

        [Fact]
        public void CallerIDAfterRingComesInTheSilenceAfterTheBurst()
        {
            OnExamples((Page, TE) =>
            {
                Assert.Empty(Click(Find<Button>(Page, "btn_Send_CallerID_Ring")));
                // Polls until the single decoded caller ID appears, giving up at the limit of 1.
                Assert.True(Within(1, () => CallerIDs(TE).Count == 1));
                var Ring = Seen<DetectedRingingBurst>(TE).Single();
                var CID = CallerIDs(TE).Single();
                Assert.InRange(Ring.Duration.ValueInMilliseconds, 950, 1050);
                // The caller ID starts 150 to 250 ms after the burst ends.
                Assert.InRange((CID.Time - (Ring.Time + Ring.Duration)).ValueInMilliseconds, 150, 250);
                Assert.Equal("Example Caller", ((FSKCallerIDData)CID.Data).CallingName);
                Assert.Equal("5550100123", ((FSKCallerIDData)CID.Data).CallingNumber);
            });
        }

        [Fact]
        public void CASThenCallerIDComeFiftyMillisecondsApart()
        {
            OnExamples((Page, TE) =>
            {
                Assert.Empty(Click(Find<Button>(Page, "btn_SendCasCallerID")));
                Assert.True(Within(3, () => CallerIDs(TE).Count == 1));
                var Alert = Seen<DetectedCAS>(TE).Single();
                var CID = CallerIDs(TE).Single();
                Assert.InRange(Alert.Duration.ValueInMilliseconds, 60, 100);
                // The gap from the end of the CAS to the caller ID is 50 ms, give or take 30.
                Assert.InRange((CID.Time - (Alert.Time + Alert.Duration)).ValueInMilliseconds, 20, 80);
                Assert.Equal("John Doe", ((FSKCallerIDData)CID.Data).CallingName);
                Assert.Equal("5551234", ((FSKCallerIDData)CID.Data).CallingNumber);
            });
        }

        [Fact]
        public void CallerIDWithABadChecksumIsNotTakenForCallerID()
        {
            OnExamples((Page, TE) =>
            {
                Assert.Empty(Click(Find<Button>(Page, "btn_SendCIDBadXSum")));
                // Counts every FSK transmission, because CallerIDs drops those with problems.
                Assert.True(Within(3, () => Seen<DetectedFSKTransmission>(TE).Count == 1));
                Assert.Empty(CallerIDs(TE));
                Assert.Contains("checksum", Seen<DetectedFSKTransmission>(TE).Single().Data.Problems.Single().ToString());
            });
        }

        [Fact]
        public void CallerIDWithStopBitStuffingIsSentAsEncodedAndStillDecoded()
        {
            OnExamples((Page, TE) =>
            {
                Assert.Empty(Click(Find<Button>(Page, "btn_CallerID_CustomEncoding")));
                Assert.True(Within(3, () => CallerIDs(TE).Count == 1));
                var CID = CallerIDs(TE).Single();
                Assert.Equal("5551234", ((FSKCallerIDData)CID.Data).CallingNumber);
                // Longer than the default framing by 100 alternating bits and ten stop bits after
                // bytes 0, 8, 16..., at 1200 baud.
                var Plain = new FSKCallerIDTransmission(CID.Data, 0, 100, 1, 2, FSKPhysicalSettings.GetDefaults());
                // Stuffed bytes are 0, 8, 16..., i.e. (n + 7) / 8 of them. For 20 bytes: (100 +
                // 30) bits at 1.2 bits per ms is about 108 ms.
                var Extra = (100 + 10 * ((CID.Data.ByteCount + 7) / 8)) / 1.2;
                Assert.InRange((CID.Duration - Plain.Duration).ValueInMilliseconds, Extra - 20, Extra + 20);
            });
        }

        [Fact]
        public void CallerIDWithNoiseIsCoveredByTheNoiseAndStillDecoded()
        {
            OnExamples((Page, TE) =>
            {
                Assert.Empty(Click(Find<Button>(Page, "btn_SendCIDWithNoise")));
                // What the AI-5620 measures on the line, on its clock, until 400 ms after the FSK ends.
                var Heard = new List<Tuple<TimeStamp, double>>();
                var sw = System.Diagnostics.Stopwatch.StartNew();
                // Stops after 3 s, or once a caller ID ended more than 400 ms ago on the unit's
                // clock.
                while (sw.ElapsedMilliseconds < 3000 && !CallerIDs(TE).Any(c => (TE.Time.Now() - (c.Time + c.Duration)).ValueInMilliseconds > 400))
                {
                    // Stamped with the AI-5620's clock, so samples line up with CID.Time.
                    Heard.Add(Tuple.Create(TE.Time.Now(), TE.Meter.UnFilteredLevel.ToVrms().Value));
                    Thread.Sleep(5);
                }
                var CID = CallerIDs(TE).Single();
                Assert.Equal(TIA.MDMF_VMWI_Message(true).GetBytes(), CID.Data.GetBytes());
                // The AI-7280 reports the scheduled stop of the noise once its clock has passed it.
                var CO = (AI7280_CO_Simulator)Page.GetType().GetField("_7280", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(Page);
                var Stopped = CO.Wait.Until(ActionType.Noise_Generator_Stopped, TimeInterval.InSeconds(3));
                // The noise stops 100 ms, give or take 5, after the FSK ends.
                Assert.InRange((Stopped - (CID.Time + CID.Duration)).ValueInMilliseconds, 95, 105);
                Assert.False(CO.NoiseGenerator.IsActive);
                var Noise = SignalLevel.IndBm(-30).ToVrms().Value;
                // Samples whose offset from the start of the caller ID lies between From and To
                // ms.
                Func<double, double, IEnumerable<double>> LevelsIn = (From, To) =>
                    Heard.Where(h => (h.Item1 - CID.Time).ValueInMilliseconds >= From && (h.Item1 - CID.Time).ValueInMilliseconds <= To).Select(h => h.Item2);
                // The windows leave out the 80 to 130 ms margins around the noise's start and
                // stop, where the level changes between samples.
                Assert.All(LevelsIn(-400, -130), x => Assert.True(x < Noise / 10));
                Assert.All(LevelsIn(-80, -20), x => Assert.Equal(Noise, x, 3));
                var End = CID.Duration.ValueInMilliseconds;
                Assert.All(LevelsIn(End + 20, End + 80), x => Assert.Equal(Noise, x, 3));
                Assert.All(LevelsIn(End + 130, End + 300), x => Assert.True(x < Noise / 10));
            });
        }
    }
}
