/*
 * Drives a recorder object from a small panel. SetRecorder fills the sample-rate list and sample
 * count from the recorder, the Record, Stop and Download buttons call into it, and a half-second
 * timer polls its state into the status label. Each button handler catches its own exceptions and
 * shows the message in a message box. The recorder stays null until SetRecorder is given one, and
 * the timer tick returns early while it is null.
 */
using System;
using System.Windows.Forms;

using Obtaza.cyneLin;
using static Obtaza.cyneLin.AI7280_CO_Simulator;

namespace Obtaza.Controls
{
    public partial class AI7280ACRecord : UserControl
    {
        /// <summary>
        /// The mode list holds the RecordingMode values themselves, so the Record handler can cast
        /// SelectedItem straight back to the enum; index 0 makes Indefinitely the default.
        /// </summary>
        public AI7280ACRecord() {
            InitializeComponent();

            cbo_Mode.Items.Clear();
            cbo_Mode.Items.Add(RecordingMode.Indefinitely);
            cbo_Mode.Items.Add(RecordingMode.Single_Shot);
            cbo_Mode.SelectedIndex = 0;
            this.EnabledChanged += new EventHandler(AI7280ACRecordCtrl_EnabledChanged);
        }

        /// <summary>
        /// Polling follows the control's Enabled state, so a disabled panel stops querying the
        /// recorder.
        /// </summary>
        void AI7280ACRecordCtrl_EnabledChanged(object sender, EventArgs e) {
            this.timer_Update.Enabled = this.Enabled;
        }

        ACRecordingManager Recorder = null;
        /// <summary>
        /// Passing null clears the recorder and returns before the lists are touched, so the
        /// previous rates and count stay on screen. Otherwise the rate list is refilled from the
        /// recorder with the first rate selected, and the count box shows the recorder's recording
        /// depth.
        /// </summary>
        public void SetRecorder(ACRecordingManager Recorder) {
            this.Recorder = Recorder;
            if (Recorder == null) return;
            cbo_SampleRates.Items.Clear();
            foreach (Frequency f in Recorder.SupportedSampleRates)
                cbo_SampleRates.Items.Add(f);
            cbo_SampleRates.SelectedIndex = 0;
            txt_SampleCount.Text = Recorder.RecordingDepth().ToString();
        }

        void timer_Update_Tick(object sender, EventArgs e) {
            // Any exception from the recorder is swallowed here, and the label keeps its last
            // text.
            try {
                if (Recorder == null) return;
                string status = "";
                if (Recorder.IsRecording) {
                    if (Recorder.IsRecordingIndefinitely) status = "(Recording indefinitely)";
                    else status = "(Recording)";
                }
                else status = "(Idle)";
                // For example, a single-shot recording running during a download shows
                // "(Recording)  [Recorded t] [Downloading]", where t is RecordedTime's ToString.
                status += "  [Recorded " + Recorder.RecordedTime.ToString() + "]";

                if (Recorder.IsDownloading)
                    status += " [Downloading]";

                lbl_Status.Text = status;
            }
            catch { }
        }
        enum RecordingMode
        {
            Indefinitely,
            Single_Shot
        }
        /// <summary>
        /// Both inputs are checked before the recorder is called: a missing rate or a non-integer
        /// count becomes an exception whose message is shown. The same count goes unchanged to
        /// whichever start method the mode selects.
        /// </summary>
        void btn_Record_Click(object sender, EventArgs e) {
            try {
                var fq = cbo_SampleRates.SelectedItem as Frequency;
                if (fq == null) throw new Exception("Invalid Sample rate selection");
                int SampleCount = 0;
                if (! int.TryParse(txt_SampleCount.Text, out SampleCount))
                    throw new Exception("Invalid number of samples specified");

                switch ((RecordingMode)cbo_Mode.SelectedItem) {
                    case RecordingMode.Indefinitely: Recorder.StartRecordingIndefinitely(fq, SampleCount); break;
                    case RecordingMode.Single_Shot: Recorder.StartRecording(fq, SampleCount); break;
                }
            }
            catch (Exception ch) { MessageBox.Show(ch.Message); }
        }
        void btn_Stop_Click(object sender, EventArgs e) {
            try { Recorder.StopRecording(); }
            catch (Exception ch) { MessageBox.Show(ch.Message); }
        }
        void btn_DownloadAC_Click(object sender, EventArgs e) {
            try {
                using (var sfd = new SaveFileDialog()) {
                    sfd.FileName = "AI7280 Recording.wav";
                    sfd.Filter = "Wave file (*.wav)|*.wav";
                    sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
                    // Cancelling the dialog returns without starting anything.
                    if (sfd.ShowDialog() != DialogResult.OK) return;
                    Recorder.StartDownload(new WaveSampleWriter(sfd.FileName), ACDownloadComplete);
                }
            }
            catch (Exception ch) {
                MessageBox.Show(ch.Message);
            }
        }
        /// <summary>
        /// Receives the writer that was given to StartDownload, and the cast recovers its file name
        /// for the message.
        /// </summary>
        void ACDownloadComplete(SampleWriter writer) {
            var wr = writer as WaveSampleWriter;
            MessageBox.Show("AC Download to " + wr.FileName + " complete!");
        }
    }
}
