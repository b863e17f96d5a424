namespace Obtaza.Controls
{
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    /// <summary>
    /// A frequency in Hz. FrequencyChanged is raised only when the user commits an edit (Return
    /// or leaving the box) that changed the text; setting Freq raises nothing.
    /// </summary>
    public partial class FrequencyCtrl : UserControl
    {
        public event EventHandler FrequencyChanged;

        /// <summary>
        /// The text last set or committed, so a commit without a change raises nothing.
        /// </summary>
        private string LastText = "";

        public FrequencyCtrl()
        {
            InitializeComponent();
            this.txt_Freq.Validating += new CancelEventHandler(this.txt_Freq_Validating);
            this.txt_Freq.KeyUp += new KeyEventHandler(this.txt_Freq_KeyUp);
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Frequency Freq
        {
            get
            {
                double Hz;
                if (!double.TryParse(txt_Freq.Text, out Hz))
                    throw new Exception("Invalid frequency");
                return Frequency.InHz(Hz);
            }
            set
            {
                txt_Freq.Text = value.Value.ToString();
                LastText = txt_Freq.Text;
            }
        }

        private void txt_Freq_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
                Commit();
        }

        private void txt_Freq_Validating(object sender, CancelEventArgs e)
        {
            Commit();
        }

        private void Commit()
        {
            if (txt_Freq.Text == LastText)
                return;
            LastText = txt_Freq.Text;
            if (FrequencyChanged != null)
                FrequencyChanged(this, EventArgs.Empty);
        }
    }
}
