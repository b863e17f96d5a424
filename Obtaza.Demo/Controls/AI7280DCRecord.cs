/*
 * A Windows Forms user control that lets the user record on a DCRecordingManager, stop the
 * recording, and download it to a wave file. SetRecorder stores the recorder and fills the
 * sample-rate list and the sample-count box, which the Record handler later reads back. Each
 * button handler calls the recorder inside a try block and shows any exception's message in a
 * message box. A 500 ms timer, running only while the control is enabled, turns the recorder's
 * state into the status label text. A download ends through a callback that reports the chosen
 * file name.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Obtaza.cyneLin;
using static Obtaza.cyneLin.AI7280_CO_Simulator;

namespace Obtaza.Controls
{
    /// <summary>
    /// Panel that drives a DCRecordingManager: it starts and stops recording, saves the recording
    /// as a wave file, and polls its state into a status label.
    /// </summary>
    public class AI7280DCRecord : System.Windows.Forms.UserControl
    {
        private System.ComponentModel.IContainer components;
        private GroupBox gb_Recorder;
        private Button btn_DownloadDC;
        private Label label11;
        private Label label15;
        private TextBox txt_SampleCount;
        private Label label14;
        private ComboBox cbo_Mode;
        private ComboBox cbo_SampleRates;
        private Button btn_Stop;
        private Button btn_Record;
        /// <summary>
        /// Assigned only through SetRecorder and null until then; the timer and all three button
        /// handlers read it.
        /// </summary>
        private DCRecordingManager Recorder;
		/// <summary>
		/// The enum values themselves are the items in cbo_Mode, so btn_Record_Click casts
		/// SelectedItem straight back to this type; the list shows their names, such as
		/// "Single_Shot".
		/// </summary>
		private enum RecordingMode
		{
			Indefinitely, 
			Single_Shot
		}
        private Label lbl_Status;
        private Timer timer_Update;

        /// <summary>
        /// The timer is created with this.components, so disposing components also releases the
        /// timer; the recorder is not disposed here.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.gb_Recorder = new System.Windows.Forms.GroupBox();
            this.lbl_Status = new System.Windows.Forms.Label();
            this.btn_DownloadDC = new System.Windows.Forms.Button();
            this.label11 = new System.Windows.Forms.Label();
            this.label15 = new System.Windows.Forms.Label();
            this.txt_SampleCount = new System.Windows.Forms.TextBox();
            this.label14 = new System.Windows.Forms.Label();
            this.cbo_Mode = new System.Windows.Forms.ComboBox();
            this.cbo_SampleRates = new System.Windows.Forms.ComboBox();
            this.btn_Stop = new System.Windows.Forms.Button();
            this.btn_Record = new System.Windows.Forms.Button();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.gb_Recorder.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Recorder
            // 
            this.gb_Recorder.Controls.Add(this.lbl_Status);
            this.gb_Recorder.Controls.Add(this.btn_DownloadDC);
            this.gb_Recorder.Controls.Add(this.label11);
            this.gb_Recorder.Controls.Add(this.label15);
            this.gb_Recorder.Controls.Add(this.txt_SampleCount);
            this.gb_Recorder.Controls.Add(this.label14);
            this.gb_Recorder.Controls.Add(this.cbo_Mode);
            this.gb_Recorder.Controls.Add(this.cbo_SampleRates);
            this.gb_Recorder.Controls.Add(this.btn_Stop);
            this.gb_Recorder.Controls.Add(this.btn_Record);
            this.gb_Recorder.Location = new System.Drawing.Point(3, 3);
            this.gb_Recorder.Name = "gb_Recorder";
            this.gb_Recorder.Size = new System.Drawing.Size(462, 120);
            this.gb_Recorder.TabIndex = 24;
            this.gb_Recorder.TabStop = false;
            this.gb_Recorder.Text = "DC Recording";
            // 
            // lbl_Status
            // 
            this.lbl_Status.AutoSize = true;
            this.lbl_Status.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbl_Status.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Status.Location = new System.Drawing.Point(82, 27);
            this.lbl_Status.Name = "lbl_Status";
            this.lbl_Status.Size = new System.Drawing.Size(24, 13);
            this.lbl_Status.TabIndex = 2;
            this.lbl_Status.Text = "Idle";
            this.lbl_Status.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // btn_DownloadDC
            // 
            this.btn_DownloadDC.Location = new System.Drawing.Point(107, 85);
            this.btn_DownloadDC.Name = "btn_DownloadDC";
            this.btn_DownloadDC.Size = new System.Drawing.Size(83, 24);
            this.btn_DownloadDC.TabIndex = 21;
            this.btn_DownloadDC.Text = "Download";
            this.btn_DownloadDC.UseVisualStyleBackColor = true;
            this.btn_DownloadDC.Click += new System.EventHandler(this.btn_DownloadDC_Click);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(36, 27);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(40, 13);
            this.label11.TabIndex = 0;
            this.label11.Text = "Status:";
            // 
            // label15
            // 
            this.label15.AutoSize = true;
            this.label15.Location = new System.Drawing.Point(403, 58);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(45, 13);
            this.label15.TabIndex = 20;
            this.label15.Text = "samples";
            // 
            // txt_SampleCount
            // 
            this.txt_SampleCount.Location = new System.Drawing.Point(314, 55);
            this.txt_SampleCount.Name = "txt_SampleCount";
            this.txt_SampleCount.Size = new System.Drawing.Size(83, 20);
            this.txt_SampleCount.TabIndex = 19;
            this.txt_SampleCount.Text = "0";
            this.txt_SampleCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label14
            // 
            this.label14.AutoSize = true;
            this.label14.Location = new System.Drawing.Point(283, 58);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(34, 13);
            this.label14.TabIndex = 18;
            this.label14.Text = "up to ";
            // 
            // cbo_Mode
            // 
            this.cbo_Mode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Mode.FormattingEnabled = true;
            this.cbo_Mode.Location = new System.Drawing.Point(107, 55);
            this.cbo_Mode.Name = "cbo_Mode";
            this.cbo_Mode.Size = new System.Drawing.Size(94, 21);
            this.cbo_Mode.TabIndex = 17;
            // 
            // cbo_SampleRates
            // 
            this.cbo_SampleRates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_SampleRates.FormattingEnabled = true;
            this.cbo_SampleRates.Location = new System.Drawing.Point(204, 55);
            this.cbo_SampleRates.Name = "cbo_SampleRates";
            this.cbo_SampleRates.Size = new System.Drawing.Size(73, 21);
            this.cbo_SampleRates.TabIndex = 15;
            // 
            // btn_Stop
            // 
            this.btn_Stop.Location = new System.Drawing.Point(18, 85);
            this.btn_Stop.Name = "btn_Stop";
            this.btn_Stop.Size = new System.Drawing.Size(83, 24);
            this.btn_Stop.TabIndex = 14;
            this.btn_Stop.Text = "Stop";
            this.btn_Stop.UseVisualStyleBackColor = true;
            this.btn_Stop.Click += new System.EventHandler(this.btn_Stop_Click);
            // 
            // btn_Record
            // 
            this.btn_Record.Location = new System.Drawing.Point(18, 55);
            this.btn_Record.Name = "btn_Record";
            this.btn_Record.Size = new System.Drawing.Size(83, 24);
            this.btn_Record.TabIndex = 13;
            this.btn_Record.Text = "Record";
            this.btn_Record.UseVisualStyleBackColor = true;
            this.btn_Record.Click += new System.EventHandler(this.btn_Record_Click);
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 500;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // AI7280DCRecord
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Recorder);
            this.Name = "AI7280DCRecord";
            this.Size = new System.Drawing.Size(488, 150);
            this.gb_Recorder.ResumeLayout(false);
            this.gb_Recorder.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion

        public AI7280DCRecord()
            :base()
        {
            InitializeComponent();
            //
            // Populate combo boxes
            //
            this.cbo_Mode.Items.Clear();
            this.cbo_Mode.Items.Add(RecordingMode.Indefinitely);
            this.cbo_Mode.Items.Add(RecordingMode.Single_Shot);
            // Index 0 makes indefinite recording the default, so the mode cast in btn_Record_Click
            // always has an item.
            this.cbo_Mode.SelectedIndex = 0;
            //
            // Run the status timer only while the control is enabled
            //
            this.EnabledChanged += new EventHandler(AI7280DCRecordCtrl_EnabledChanged);
        }

		void AI7280DCRecordCtrl_EnabledChanged(object sender, EventArgs e)
		{
			// With the 500 ms interval the status label refreshes twice a second, and only while
			// the control is enabled.
			timer_Update.Enabled = this.Enabled;
		}

		public void SetRecorder(DCRecordingManager Recorder)
		{
            this.Recorder = Recorder;

			// A null recorder is still stored so the status timer stops updating, but the previous
			// rate list stays in the combo box.
			if(null == Recorder)
				return;

			cbo_SampleRates.Items.Clear();

			// The rates are stored as Frequency objects, so btn_Record_Click can cast SelectedItem
			// back with "as Frequency".
			foreach (Frequency freq in Recorder.SupportedSampleRates)
			{
				cbo_SampleRates.Items.Add(freq);
			}

			// Selecting index 0 throws when the recorder lists no sample rates, and that exception
			// reaches the caller.
			cbo_SampleRates.SelectedIndex = 0;

			// Replaces whatever count the user typed with the recorder's depth each time a
			// recorder is set.
			txt_SampleCount.Text = Recorder.RecordingDepth().ToString();
		}

		/// <summary>
		/// Passed to StartDownload as a DownloadCompleteDelegate in btn_DownloadDC_Click; the
		/// recorder calls it with the writer that was handed in there.
		/// </summary>
		void DCDownloadComplete(SampleWriter writer)
		{
			WaveSampleWriter WriterToUse = writer as WaveSampleWriter;
			MessageBox.Show("DC Download to " + WriterToUse.FileName + " complete!");
		}

		private void timer_Update_Tick(object sender, EventArgs e)
		{
            // Any exception while reading recorder state is discarded, so the label keeps its last
            // text until a later tick succeeds.
            try
            {
                if (null == Recorder)
                    return;

                string StatusText = "";

                // IsRecordingIndefinitely is checked only while recording, which separates the two
                // recording texts from "(Idle)".
                if (Recorder.IsRecording)
                {
                    if (Recorder.IsRecordingIndefinitely)
                        StatusText = "(Recording indefinitely)";
                    else
                        StatusText = "(Recording)";
                }
                else
                {
                    StatusText = "(Idle)";
                }

                // Gives text such as "(Idle)  [Recorded t] [Downloading]".
                StatusText += "  [Recorded " + Recorder.RecordedTime.ToString() + "]";

                if (Recorder.IsDownloading)
                    StatusText += " [Downloading]";

                lbl_Status.Text = StatusText;
            }
            catch
            {
            }
		}

		private void btn_Record_Click(object sender, EventArgs e)
		{
			try
			{
				// Rate is null when no rate is selected, for example when the list is still empty
				// because SetRecorder has not run; the exception is then shown by the catch below.
				Frequency Rate = this.cbo_SampleRates.SelectedItem as Frequency;

				if (null == Rate)
					throw new Exception("Invalid Sample rate selection");

				//
				// Get sample count
				//
				int SampleCount = 0;

				// The count is parsed in both modes, so text such as "" or "1e3" also blocks
				// indefinite recording, even though that mode never uses the count.
				if (!int.TryParse(this.txt_SampleCount.Text, out SampleCount))
					throw new Exception("Invalid number of samples specified");

				//
				// Figure out what kind of triggering do we have
				//
				switch ((RecordingMode)this.cbo_Mode.SelectedItem)
				{
				// Indefinite recording ignores SampleCount and runs until btn_Stop_Click calls
				// StopRecording.
				case RecordingMode.Indefinitely:
					Recorder.StartRecordingIndefinitely();
					break;

				case RecordingMode.Single_Shot:
					// The parsed count is passed on unchanged, so "48000" becomes
					// StartRecording(48000); zero and negative values are not rejected here.
					Recorder.StartRecording(SampleCount);
					break;
				}
			}
			catch (Exception exp)
			{
				MessageBox.Show(exp.Message);
			}
		}

		private void btn_DownloadDC_Click(object sender, EventArgs e)
		{
			try
			{
				using (SaveFileDialog SaveFileDlg = new SaveFileDialog())
				{
					// The dialog opens on the Desktop with this default name, and the filter lists
					// only .wav files.
					SaveFileDlg.FileName = "AI7280 DC Recording.wav";
					SaveFileDlg.Filter = "Wave file (*.wav)|*.wav";
					SaveFileDlg.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop);

					if (SaveFileDlg.ShowDialog() == DialogResult.OK)
					{
						// Returns once the download starts; the timer shows [Downloading] while it
						// runs, and DCDownloadComplete reports the file name at the end.
						this.Recorder.StartDownload(
							new WaveSampleWriter(SaveFileDlg.FileName),
							new Obtaza.cyneLin.RecordingManager.DownloadCompleteDelegate(DCDownloadComplete));
					}
				}
			}
			catch (Exception exp)
			{
				MessageBox.Show(exp.Message);
			}
		}

		private void btn_Stop_Click(object sender, EventArgs e)
		{
			try
			{
				// Any exception from stopping, including one raised when no recorder has been set,
				// is shown to the user and does not leave the click handler.
				Recorder.StopRecording();
			}
			catch (Exception exp)
			{
				MessageBox.Show(exp.Message);
			}
		}
    }
}
