/*
 * A WinForms panel that shows and edits the AC and DC line settings of one TelephoneInterface and
 * sends it line commands: connect, disconnect, hook changes, flash and reset. The constructor
 * fills the lists that do not depend on a unit. SetTelInt then fills the unit-specific lists,
 * binds the unit and calls RefreshControls, which copies the unit's current settings into the
 * controls. Each edit handler writes one setting back to TelInt and does nothing while TelInt is
 * null. Text boxes are applied on Enter or on losing focus; a rejected value shows a message box
 * and refreshes the panel from the unit.
 */
using System;
using System.Windows.Forms;
using static Obtaza.cyneLin.AI5620_TE_Simulator;
using Obtaza.cyneLin;

namespace Obtaza.Controls
{
    public partial class AI5620TelInt : UserControl
    {
        /// <summary>
        /// The bound unit. Null means unbound, and every setting handler checks it before writing
        /// anything.
        /// </summary>
        private TelephoneInterface TelInt;
        /// <summary>
        /// Supplies the ringing loads for the REN list and the on-hook resistance maximum. It is
        /// read without a null check, so SetTelInt needs a non-null value whenever it is given a
        /// unit.
        /// </summary>
        private AI5620Capabilities Capabilities;

        public AI5620TelInt()
        {
            InitializeComponent();

            // These enum lists are the same for every unit, so they are filled once here. Setting
            // index 0 fires the handlers wired in InitializeComponent, which return at once
            // because TelInt is still null.
            cbo_ACTermBandwidth.Items.Clear();
            foreach (TerminationBandwidth Value in
                Enum.GetValues(typeof(TerminationBandwidth)))
            {
                cbo_ACTermBandwidth.Items.Add(Value);
            }
            cbo_ACTermBandwidth.SelectedIndex = 0;

            cbo_Terminationmode.Items.Clear();
            foreach (ACTerminationSetting Value in
                Enum.GetValues(typeof(ACTerminationSetting)))
            {
                cbo_Terminationmode.Items.Add(Value);
            }
            cbo_Terminationmode.SelectedIndex = 0;
  
            cbo_FixedTermination.Items.Clear();
            foreach (FixedTerminationValue Value in
                Enum.GetValues(typeof(FixedTerminationValue)))
            {
                cbo_FixedTermination.Items.Add(Value);
            }
            cbo_FixedTermination.SelectedIndex = 0;


            // The radios use Click, which fires on a user click but not when RefreshControls sets
            // Checked, so a refresh does not write the AC impedance back through them. Clicking
            // the radio that is already checked still fires Click and writes the value again.
            rb_ComplexAC.Click += new EventHandler(UpdateACImpedance);
            rb_ResistiveAC.Click += new EventHandler(UpdateACImpedance);
            // Selecting an index in SetTelInt raises this event before TelInt is set, so whatever
            // the panel then shows (the resistive radio and the "600" text by default) is not
            // written to TelInt before RefreshControls reads the settings back.
            cbo_ACImpedance.SelectedIndexChanged += new EventHandler(UpdateACImpedance);
            // Validating runs when focus leaves the box. e.Cancel is never set, so focus moves on
            // even when the text is rejected.
            txt_ACResistance.Validating += new System.ComponentModel.CancelEventHandler(txt_ACResistance_Validating);
            txt_ACResistance.KeyUp += new KeyEventHandler(txt_ACResistance_KeyUp);

            rb_MaxOnHookResistance.Click += new EventHandler(UpdateOnHookDCResistance);
            rb_OnHookR.Click += new EventHandler(UpdateOnHookDCResistance);
            txt_OnHookDCR.Validating += new System.ComponentModel.CancelEventHandler(txt_OnHookDCR_Validating);
            txt_OnHookDCR.KeyUp += new KeyEventHandler(txt_OnHookDCR_KeyUp);

            txt_OffHookResistance.Validating += new System.ComponentModel.CancelEventHandler(txt_OffHookResistance_Validating);
            txt_OffHookResistance.KeyUp += new KeyEventHandler(txt_OffHookResistance_KeyUp);
        }

