/*
 * Connects the frequency-sweep and caller-ID buttons to the simulator stored in _7280, a field
 * declared in the designer part of the class. SetDevice has to run before any button is used,
 * because every handler reads _7280 at click time. Each handler wraps its call in a try/catch and
 * shows only the exception message in a message box.
 */
using System;
using System.Windows.Forms;

using Obtaza.cyneLin;
namespace Obtaza.Controls
{
    public partial class AI7280SpecificExamples : UserControl
    {
        public AI7280SpecificExamples()
        {
            InitializeComponent();
            // These values override the designer defaults, so the linger time starts at 200 ms
            // instead of 1000.
            freq_Start.Freq = Frequency.InHz(100);
            freq_Stop.Freq = Frequency.InHz(1100);
            txt_Points.Text = "10";
            txt_linger.Text = "200";
        }
        /// <summary>
        /// The device is stored without a null check and is not touched until a button is clicked.
        /// </summary>
        public void SetDevice(AI7280_CO_Simulator Device)
        {
            _7280 = Device;
        }

        private void btn_FrequencySweep_Click(object sender, EventArgs e)
        {
            try
            {
                int npts;
                double milliseconds;

                // The linger time has no range check, but the point count must be a positive
                // integer, so "0" or "abc" is rejected. Throwing a plain Exception sends the
                // failure to the catch block's message box.
                if (!double.TryParse(txt_linger.Text, out milliseconds))
                    throw new Exception("Invalid linger time");
                if (!int.TryParse(txt_Points.Text, out npts) || npts <= 0)
                    throw new Exception("Invalid number of points");

                // Sweeps ToneA at a fixed 1 Vrms from the start to the stop frequency, reading the
                // simulator's meter. With the starting values this is 100 Hz to 1100 Hz over 10
                // points, with 200 ms at each.
                Sweeps.LinearFrequencySweep(_7280.ToneA, SignalLevel.InVrms(1),
                    _7280.Meter, freq_Start.Freq, freq_Stop.Freq, npts, 
                    TimeInterval.InMilliseconds(milliseconds));
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_Send_CallerID_Ring_Click(object sender, EventArgs e)
        {
            try
            {
            COExamples.SendCallerIDAfterRing(_7280);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_SendCASCallerID_Click(object sender, EventArgs e)
        {
            try
            {
                COExamples.Send_CAS_CallerID(_7280);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_SendCIDBadXSum_Click(object sender, EventArgs e)
        {
            try
            {
                COExamples.Send_CallerID_With_Bad_Checksum(_7280);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_CallerID_CustomEncoding_Click(object sender, EventArgs e)
        {
            try
            {
                COExamples.Send_CallerID_With_Stopbit_Stuffing(_7280);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_SendCIDWithNoise_Click(object sender, EventArgs e)
        {
            try
            {
                COExamples.Send_CallerID_With_Noise(_7280);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }
    }
}
