/*
 * Connects a user control to one device and shows its serial number and firmware version.
 * Subclasses supply the device through GetDeviceReference and open it through Connect; both do
 * nothing in this class. The Connect and Disconnect buttons call those hooks, and
 * UpdateControlStates then enables the buttons, tabs and status box according to whether the
 * device reports being connected. Within the tabs, only controls on the selected page are enabled.
 */
using System;
using System.Windows.Forms;

using Obtaza.cyneLin;

namespace Obtaza.Controls
{
    public partial class DeviceCtrl : UserControl
    {
        public DeviceCtrl()
        {
            InitializeComponent();
            tab_Main.SelectedIndexChanged += new EventHandler(tab_Main_SelectedIndexChanged);
            // This call passes the control itself rather than the TabControl, so the sender check
            // returns early and nothing changes here; later tab switches go through the
            // subscription above.
            tab_Main_SelectedIndexChanged(this, EventArgs.Empty);
        }

        private void tab_Main_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                TabControl tc = sender as TabControl;
                if (tc == null) return;

                foreach (TabPage page in tc.TabPages)
                {
                    // Only the direct child controls of each page are toggled, and only those on
                    // the selected page are enabled.
                    bool Enabled = (page == tc.SelectedTab);
                    foreach (Control c in page.Controls)
                    {
                        c.Enabled = Enabled;
                    }
                }
            }
            catch (Exception oops)
            {
                MessageBox.Show(oops.Message);
            }
        }

        protected virtual aiDevice GetDeviceReference()
        {
            // Without an override this returns null, so pressing Connect always ends in "No
            // devices found".
            return null;
        }

        private void btn_Connect_Click(object sender, EventArgs e)
        {
            try
            {
                aiDevice d = GetDeviceReference();
                if( d != null && d.IsConnected)
                    return;

                btn_Connect.Enabled = false;
                btn_Disconnect.Enabled = false;
                tab_Main.Enabled = false;

                if (rb_ConnectToAnything.Checked)
                    Connect(null);
                else if (rb_ConnectToSerial.Checked)
                    Connect(txt_ConnectSerial.Text);

                // Throwing here sends the no-device case to the message box; the finally block
                // then recomputes the states, so Connect is enabled again.
                if (this.GetDeviceReference() == null)
                    throw new Exception("No devices found");

                InitializeFormFromDevice();
            }
            catch (Exception oops)
            {
                MessageBox.Show(oops.Message);
            }
            finally
            {
                UpdateControlStates();
                tab_Main_SelectedIndexChanged(tab_Main, EventArgs.Empty);
            }
        }

        protected virtual void Connect(string Serial) { }

        private void UpdateControlStates()
        {
            try
            {
                aiDevice dev = GetDeviceReference();
                bool Connected = dev != null && dev.IsConnected;
                btn_Connect.Enabled = !Connected;
                btn_Disconnect.Enabled = Connected;
                tab_Main.Enabled = Connected;
                gb_Status.Enabled = Connected;
            }
            catch (Exception oops)
            {
                MessageBox.Show(oops.Message);
            }
        }

        protected virtual void InitializeFormFromDevice()
        {
            try
            {
                aiDevice dev = GetDeviceReference();
                if (dev == null)
                {
                    UpdateControlStates();
                    return;
                }

                // The cast yields null when the device is not a HALFirmwareDevice, so GenCtrl
                // receives null in that case.
                GenCtrl.SetDevice(dev as HALFirmwareDevice);
                lbl_Serial.Text = dev.SerialNumber;

                if (dev is HALFirmwareDevice)
                    lbl_FirmwareVersion.Text = ((HALFirmwareDevice)dev).Info.FirmwareVersion;
                else
                    lbl_FirmwareVersion.Text = "(unavailable)";
            }
            catch { }
        }

        private void btn_Disconnect_Click(object sender, EventArgs e)
        {
            try
            {
                aiDevice dev = GetDeviceReference();
                if (dev != null)
                    dev.Close();
            }
            finally
            {
                // There is no catch, so an exception from Close reaches the caller after the
                // states are refreshed.
                UpdateControlStates();
            }
        }

        private void DeviceCtrl_Load(object sender, EventArgs e)
        {
            try
            {
                UpdateControlStates();
            }
            catch { }
        }
    }
}
