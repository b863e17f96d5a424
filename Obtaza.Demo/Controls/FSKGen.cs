/*
 * Collects caller ID FSK settings and a message from the form and hands the built transmission to
 * a generator. The constructor seeds the physical fields from the TIA_Telecordia defaults at a 100
 * mV RMS level. The Generate button starts disabled and is enabled by SetGenerator, which also
 * supplies the generator the click handler uses. On click, the format and radio buttons pick one
 * of four message builders, the four bit-count boxes are parsed, and any failure is shown in a
 * message box.
 */
using System;
using System.Windows.Forms;

namespace Obtaza.Controls
{
    public partial class FSKGen : UserControl
    {
        public FSKGen() {
            InitializeComponent();

            var defaults = Obtaza.cyneLin.FSKPhysicalSettings.GetDefaults(Obtaza.cyneLin.CallerIDStandardBody.TIA_Telecordia, Obtaza.cyneLin.SignalLevel.InVrms(100.0e-3));

            level_Mark.Level = defaults.MarkLevel;
            level_Space.Level = defaults.SpaceLevel;
            freq_Mark.Freq = defaults.MarkFrequency;
            freq_Space.Freq = defaults.SpaceFrequency;
            freq_Baud.Freq = defaults.Baud;

            cbo_VMWI.Items.Clear();
            // The VMWI list holds boxed bools, so the click handler casts SelectedItem back to
            // bool; true (indicator on) is the default.
            cbo_VMWI.Items.Add(true);
            cbo_VMWI.Items.Add(false);
            cbo_VMWI.SelectedIndex = 0;

            cbo_MessageFormat.Items.Clear();
            cbo_MessageFormat.Items.Add("MDMF");
            cbo_MessageFormat.Items.Add("SDMF");
            cbo_MessageFormat.SelectedIndex = 0;
        }

        public void SetGenerator(Obtaza.cyneLin.FSKGenerator FSK) {
            this.FSK = FSK;
            btn_Generate.Enabled = true;
        }
        void FSKGenCtrl_Load(object sender, EventArgs e) {

        }

        Obtaza.cyneLin.FSKGenerator FSK = null;
        void btn_Generate_Click(object sender, EventArgs e) {
            try {
                var phy = new Obtaza.cyneLin.FSKPhysicalSettings(level_Mark.Level, level_Space.Level, freq_Mark.Freq, freq_Space.Freq, freq_Baud.Freq);
                Obtaza.cyneLin.FSKCallerIDData data;
                // The format is matched on the combo's text, so anything other than "MDMF" takes
                // the SDMF branch. In SDMF a call setup sends only the calling number, and the
                // name box is ignored.
                if (cbo_MessageFormat.Text == "MDMF") {
                    if (rb_CallSetup.Checked)
                        data = Obtaza.cyneLin.TIA.CallSetupMessage(Obtaza.cyneLin.CallerIDDateTime.Now(), txt_CallingName.Text, txt_CallingNumber.Text);
                    else
                        data = Obtaza.cyneLin.TIA.MDMF_VMWI_Message((bool)cbo_VMWI.SelectedItem);
                }
                else {
                    if (rb_CallSetup.Checked)
                        data = Obtaza.cyneLin.TIA.CallingNumberDeliveryMessage(Obtaza.cyneLin.CallerIDDateTime.Now(), txt_CallingNumber.Text);
                    else
                        data = Obtaza.cyneLin.TIA.SDMF_VMWI_Message((bool)cbo_VMWI.SelectedItem);
                }


                // These starting values never reach the transmission: TryParse overwrites each
                // one, and on failure it sets 0 just before the exception is thrown.
                int ChannelSeizure = 0;
                int MarkBits = 180;
                int StopBits = 1;
                int MarkOut = 3;

                if (! int.TryParse(txt_CSBits.Text, out ChannelSeizure))
                    throw new Exception("Invalid channel seizure value");
                if (! int.TryParse(txt_Markbits.Text, out MarkBits))
                    throw new Exception("Invalid mark  bits value");
                if (! int.TryParse(txt_Stopbits.Text, out StopBits))
                    throw new Exception("Invalid stop bits value");
                if (! int.TryParse(txt_MarkOut.Text, out MarkOut))
                    throw new Exception("Invalid mark out value");

                // The four bit counts are passed in the order seizure, mark, stop, mark-out,
                // together with the message and the physical settings.
                var transmission = new Obtaza.cyneLin.FSKCallerIDTransmission(data, ChannelSeizure, MarkBits, StopBits, MarkOut, phy);
                FSK.Generate(transmission);
            }
            catch (Exception ch) {
                MessageBox.Show(ch.Message);
            }
        }
    }
}
