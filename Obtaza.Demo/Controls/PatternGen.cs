/*
 * Offers four preset multi-tone signals and three repeating on/off cadences in two drop-down
 * lists, and on Generate passes the selected pair to the PatternGenerator handed in through
 * SetGenerator. SetGenerator has to run before either button is used: until then Gen is null, so a
 * click raises an exception that the handler shows in a message box. Stop calls StopGenerator on
 * the same generator.
 */
namespace Obtaza.Controls
{
    using System;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    /// <summary>
    /// Repeats a chosen signal in a chosen cadence on the pattern generator, which reserves the
    /// tone generators it needs itself.
    /// </summary>
    public partial class PatternGen : UserControl
    {
        /// <summary>
        /// Null until SetGenerator stores the generator; both click handlers use it.
        /// </summary>
        private PatternGenerator Gen;

        public PatternGen()
        {
            InitializeComponent();

            // The pattern generator takes multi-tone and AM signals, not a bare Tone.
            cbo_Signal.Items.Clear();
            cbo_Signal.Items.Add(new MultiToneSignal("Dial tone (350 + 440 Hz)", SignalLevel.IndBm(-10), Frequency.InHz(350), Frequency.InHz(440)));
            cbo_Signal.Items.Add(new MultiToneSignal("Ringback (440 + 480 Hz)", SignalLevel.IndBm(-16), Frequency.InHz(440), Frequency.InHz(480)));
            cbo_Signal.Items.Add(new MultiToneSignal("Busy (480 + 620 Hz)", SignalLevel.IndBm(-21), Frequency.InHz(480), Frequency.InHz(620)));
            cbo_Signal.Items.Add(new MultiToneSignal("1 kHz", SignalLevel.IndBm(-10), Frequency.InkHz(1)));
            // Selecting the first entry means SelectedItem is not null when Generate is first
            // clicked.
            cbo_Signal.SelectedIndex = 0;

            cbo_Pattern.Items.Clear();
            // Each cycle here lasts 2 s + 4 s = 6 s, and the two faster cadences last 1 s and 0.5
            // s.
            cbo_Pattern.Items.Add(new RepeatingCadence("2 s on, 4 s off", TimeInterval.InSeconds(2), TimeInterval.InSeconds(4)));
            cbo_Pattern.Items.Add(new RepeatingCadence("0.5 s on, 0.5 s off", TimeInterval.InMilliseconds(500), TimeInterval.InMilliseconds(500)));
            cbo_Pattern.Items.Add(new RepeatingCadence("0.25 s on, 0.25 s off", TimeInterval.InMilliseconds(250), TimeInterval.InMilliseconds(250)));
            cbo_Pattern.SelectedIndex = 0;
        }

        public void SetGenerator(PatternGenerator Gen)
        {
            this.Gen = Gen;
        }

        private void btn_Generate_Click(object sender, EventArgs e)
        {
            try
            {
                // The casts hold because every item added in the constructor is a MultiToneSignal
                // or a RepeatingCadence. Any failure, including one thrown by Generate, is
                // reported by its message and does not leave the click handler.
                Gen.Generate((ISignal)cbo_Signal.SelectedItem, (ISignalPattern)cbo_Pattern.SelectedItem);
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        private void btn_Stop_Click(object sender, EventArgs e)
        {
            try
            {
                // Errors are handled as in Generate: the message is shown and the control keeps
                // running.
                Gen.StopGenerator();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }
    }
}
