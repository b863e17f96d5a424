/*
 * A Windows Forms control that shows a telephone line state as an image and label, plus an AC
 * level at a frequency and a DC voltage at a loop current. The constructor fills the units list
 * from LevelSpecification and hooks EnabledChanged. Enabling the control runs the timer, whose
 * Tick handler derived controls override to push values through UpdateLineState and
 * UpdateBasicMeasurements. The chosen unit is read only when measurements are formatted, so a new
 * selection appears at the next update.
 */
using Obtaza.Properties;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Obtaza.Controls
{
    /// <summary>
    /// Shows the telephone line state and basic meter readings. Derived controls override
    /// timer_Update_Tick and feed values through the protected Update methods.
    /// </summary>
    public class StatusCtrl : UserControl
    {
        /// <summary>
        /// Created inside components with no Interval set. It starts disabled, so it ticks only
        /// after EnabledChanged reports the control enabled.
        /// </summary>
        protected System.Windows.Forms.Timer timer_Update;

        public StatusCtrl()
        {
            InitializeComponent();
            // Clearing first leaves the list holding exactly the enum's members, ordered by value
            // as Enum.GetValues returns them.
            cbo_Units.Items.Clear();
            foreach (cyneLin.SignalLevel.LevelSpecification LevelSpec in Enum.GetValues(typeof(cyneLin.SignalLevel.LevelSpecification)))
            {
                cbo_Units.Items.Add(LevelSpec);
            }
            // A selection is required before the first update, because UpdateBasicMeasurements
            // casts SelectedItem to LevelSpecification.
            cbo_Units.SelectedIndex = 0;
            // Subscribed after InitializeComponent, so setting up the controls raises no reset.
            this.EnabledChanged += new EventHandler(StatusCtrl_EnabledChanged);
        }

        private void StatusCtrl_EnabledChanged(object sender, EventArgs e)
        {
            // The update timer runs only while the control is enabled. Disabling also resets the
            // display to disconnected with all readings at zero.
            timer_Update.Enabled = this.Enabled;
            if (!this.Enabled)
            {
                this.UpdateLineState(cyneLin.Telephone_Line_State.Disconnected, false);
                // Zero readings give the same text the designer sets at start, such as "0 Vrms @ 0
                // Hz".
                this.UpdateBasicMeasurements(cyneLin.SignalLevel.InVrms(0), cyneLin.Frequency.InHz(0), cyneLin.DCVoltage.InVolts(0), cyneLin.DCCurrent.InAmps(0));                    
            }
        }

        /// <summary>
        /// Empty here, so the base control only changes its display when enabled state changes;
        /// derived controls poll real values.
        /// </summary>
        protected virtual void timer_Update_Tick(object sender, EventArgs e)
        {

        }

        protected void UpdateBasicMeasurements(cyneLin.SignalLevel level, cyneLin.Frequency Freq,
                                             cyneLin.DCVoltage Voltage, cyneLin.DCCurrent LoopCurrent)
        {
            // The level is converted to the unit picked in cbo_Units before it is formatted. With
            // no selection, the cast would fail.
            lbl_AC.Text = level.ToRepresentation((cyneLin.SignalLevel.LevelSpecification)cbo_Units.SelectedItem).ToString() +
                          " @ " + Freq.ToString();
            // Formatted as voltage, then loop current, as in the designer's "0 V @ 0 mA".
            lbl_DC.Text = Voltage.ToString() + " @ " + LoopCurrent.ToString();
        }

        protected void UpdateLineState(cyneLin.Telephone_Line_State State, bool IsRinging)
        {
            // Ringing overrides State: the image and label ignore State until ringing stops.
            if (IsRinging)
            {
                pic_LineState.Image = Resources.Tel_Ringing;
                // The fixed text replaces the state name, so the label shows no line state while
                // ringing.
                lbl_LineState.Text = "Ringing";                
            }
            else
            {
                switch (State)
                {
                    case cyneLin.Telephone_Line_State.Disconnected:
                        pic_LineState.Image = Resources.Tel_Disconnect;
                        break;
                    case cyneLin.Telephone_Line_State.In_Use:
                        pic_LineState.Image = Resources.Tel_LineInUse;
                        break;
                    case cyneLin.Telephone_Line_State.Off_Hook:
                        pic_LineState.Image = Resources.Tel_OffHook;
                        break;
                    case cyneLin.Telephone_Line_State.On_Hook:
                        pic_LineState.Image = Resources.Tel_OnHook;
                        break;
                    // An unlisted state keeps the previous image, but the label below still shows
                    // its name.
                    default:
                        break;
                }
                // Underscores in the member name become spaces, so a name like Off_Hook would read
                // "Off Hook".
                lbl_LineState.Text = State.ToString().Replace('_',' ');
            }    
        }

        protected override void Dispose(bool disposing)
        {
            // The components container owns timer_Update, so disposing it stops the timer along
            // with the control.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


        #region Component Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lbl_AC;
        private System.Windows.Forms.Label lbl_DC;
        /// <summary>
        /// The DropDownList style lets the user pick only from the listed enum members. This keeps
        /// the SelectedItem cast in UpdateBasicMeasurements valid.
        /// </summary>
        private System.Windows.Forms.ComboBox cbo_Units;
        private System.Windows.Forms.PictureBox pic_LineState;
        private System.Windows.Forms.Label lbl_LineState;

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lbl_AC = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.lbl_DC = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.cbo_Units = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.pic_LineState = new System.Windows.Forms.PictureBox();
            this.lbl_LineState = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pic_LineState)).BeginInit();
            this.SuspendLayout();
            // 
            // lbl_AC
            // 
            this.lbl_AC.AutoSize = true;
            this.lbl_AC.ForeColor = System.Drawing.Color.Blue;
            this.lbl_AC.Location = new System.Drawing.Point(137, 38);
            this.lbl_AC.Name = "lbl_AC";
            this.lbl_AC.Size = new System.Drawing.Size(78, 13);
            this.lbl_AC.TabIndex = 11;
            this.lbl_AC.Text = "0 Vrms @ 0 Hz";
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(88, 38);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(34, 13);
            this.label9.TabIndex = 10;
            this.label9.Text = "Meter";
            // 
            // lbl_DC
            // 
            this.lbl_DC.AutoSize = true;
            this.lbl_DC.ForeColor = System.Drawing.Color.Blue;
            this.lbl_DC.Location = new System.Drawing.Point(137, 60);
            this.lbl_DC.Name = "lbl_DC";
            this.lbl_DC.Size = new System.Drawing.Size(64, 13);
            this.lbl_DC.TabIndex = 13;
            this.lbl_DC.Text = "0 V @ 0 mA";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(88, 60);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(43, 13);
            this.label2.TabIndex = 12;
            this.label2.Text = "Tel. Int.";
            // 
            // timer_Update
            // 
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // cbo_Units
            // 
            this.cbo_Units.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Units.FormattingEnabled = true;
            this.cbo_Units.Location = new System.Drawing.Point(140, 10);
            this.cbo_Units.Name = "cbo_Units";
            this.cbo_Units.Size = new System.Drawing.Size(75, 21);
            this.cbo_Units.TabIndex = 14;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(91, 13);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(31, 13);
            this.label1.TabIndex = 15;
            this.label1.Text = "Units";
            // 
            // pic_LineState
            // 
            this.pic_LineState.Image = global::Obtaza.Properties.Resources.Tel_Disconnect;
            this.pic_LineState.Location = new System.Drawing.Point(14, 10);
            this.pic_LineState.Name = "pic_LineState";
            this.pic_LineState.Size = new System.Drawing.Size(54, 38);
            this.pic_LineState.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.pic_LineState.TabIndex = 16;
            this.pic_LineState.TabStop = false;
            // 
            // lbl_LineState
            // 
            this.lbl_LineState.AutoSize = true;
            this.lbl_LineState.Location = new System.Drawing.Point(11, 57);
            this.lbl_LineState.Name = "lbl_LineState";
            this.lbl_LineState.Size = new System.Drawing.Size(61, 13);
            this.lbl_LineState.TabIndex = 17;
            this.lbl_LineState.Text = "Disconnect";
            // 
            // StatusCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lbl_LineState);
            this.Controls.Add(this.pic_LineState);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.cbo_Units);
            this.Controls.Add(this.lbl_DC);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.lbl_AC);
            this.Controls.Add(this.label9);
            this.Name = "StatusCtrl";
            this.Size = new System.Drawing.Size(504, 86);
            ((System.ComponentModel.ISupportInitialize)(this.pic_LineState)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
