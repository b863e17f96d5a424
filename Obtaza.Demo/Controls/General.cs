namespace Obtaza.Controls
{
    using System;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    /// <summary>
    /// Shows which device is connected and how, and offers the device calls no other panel
    /// reaches: resetting every setting to its default and the debug window.
    /// </summary>
    public partial class General : UserControl
    {
        /// <summary>
        /// Null when no device is set, or the device is not a HALFirmwareDevice; the buttons are
        /// disabled then.
        /// </summary>
        private HALFirmwareDevice Dev;

        public General()
        {
            InitializeComponent();
        }

        public void SetDevice(HALFirmwareDevice Dev)
        {
            this.Dev = Dev;
            btn_ResetToDefaults.Enabled = (Dev != null);
            btn_Debug.Enabled = (Dev != null);
            if (Dev == null)
            {
                lbl_Model.Text = "(unavailable)";
                lbl_UnitID.Text = "(unavailable)";
                lbl_ConnectedVia.Text = "(unavailable)";
                return;
            }
            lbl_Model.Text = Dev.DeviceModel.ToString();
            lbl_UnitID.Text = Dev.UnitID.ToString();
            lbl_ConnectedVia.Text = Dev.ConnectedVia.ToString();
        }

        private void btn_ResetToDefaults_Click(object sender, EventArgs e)
        {
            try
            {
                Dev.ResetToDefaultSettings();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        private void btn_Debug_Click(object sender, EventArgs e)
        {
            try
            {
                Dev.CreateDebugForm().Show();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }
    }
}