        public void SetTelInt(TelephoneInterface TelInt, AI5620Capabilities Capabilities)
        {
            // TelInt stays null until the lists are filled, so their change handlers write nothing
            // to the unit. Passing null unbinds the panel but leaves the old items in the AC
            // impedance and REN lists.
            this.TelInt = null;
            this.Capabilities = Capabilities;
            if (TelInt == null)
                return;

            // The AC impedance list holds the unit's fixed impedances. Setting index 0 throws if
            // FixedImpedancesAvailable is empty, and that exception is not caught here.
            cbo_ACImpedance.Items.Clear();
            foreach (Impedance i in TelInt.FixedImpedancesAvailable)
            {
                cbo_ACImpedance.Items.Add(i);
            }
            cbo_ACImpedance.SelectedIndex = 0;

            cbo_REN.Items.Clear();
            // A zero entry heads the REN list, so index 0 exists even when AvailableRingingLoads
            // is empty.
            cbo_REN.Items.Add((double)0);
            foreach (double d in Capabilities.AvailableRingingLoads)
            {
                cbo_REN.Items.Add(d);
            }
            // This raises cbo_REN_SelectedIndexChanged before TelInt is set, so the ringer load
            // is left as it is until RefreshControls reads it back.
            cbo_REN.SelectedIndex = 0;

            // Binding only after both lists are filled, then refreshing, makes the controls show
            // the unit's own values rather than the entries the lists were left at.
            this.TelInt = TelInt;
            this.RefreshControls();
        }

        private void RefreshControls()
        {
            try
            {
                // A resistive impedance is shown as its Resistance.Value in the text box. Any
                // other impedance checks the complex radio and selects the matching list entry.
                Impedance z = TelInt.ACImpedance;
                ResistiveImpedance w = z as ResistiveImpedance;
                if (w != null)
                {
                    rb_ResistiveAC.Checked = w != null;
                    if (w != null)
                    {
                        txt_ACResistance.Text = w.Resistance.Value.ToString();
                    }
                }
                else
                {
                    rb_ComplexAC.Checked = true;
                    // The complex radio is checked first, so the SelectedIndexChanged this
                    // assignment may fire makes UpdateACImpedance write z back from the list
                    // rather than parse the text box.
                    cbo_ACImpedance.SelectedItem = z;
                }

                // Each SelectedItem or Checked assignment below that changes its control fires the
                // matching handler, which writes the same value straight back to TelInt.
                cbo_ACTermBandwidth.SelectedItem = TelInt.ACTerminationBandwidth;
                cbo_Terminationmode.SelectedItem = TelInt.ACTerminationMode;
                cbo_Balance.SelectedItem = TelInt.Balance;
                cbo_REN.SelectedItem = TelInt.RingerLoad;
                chk_HighGainMuteTX.Checked = TelInt.HighGainMuteTx;
                // The text shows Resistance.Value, while UpdateOffHookResistance reads the text
                // back through Resistance.InOhms.
                txt_OffHookResistance.Text = TelInt.OffHookDCResistance.Value.ToString();
                Resistance OnHookR = TelInt.OnHookDCResistance;
                // The maximum radio is chosen only when == holds between the unit's value and the
                // capability maximum. Any other value is shown in kilohms, the unit
                // UpdateOnHookDCResistance parses it in.
                if (OnHookR == Capabilities.OnHookDCResistanceMaximum)
                {
                    rb_MaxOnHookResistance.Checked = true;
                }
                else
                {
                    rb_OnHookR.Checked = true;
                    txt_OnHookDCR.Text = OnHookR.ValueInKilohms.ToString();
                }
                cbo_FixedTermination.SelectedItem = TelInt.FixedTermination;
                chk_FastSettle.Checked = TelInt.FastSettle;
            }
            catch (Exception ex )
            {
                // Any failure is reported and ends the refresh at that point, so controls after
                // the failing read keep their previous state.
                MessageBox.Show(ex.Message); 
            }
        }

        private void txt_ACResistance_KeyUp(object sender, KeyEventArgs e)
        {
            // Enter applies the resistance at once. Leaving the box later runs Validating and
            // applies it again, so one edit can be written twice.
            if (e.KeyCode != Keys.Return)
                return;

            UpdateACImpedance(null, new EventArgs());
        }

        private void txt_ACResistance_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            UpdateACImpedance(null, new EventArgs());
        }
        
        private void UpdateACImpedance(object sender, EventArgs e)
        {
            try
            {
                if (TelInt == null)
                    return;

                // The radio chooses the source. The complex radio takes the selected list item;
                // otherwise the text is parsed as ohms, e.g. "600" gives
                // ResistiveImpedance.InOhms(600). Double.TryParse uses the current culture's
                // number format, as does ToString in RefreshControls.
                if (rb_ComplexAC.Checked)
                {
                    TelInt.ACImpedance = (Impedance)cbo_ACImpedance.SelectedItem;
                }
                else
                {
                    double d;
                    if (!Double.TryParse(txt_ACResistance.Text, out d))
                        throw new Exception("Invalid AC Resistance");

                    TelInt.ACImpedance = ResistiveImpedance.InOhms(d) ;
                }

            }
            catch (Exception ex )
            {
                // After a rejected value the panel is reloaded from TelInt, so the text box
                // returns to the unit's resistance when the unit holds a resistive impedance.
                MessageBox.Show(ex.Message); 
                RefreshControls();
            }
        }

