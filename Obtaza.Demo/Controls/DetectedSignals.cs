namespace Obtaza.Controls
{
    using System;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    /// <summary>
    /// Lists the signals a device detects. The device logs them only while "Enable logging" is
    /// checked; the timer moves them from the device's list into the list box as they come.
    /// </summary>
    public partial class DetectedSignals : UserControl
    {
        /// <summary>
        /// Stays null until SetList is called; until then the check box and the timer do nothing.
        /// </summary>
        private DetectedSignalList List;

        public DetectedSignals()
        {
            InitializeComponent();
            this.EnabledChanged += new EventHandler(this.DetectedSignals_EnabledChanged);
        }

        private void DetectedSignals_EnabledChanged(object sender, EventArgs e)
        {
            this.timer_Update.Enabled = this.Enabled;
        }

        public void SetList(DetectedSignalList List)
        {
            this.List = List;
            this.chk_Enable.Checked = List.Enable;
        }

        private void chk_Enable_CheckedChanged(object sender, EventArgs e)
        {
            if (this.List == null) return;
            this.List.Enable = this.chk_Enable.Checked;
        }

        private void btn_Clear_Click(object sender, EventArgs e)
        {
            if (this.List != null)
                this.List.Clear();
            this.lst_Signals.Items.Clear();
        }

        private void timer_Update_Tick(object sender, EventArgs e)
        {
            try
            {
                if (this.List == null) return;

                foreach (IDetectedSignal Signal in this.List.Extract())
                    this.lst_Signals.Items.Add(Signal.Name);
            }
            catch
            {
            }
        }
    }
}
