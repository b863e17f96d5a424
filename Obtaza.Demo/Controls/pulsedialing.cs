/*
 * Sends one pulse-dialed digit through a PulseDialingGenerator and shows when it is busy. The Dial
 * button checks the digit and the break and make times before calling Generate, and a timer that
 * runs while the control is enabled marks the group title as active.
 */
using System;
using System.Windows.Forms;
using Obtaza.cyneLin;

namespace Obtaza.Controls
{
    public partial class PulseDialing : UserControl
    {

        PulseDialingGenerator Gen;

        public PulseDialing()
        {
            InitializeComponent();
            this.EnabledChanged += new EventHandler(PulseDialing_EnabledChanged);
        }

        private void PulseDialing_EnabledChanged(object sender, EventArgs e)
        {
            timer_Update.Enabled = this.Enabled;
        }

        public void SetGenerator(PulseDialingGenerator Gen)
        {
            this.Gen = Gen;
        }

        private void btn_Dial_Click(object sender, EventArgs e)
        {
            try
            {
                double d_MakeTime, d_BreakTime;
                // Break is checked before make, so when both are invalid only the break error is
                // shown; parsing follows the current culture.
                if (!double.TryParse(txt_Break.Text, out d_BreakTime))
                {
                    throw new Exception("Invalid break time");
                }
                if (!double.TryParse(txt_Make.Text, out d_MakeTime))
                {
                    throw new Exception("Invalid make time");
                }
                // Only the character count is checked: an empty box is rejected, but any single
                // character reaches PulseDialingDigit.
                if (txt_Digit.Text.Length != 1)
                {
                    throw new Exception("You must supply a digit to dial");
                }

                // With the default texts, 35 and 65 become a make time of 35 ms and a break time
                // of 65 ms.
                Gen.Generate(new PulseDialingDigit(txt_Digit.Text[0], 
                    TimeInterval.InMilliseconds(d_MakeTime), TimeInterval.InMilliseconds(d_BreakTime)));
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void timer_Update_Tick(object sender, EventArgs e)
        {
            try
            {
                if (Gen == null)
                {
                    return;
                }

                if (Gen.IsActive)
                {
                    gb_PulseDial.Text = "Pulse Dialing (Active)";
                }
                else
                {
                    gb_PulseDial.Text = "Pulse Dialing";
                }
            }
            catch
            {
            }
        }

    }    
}
