namespace Obtaza.Controls
{
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    public partial class AMGenerator : UserControl
    {
        /// <summary>
        /// Stays null until SetGenerator; ControlSettingChanged and the timer tick skip their work
        /// while it is null.
        /// </summary>
        private AMModulator AMGen;

        public AMGenerator()
        {
            InitializeComponent();

            // default modulation frequency:
            this.freq_Modulation.Freq = Frequency.InHz(100);
            // Defaults are set before the change handlers are subscribed, so they are not pushed
            // to any generator.
            this.freq_Carrier.Freq = Frequency.InkHz(3);

            // initialize the waveshape selection for the carrier and the modulation signal
            this.cbo_ModulationShape.Items.Clear();
            this.cbo_ModulationShape.Items.Add(Waveshape.Sinusoiodal);
            this.cbo_ModulationShape.Items.Add(Waveshape.Triangular);
            this.cbo_ModulationShape.Items.Add(Waveshape.Square);
            // Selecting index 0 guarantees an item for the cast in Parse.
            cbo_ModulationShape.SelectedIndex = 0;
            this.cbo_ModulationShape.SelectedIndexChanged += new EventHandler(ControlSettingChanged);

            this.cbo_CarrierShape.Items.Clear();
            this.cbo_CarrierShape.Items.Add(Waveshape.Sinusoiodal);
            this.cbo_CarrierShape.Items.Add(Waveshape.Triangular);
            this.cbo_CarrierShape.Items.Add(Waveshape.Square);
            this.cbo_CarrierShape.SelectedIndex = 0;
            this.cbo_CarrierShape.SelectedIndexChanged += new EventHandler(ControlSettingChanged);

            // update generator when sub controls are changed:
            this.level_Carrier.SignalLevelChanged += new EventHandler(ControlSettingChanged);
            this.freq_Carrier.FrequencyChanged += new EventHandler(ControlSettingChanged);
            this.freq_Modulation.FrequencyChanged += new EventHandler(ControlSettingChanged);

            // validate depth when user enter a return or move cursor elswhere
            this.txt_Depth.Validating += new CancelEventHandler(this.txt_Depth_Validating);
            // Validating never sets e.Cancel, so an invalid depth does not keep the focus in the
            // box.
            this.txt_Depth.KeyUp += new KeyEventHandler(this.txt_Depth_KeyUp);
            this.EnabledChanged += new EventHandler(this.AMCtrl_EnabledChanged);

        }

        // invoked whenever the user control is hidden or displayed

        private void AMCtrl_EnabledChanged(object sender, EventArgs e)
        {
            // The designer leaves the timer disabled, so status polling starts only once Enabled
            // changes to true.
            this.timer_Update.Enabled = this.Enabled;
        }

        // update the generator if depth value is valid when user press return key
        private void txt_Depth_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Return)
                return;

            this.ControlSettingChanged(sender, EventArgs.Empty);
        }

        // validate the depth value is valid:
        private void txt_Depth_Validating(object sender, CancelEventArgs e)
        {
            this.ControlSettingChanged(sender, EventArgs.Empty);
        }

        // invoked when sub controls change:
        private void ControlSettingChanged(object sender, EventArgs e)
        {
            // Changes are dropped while no generator is attached or it is inactive; Start reads
            // all controls again through Parse, so nothing is lost.
            try
            {
                // if generator is not attached, active, exit the event:
                if (this.AMGen == null || AMGen.IsActive == false) return;

                // update the generator with user settings that are being set by the different controls:
                this.AMGen.Update(this.Parse());
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        // called by the owner of the user control to establish an AM Generator object:
        public void SetGenerator(AMModulator AMGen)
        {
            // Only stores the reference: the controls keep their own values and the title changes
            // only on the next timer tick.
            this.AMGen = AMGen;
        }

        // stop the associated AM generator
        private void btn_Stop_Click(object sender, EventArgs e)
        {
            try
            {
                this.AMGen.StopGenerator();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        // parse the control settings to build an AMTone object:
        private AMTone Parse()
        {
            // get the depth value from string:
            double d = 50;
            // TryParse uses the current culture, so "12.5" fails where the decimal separator is a
            // comma. No range is enforced here: "150" passes through as 150.
            if (double.TryParse(txt_Depth.Text, out d) == false)
                throw new Exception("Invalid Depth value");

            return new AMTone(this.level_Carrier.Level,                                 // parse carrier level
                              this.freq_Carrier.Freq,                                   // parse carrier frequency
                              (Waveshape)this.cbo_CarrierShape.SelectedItem,            // parse selected carrier waveshape
                                                                                        // parse modulation depth
                              d,
                              this.freq_Modulation.Freq,                                // parse modulation frequency
                              (Waveshape)this.cbo_ModulationShape.SelectedItem          // parse modulation waveshape
                              );
        }

        // start the associated generator object with settings from the controls
        private void btn_Generate_Click(object sender, EventArgs e)
        {
            try
            {
                AMGen.Generate(this.Parse());
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        // timer event
        // just used to keep track of state of the generator
        private void timer_Update_Tick(object sender, EventArgs e)
        {
            try
            {
                if (this.AMGen == null) return;

                // The title "AM Generator" replaces the designer's "AM Modulator" on the first
                // tick after a generator is attached.
                if (AMGen.IsActive)
                    this.gb_Generator.Text = "AM Generator (Active)";
                else
                    this.gb_Generator.Text = "AM Generator";
            }
            catch
            {
            }
        }
    }
}