        private void cbo_ACTermBandwidth_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (TelInt == null)
                return;

            TelInt.ACTerminationBandwidth = (TerminationBandwidth)cbo_ACTermBandwidth.SelectedItem;
        }

        private void cbo_Terminationmode_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (TelInt == null)
                return;

            TelInt.ACTerminationMode = (ACTerminationSetting)cbo_Terminationmode.SelectedItem;
        }

        private void cbo_REN_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (TelInt == null)
                return;

            // Every REN item is a boxed double, including the leading 0, so this unboxing cast
            // matches each of them.
            TelInt.RingerLoad = (double)cbo_REN.SelectedItem;
        }

        private void txt_OffHookResistance_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Return)
                return;

            UpdateOffHookResistance();
        }

        private void txt_OffHookResistance_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            UpdateOffHookResistance();
        }

        private void UpdateOffHookResistance()
        {
            if (TelInt == null)
                return;

            try
            {
                double v;
                // The text is parsed as ohms: "200" becomes Resistance.InOhms(200). Unparsable
                // text shows the message, and the refresh puts the unit's value back in the box.
                if (!Double.TryParse(txt_OffHookResistance.Text, out v))
                {
                    throw new Exception("Invalid Off Hook DC Resistance");
                }

                TelInt.OffHookDCResistance = Resistance.InOhms(v);
            }
            catch (Exception ex )
            {
                MessageBox.Show(ex.Message); 
                RefreshControls();
            }
       }

        private void txt_OnHookDCR_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Return)
                return;

            UpdateOnHookDCResistance(null, new EventArgs());
        }

        private void txt_OnHookDCR_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            UpdateOnHookDCResistance(null, new EventArgs());
        }

        private void UpdateOnHookDCResistance(object sender, EventArgs e)
        {
            if (TelInt == null)
                return;

            try
            {
                double v;
                // TryParse runs in every case, but a parse failure counts as an error only when
                // the custom radio is checked. With the maximum radio checked, the text is ignored
                // and the capability maximum is written. Custom text is in kilohms: "5" becomes
                // Resistance.InKilohms(5).
                if (!Double.TryParse(txt_OnHookDCR.Text, out v) && !rb_MaxOnHookResistance.Checked)
                {
                    throw new Exception("Invalid On Hook DC Resistance");
                }
                if (rb_MaxOnHookResistance.Checked)
                {
                    TelInt.OnHookDCResistance = Capabilities.OnHookDCResistanceMaximum;
                }
                else
                {
                    TelInt.OnHookDCResistance = Resistance.InKilohms(v);
                }
            }
            catch (Exception ex )
            {
                MessageBox.Show(ex.Message); 
                RefreshControls();
            }
        }

        private void chk_HighGainMuteTX_CheckedChanged(object sender, EventArgs e)
        {
            if (TelInt == null)
                return;

            TelInt.HighGainMuteTx = chk_HighGainMuteTX.Checked;
        }

        private void cbo_FixedTermination_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (TelInt == null)
                return;

            TelInt.FixedTermination = (FixedTerminationValue)cbo_FixedTermination.SelectedItem;
        }

        private void chk_FastSettle_CheckedChanged(object sender, EventArgs e)
        {
            if (TelInt == null)
                return;

            TelInt.FastSettle = chk_FastSettle.Checked;
        }

        private void btn_Connect_Click(object sender, EventArgs e)
        {
            try 
            { 
                // Line commands are passed straight to TelInt. Any exception, including one raised
                // while no unit is bound, is only shown and leaves the controls unchanged.
                TelInt.Connect(); 
            }
            catch (Exception ex) 
            { 
                MessageBox.Show(ex.Message); 
            }
        }

        private void btn_Disconnect_Click(object sender, EventArgs e)
        {
            try
            {
                TelInt.Disconnect();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_GoOffHook_Click(object sender, EventArgs e)
        {
            try
            {
                TelInt.GoOffHook();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_GoOnHook_Click(object sender, EventArgs e)
        {
            try
            {
                TelInt.GoOnHook();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

        }

        private void btn_Flash_Click(object sender, EventArgs e)
        {
            try
            {
                // The flash goes to the unit through Generate as a LineFlash lasting 200
                // milliseconds.
                TelInt.Generate(new LineFlash(TimeInterval.InMilliseconds(200)));
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void btn_ResetToDefaults_Click(object sender, EventArgs e)
        {
            try
            {
                TelInt.ResetToDefaults();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message); 
            }
            finally
            {
                // The refresh runs in finally, so the panel is reloaded from the unit whether or
                // not the reset threw.
                this.RefreshControls();
            }
        }
    }
}
