/*
 * Lets a user watch and adjust a MeterManager. The constructor fills the AC speed, DC speed and
 * units lists from their enums, and SetMeter attaches the manager and copies its current speeds
 * into the lists. Changing a speed list writes that choice back to the manager. A timer runs only
 * while the control is enabled, and each tick reads all six measurements and shows them as text,
 * with the AC levels converted to the chosen units.
 */
using System;
using System.Windows.Forms;
using Obtaza.cyneLin;
using static Obtaza.cyneLin.AI7280_CO_Simulator;

namespace Obtaza.Controls
{
    public partial class AI7280Meter : UserControl
    {
        private MeterManager Meter;


        public AI7280Meter()
        {
            InitializeComponent();

            cbo_ACSpeed.Items.Clear();
            foreach (ACMeasurementSpeed speed in Enum.GetValues(typeof(ACMeasurementSpeed)))
            {
                cbo_ACSpeed.Items.Add(speed);
            }
            // Selecting index 0 raises SelectedIndexChanged, but Meter is still null here, so the
            // handler returns without writing anything.
            cbo_ACSpeed.SelectedIndex = 0;

            cbo_Units.Items.Clear();
            foreach (SignalLevel.LevelSpecification spec in Enum.GetValues(typeof(SignalLevel.LevelSpecification)))
            {
                cbo_Units.Items.Add(spec);
            }
            cbo_Units.SelectedIndex = 0;

            cbo_DCSpeed.Items.Clear();
            foreach (DCMeasurementSpeed speed in Enum.GetValues(typeof(DCMeasurementSpeed)))
            {
                cbo_DCSpeed.Items.Add(speed);
            }
            cbo_DCSpeed.SelectedIndex = 0;

            this.EnabledChanged += new EventHandler(AI7280MeterCtrl_EnabledChanged);

        }

        private void AI7280MeterCtrl_EnabledChanged(object sender, EventArgs e)
        {
            // Disabling the control stops the timer, so a disabled meter view stops polling the
            // manager.
            timer_Update.Enabled = this.Enabled;
        }

        public void SetMeter(MeterManager Meter)
        {
            this.Meter = Meter;
            RefreshControls();
        }

        private void RefreshControls()
        {
            if (Meter == null)
            {
                return;
            }

            // If the index changes, the change handlers run and write the same speed straight back
            // to the manager; boxed enum items match by value.
            cbo_ACSpeed.SelectedItem = Meter.AcMeasurementSpeed;
            cbo_DCSpeed.SelectedItem = Meter.DCMeasurementSpeed;
        }

        private void cbo_ACSpeed_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (Meter == null)
            {
                return;
            }
            Meter.AcMeasurementSpeed = (ACMeasurementSpeed) cbo_ACSpeed.SelectedItem;
        }

        private void timer_Update_Tick(object sender, EventArgs e)
        {
            // Any failed read or cast is swallowed, so the labels keep their previous text.
            try
            {
                if (Meter == null)
                {
                    return;
                }

                // Units are read on every tick, so a new choice shows on the next refresh without
                // touching the manager.
                SignalLevel.LevelSpecification Units = (SignalLevel.LevelSpecification) cbo_Units.SelectedItem;

                SignalLevel Level;
                Frequency Freq;
                SignalLevel NotchedLevel;
                DCVoltage Voltage;
                DCCurrent Current, Unbalanced;

                // All six values are fetched by one GetMeasurements call before any label is
                // changed.
                Meter.GetMeasurements(out Level, out Freq, out NotchedLevel, out Voltage, out Current, out Unbalanced);

                // Only the two AC levels are converted to the selected units; frequency and the DC
                // values use their own ToString.
                lbl_Level.Text = Level.ToRepresentation(Units).ToString();
                lbl_Freq.Text = Freq.ToString();
                lbl_Notched.Text = NotchedLevel.ToRepresentation(Units).ToString();

                lbl_LineVoltage.Text = Voltage.ToString();
                lbl_LoopCurrent.Text = Current.ToString();
                lbl_Unbalanced.Text = Unbalanced.ToString();
            }
            catch
            {
            }
        }

        private void cbo_DCSpeed_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (Meter == null)
            {
                return;
            }
            Meter.DCMeasurementSpeed = (DCMeasurementSpeed)cbo_DCSpeed.SelectedItem;
        }
    }
}
