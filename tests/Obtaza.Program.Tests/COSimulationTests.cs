using System;
using System.Windows.Forms;
using Obtaza.cyneLin;
using Xunit;

namespace Obtaza.Tests
{
    /// <summary>
    /// The CO Simulation Example tab against the stand-in instrument, with the AI-5620 as the
    /// telephone on the line.
    /// </summary>
    [Collection("Instrument")]
    public class COSimulationTests
    {
        [Fact]
        public void DialToneOffHookStopsAtTheFirstDigitAndStopFreesTheAI7280()
        {
            DemoFormTests.OnUIThread(() =>
            {
                using (var Form = DemoFormTests.ShowForm())
                {
                    // Index 2 is the third main tab, CO Simulation Example.
                    DemoFormTests.Find<TabControl>(Form, "tabMain").SelectedIndex = 2;
                    Application.DoEvents();
                    var Button = DemoFormTests.Find<Button>(Form, "btn_StartSimulation");
                    Assert.Empty(DemoFormTests.Click(Button));
                    Assert.Equal("Stop CO Simulation", Button.Text);
                    var TE = AI5620_TE_Simulator.Connect("SN140001");
                    try
                    {
                        // Dial tone: 350 and 440 Hz at -13 dBm each, -10 dBm together.
                        TE.TelInt.GoOffHook();
                        // Polls for up to 3 s because the simulation only starts dial tone once it
                        // notices the off-hook, and accepts 0.5 dB either side.
                        Assert.True(DemoFormTests.Within(3, () => Math.Abs(TE.Meter.UnFilteredLevel.TodBm().Value + 10) < 0.5), "dial tone on the line");
                        Assert.Contains(TE.Meter.Frequency.Value, new[] { 350.0, 440.0 });

                        TE.MFGenerator.Generate(new DTMFDigit('5', SignalLevel.IndBV(-10), TimeInterval.InMilliseconds(150)));
                        // Requires exactly zero: the line must carry no signal once the digit has
                        // been heard.
                        Assert.True(DemoFormTests.Within(3, () => TE.Meter.UnFilteredLevel.ToVrms().Value == 0), "dial tone stopped");
                        TE.TelInt.GoOnHook();
                    }
                    finally
                    {
                        TE.Close();
                    }

                    Assert.Empty(DemoFormTests.Click(Button));
                    Assert.Equal("Start CO Simulation", Button.Text);
                    // This connect succeeds only if stopping the simulation released the AI-7280.
                    AI7280_CO_Simulator.Connect("SN120001").Close();
                }
            });
        }
    }
}
