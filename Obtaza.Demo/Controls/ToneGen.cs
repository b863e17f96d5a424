namespace Obtaza.Controls
{
    using System;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    public partial class ToneGen : UserControl
    {
        /// <summary>
        /// Stays null until SetGenerator is called; the setting handlers and status methods return
        /// early while it is null.
        /// </summary>
        private ToneGenerator Tone;

        public ToneGen()
        {
            InitializeComponent();
            this.cbo_Shape.Items.Add(Waveshape.Sinusoiodal);
            this.cbo_Shape.Items.Add(Waveshape.Triangular);
            this.cbo_Shape.Items.Add(Waveshape.Square);

            this.EnabledChanged += new EventHandler(ToneGeneratorCtrl_EnabledChanged);

            // No item is selected at first, so the shape stays empty until RefreshControls copies
            // it from the generator.
            this.cbo_Shape.SelectedIndexChanged += new EventHandler(this.UpdateGenerator);
            this.level_Carrier.SignalLevelChanged += new EventHandler(this.UpdateGenerator);
            this.freq_Carrier.FrequencyChanged += new EventHandler(this.UpdateGenerator);
        }

        /// <summary>
        /// The finally block always copies the generator's values back into the controls, so after
        /// a rejected update they show what the generator holds.
        /// </summary>
        private void UpdateGenerator(object sender, EventArgs e)
        {
            try
            {
                if (this.Tone == null) return;
                this.Tone.Update(this.ParseControlsSettings());
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
            finally
            {
                this.RefreshControls();
            }
        }

        // this controls the state of the time based event when this User Control is hidden / shown
        private void ToneGeneratorCtrl_EnabledChanged(object sender, EventArgs e)
        {
            // The designer leaves the timer disabled, so status polling starts only once Enabled
            // changes to true.
            this.timer_Update.Enabled = this.Enabled;
        }

        public void SetGenerator(ToneGenerator Tone)
        {
            this.Tone = Tone;
            // RefreshControls writes Tone.ToString() into the group box title, then UpdateStatus
            // replaces it with the name and state, as does every timer tick.
            this.RefreshControls();
            this.UpdateStatus();
        }

        // use the settings of the tone generator object to update the labels on the control display
        // so if use changes the settings in the generator object, now you can see it here
        private void RefreshControls()
        {
            try
            {
                if (this.Tone == null)
                    return;

                this.freq_Carrier.Freq = Tone.Frequency;
                this.level_Carrier.Level = Tone.Level;
                this.cbo_Shape.SelectedItem = Tone.Shape;
                this.gb_Generator.Text = Tone.ToString();
            }
            catch
            {
            }
        }

        // report whether the generator object is running or not:
        private void UpdateStatus()
        {
            try
            {
                if (this.Tone == null)
                    return;

                string Status = Tone.ResourceName;

                // Both flags can be set at once, giving for example "Name (Active) RESERVED".
                if (Tone.IsActive)
                    Status += " (Active)";

                if (Tone.IsReserved)
                    Status += " RESERVED";

                this.gb_Generator.Text = Status;
            }
            catch
            {
            }
        }

        // this method invokes the Update method of the generator object
        // not really needed but here in case want to do something special before the update call
        private void UpdateGenerator()
        {
            // Unlike the event overload, exceptions reach the caller and the controls are not
            // refreshed.
            if (this.Tone == null)
                return;

            this.Tone.Update(this.ParseControlsSettings());
        }

        // use the settings of the controls to build a new tone object
        private Tone ParseControlsSettings()
        {
            return new Tone(this.level_Carrier.Level,
                            this.freq_Carrier.Freq,
                            cbo_Shape.SelectedItem as Waveshape);
        }


        // start the generator object with the settings from the controls
        private void btn_Generate_Click(object sender, System.EventArgs e)
        {
            try
            {
                // Every start begins at a phase of 0 degrees.
                this.Tone.Generate(this.ParseControlsSettings(), Phase.InDegrees(0));
                this.RefreshControls();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        // stops the generator
        private void btn_Stop_Click(object sender, System.EventArgs e)
        {
            try
            {
                this.Tone.StopGenerator();
                this.RefreshControls();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        // timer_update for the UpdateStatus method
        private void timer_Update_Tick(object sender, EventArgs e)
        {
            try
            {
                this.UpdateStatus();
            }
            catch
            {
            }
        }

    }
}
