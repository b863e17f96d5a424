/*
 * A WinForms panel that edits and drives a MeteringPulseGenerator. The level, frequency and
 * duration inputs are combined into a new MeteringPulse, which is assigned to the generator
 * whenever any of them changes. The interval field is applied to the generator on its own. The
 * Generate, Stop and Reset buttons send commands and then reload every field from the generator.
 * While the control is enabled, a 500 ms timer rewrites the group box title with the generator's
 * state. The generator arrives through SetGenerator after construction, and the button handlers
 * assume it has been set.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Obtaza;
using Obtaza.cyneLin;

namespace Obtaza.Controls
{
    public partial class MeterPulseGen : UserControl
    {
        /// <summary>
        /// Stays null until SetGenerator is called. The edit and timer handlers return early while
        /// it is null.
        /// </summary>
        MeteringPulseGenerator Gen;

        public MeterPulseGen()
        {
            // This must run first, because the text boxes and sub-controls subscribed below are
            // created here, along with the button and timer wiring.
            InitializeComponent();

            this.EnabledChanged += new EventHandler(MeterPulseGenCtrl_EnabledChanged);

            // Neither Validating handler sets e.Cancel, so focus always moves on, even when the
            // text is rejected.
            txt_Interval.Validating += new CancelEventHandler(txt_Interval_Validating);
            txt_Interval.KeyUp += new KeyEventHandler(txt_Interval_KeyUp);

            // A level or frequency change sends the whole pulse again. An invalid duration text
            // therefore blocks those changes too and shows the duration error.
            level_Pulse.SignalLevelChanged += new EventHandler(UpdateSignalSpecification);
            freq_Pulse.FrequencyChanged += new EventHandler(UpdateSignalSpecification);
                
            txt_Duration.Validating += new CancelEventHandler(txt_Duration_Validating);
            txt_Duration.KeyUp += new KeyEventHandler(txt_Duration_KeyUp);
        }
        
        /// <summary>
        /// Pass a non-null generator, because RefreshControls reads its signal and interval
        /// straight away to fill the input fields.
        /// </summary>
        public void SetGenerator(MeteringPulseGenerator Gen)
        {
            // The field is assigned before RefreshControls because RefreshControls reads it.
            this.Gen = Gen;
            RefreshControls();
        }

        private void txt_Duration_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Return) return;
            // Enter applies the duration at once. Validating also applies it when focus leaves the
            // field.
            UpdateSignalSpecification(null, EventArgs.Empty);
        }

        private void txt_Duration_Validating(object sender, CancelEventArgs e)
        {
            UpdateSignalSpecification(null, EventArgs.Empty);
        }

        /// <summary>
        /// This is shared by the level and frequency change events and both duration handlers, and
        /// it ignores sender and e. If ParseSignal throws, the assignment never happens, so the
        /// generator keeps its previous signal.
        /// </summary>
        private void UpdateSignalSpecification(object sender, EventArgs e)
        {
            try
            {
                if (Gen == null) return;
                // Each call builds a new pulse from all three inputs rather than changing one
                // property.
                Gen.Signal = ParseSignal();
            }
            catch (Exception ex) { MessageBox.Show(ex.Message); }
        }

        #region Update interval

        private void txt_Interval_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Return) return;
            UpdateInterval();
        }

        private void txt_Interval_Validating(object sender, CancelEventArgs e)
        {
            UpdateInterval();
        }

        /// <summary>
        /// If the text is rejected, Gen.Interval keeps its old value, and the field still shows the
        /// rejected text until the next RefreshControls.
        /// </summary>
        private void UpdateInterval()
        {
            try
            {
                if (Gen == null) return;
                Gen.Interval = ParseInterval();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// This is also called from btn_Generate_Click. The designer default "30" yields
        /// TimeInterval.InSeconds(30).
        /// </summary>
        private TimeInterval ParseInterval()
        {
            double val = 0.0;
            // Zero, negative and non-numeric text are rejected. Parsing uses the current culture,
            // so "0.5" gives a half-second interval where '.' is the decimal separator.
            if (!double.TryParse(txt_Interval.Text, out val) || val <= 0.0)
                throw new Exception("Invalid interval value");

            return TimeInterval.InSeconds(val);
        }

        #endregion

        private void MeterPulseGenCtrl_EnabledChanged(object sender, EventArgs e)
        {
            // The status timer runs only while the panel is enabled, so a disabled panel keeps its
            // last title.
            timer_Update.Enabled = this.Enabled;
        }

        /// <summary>
        /// Only the duration, interval, level and frequency inputs are overwritten. txt_Count and
        /// the mode radio buttons are left as the user set them.
        /// </summary>
        void RefreshControls()
        {
            MeteringPulse Sig = Gen.Signal;

            level_Pulse.Level = Sig.Level;
            freq_Pulse.Freq = Sig.Frequency;
            // Shown in milliseconds to match the unit ParseSignal reads back.
            txt_Duration.Text = Sig.Duration.ValueInMilliseconds.ToString();

            txt_Interval.Text = Gen.Interval.Value.ToString();
        }

        
        private void timer_Update_Tick(object sender, EventArgs e)
        {
            // Errors during a 500 ms tick are dropped so the timer never raises dialogs. When the
            // generator is idle, the title falls back to the plain name.
            try
            {
                // A null generator leaves the title exactly as it was.
                if (Gen == null) return;

                string txt = "Metering Pulse Generator ";

                if (Gen.IsActive)
                {
                    // The remaining count is shown only in finite mode. For example, a Count of 5
                    // appends "(active, 5 remaining)".
                    if (Gen.IsGeneratingIndefinitely)
                    {
                        txt += " (active indefinitely)";
                    }
                    else
                    {
                        txt += " (active, " + Gen.Count.ToString() + " remaining)";
                    }
                }

                gb_Generator.Text = txt;
            }
            catch { }

        }

        /// <summary>
        /// This checks the duration the same way ParseInterval checks the interval. For example,
        /// "100" becomes TimeInterval.InMilliseconds(100), paired with the current level and
        /// frequency read from the sub-controls.
        /// </summary>
        private MeteringPulse ParseSignal()
        {
            double DurationInMillisec = 0.0;
            if (!double.TryParse(txt_Duration.Text, out DurationInMillisec) || DurationInMillisec <= 0.0)
                throw new Exception("Invalid duration specified");

            return new MeteringPulse(level_Pulse.Level, freq_Pulse.Freq, TimeInterval.InMilliseconds(DurationInMillisec));

        }

        #region Generator commands

        /// <summary>
        /// In finite mode the count is checked before either ParseSignal or ParseInterval runs, so
        /// a bad count is reported first.
        /// </summary>
        private void btn_Generate_Click(object sender, EventArgs e)
        {
            try
            {
                // In indefinite mode the count box is ignored and never parsed. Arguments are
                // evaluated left to right, so a bad duration is reported before a bad interval.
                if (rb_Infinite.Checked)
                {
                    Gen.Generate(ParseSignal(), ParseInterval());
                }
                else
                {
                    int val = 0;
                    // int.TryParse rejects decimal text, so "2.5" fails, as do "0" and negative
                    // values. The default "100" requests 100 pulses.
                    if (!int.TryParse(txt_Count.Text, out val) || val <= 0)
                        throw new Exception("Invalid count value specified");

                    Gen.Generate(ParseSignal(), ParseInterval(), val);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            finally
            {
                // Runs on failure too, so the fields show what the generator actually holds and
                // rejected text is replaced.
                RefreshControls();
            }
        }

        /// <summary>
        /// The title is not updated here. The next timer tick picks up the stopped state.
        /// </summary>
        private void btn_Stop_Click(object sender, EventArgs e)
        {
            try
            {
                Gen.StopGenerator();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            finally
            {
                RefreshControls();
            }
        }

        /// <summary>
        /// The finally block's RefreshControls is what loads the generator's defaults back into the
        /// fields.
        /// </summary>
        private void btn_Reset_Click(object sender, EventArgs e)
        {
            try
            {
                Gen.ResetToDefaults();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            finally
            {
                RefreshControls();
            }
        }

        #endregion

        #region Designer code

        /// <summary>
        /// components owns timer_Update, because the timer was created with this.components, so
        /// disposing it also releases the timer.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }




        /// <summary>
        /// The finite mode is checked initially, and the defaults are 100 pulses, a 30 s interval
        /// and a 100 ms duration. The timer is created disabled, and only
        /// MeterPulseGenCtrl_EnabledChanged sets its Enabled.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.label7 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.gb_Generator = new System.Windows.Forms.GroupBox();
            this.btn_Reset = new System.Windows.Forms.Button();
            this.btn_Stop = new System.Windows.Forms.Button();
            this.rb_Infinite = new System.Windows.Forms.RadioButton();
            this.rb_Finite = new System.Windows.Forms.RadioButton();
            this.label5 = new System.Windows.Forms.Label();
            this.txt_Count = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.txt_Interval = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.btn_Generate = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.txt_Duration = new System.Windows.Forms.TextBox();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.level_Pulse = new SignalLevelCtrl();
            this.freq_Pulse = new FrequencyCtrl();
            this.gb_Generator.SuspendLayout();
            this.SuspendLayout();
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(16, 46);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(57, 13);
            this.label7.TabIndex = 32;
            this.label7.Text = "Frequency";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(36, 22);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(33, 13);
            this.label6.TabIndex = 31;
            this.label6.Text = "Level";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(22, 71);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(47, 13);
            this.label1.TabIndex = 35;
            this.label1.Text = "Duration";
            // 
            // gb_Generator
            // 
            this.gb_Generator.Controls.Add(this.btn_Reset);
            this.gb_Generator.Controls.Add(this.btn_Stop);
            this.gb_Generator.Controls.Add(this.rb_Infinite);
            this.gb_Generator.Controls.Add(this.rb_Finite);
            this.gb_Generator.Controls.Add(this.label5);
            this.gb_Generator.Controls.Add(this.txt_Count);
            this.gb_Generator.Controls.Add(this.label3);
            this.gb_Generator.Controls.Add(this.txt_Interval);
            this.gb_Generator.Controls.Add(this.label4);
            this.gb_Generator.Controls.Add(this.btn_Generate);
            this.gb_Generator.Controls.Add(this.label2);
            this.gb_Generator.Controls.Add(this.txt_Duration);
            this.gb_Generator.Controls.Add(this.level_Pulse);
            this.gb_Generator.Controls.Add(this.label1);
            this.gb_Generator.Controls.Add(this.label6);
            this.gb_Generator.Controls.Add(this.freq_Pulse);
            this.gb_Generator.Controls.Add(this.label7);
            this.gb_Generator.Location = new System.Drawing.Point(3, 3);
            this.gb_Generator.Name = "gb_Generator";
            this.gb_Generator.Size = new System.Drawing.Size(453, 131);
            this.gb_Generator.TabIndex = 36;
            this.gb_Generator.TabStop = false;
            this.gb_Generator.Text = "Metering Pulse Generator";
            // 
            // btn_Reset
            // 
            this.btn_Reset.Location = new System.Drawing.Point(315, 91);
            this.btn_Reset.Name = "btn_Reset";
            this.btn_Reset.Size = new System.Drawing.Size(113, 23);
            this.btn_Reset.TabIndex = 48;
            this.btn_Reset.Text = "Reset to Defaults";
            this.btn_Reset.UseVisualStyleBackColor = true;
            this.btn_Reset.Click += new System.EventHandler(this.btn_Reset_Click);
            // 
            // btn_Stop
            // 
            this.btn_Stop.Location = new System.Drawing.Point(204, 91);
            this.btn_Stop.Name = "btn_Stop";
            this.btn_Stop.Size = new System.Drawing.Size(90, 23);
            this.btn_Stop.TabIndex = 47;
            this.btn_Stop.Text = "Stop";
            this.btn_Stop.UseVisualStyleBackColor = true;
            this.btn_Stop.Click += new System.EventHandler(this.btn_Stop_Click);
            // 
            // rb_Infinite
            // 
            this.rb_Infinite.AutoSize = true;
            this.rb_Infinite.Location = new System.Drawing.Point(303, 45);
            this.rb_Infinite.Name = "rb_Infinite";
            this.rb_Infinite.Size = new System.Drawing.Size(144, 17);
            this.rb_Infinite.TabIndex = 46;
            this.rb_Infinite.Text = "Indefinitely (until stopped)";
            this.rb_Infinite.UseVisualStyleBackColor = true;
            // 
            // rb_Finite
            // 
            this.rb_Finite.AutoSize = true;
            this.rb_Finite.Checked = true;
            this.rb_Finite.Location = new System.Drawing.Point(303, 22);
            this.rb_Finite.Name = "rb_Finite";
            this.rb_Finite.Size = new System.Drawing.Size(14, 13);
            this.rb_Finite.TabIndex = 45;
            this.rb_Finite.TabStop = true;
            this.rb_Finite.UseVisualStyleBackColor = true;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(391, 22);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(37, 13);
            this.label5.TabIndex = 44;
            this.label5.Text = "pulses";
            // 
            // txt_Count
            // 
            this.txt_Count.Location = new System.Drawing.Point(323, 19);
            this.txt_Count.Name = "txt_Count";
            this.txt_Count.Size = new System.Drawing.Size(62, 20);
            this.txt_Count.TabIndex = 43;
            this.txt_Count.Text = "100";
            this.txt_Count.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(136, 97);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(47, 13);
            this.label3.TabIndex = 41;
            this.label3.Text = "seconds";
            // 
            // txt_Interval
            // 
            this.txt_Interval.Location = new System.Drawing.Point(79, 94);
            this.txt_Interval.Name = "txt_Interval";
            this.txt_Interval.Size = new System.Drawing.Size(51, 20);
            this.txt_Interval.TabIndex = 40;
            this.txt_Interval.Text = "30";
            this.txt_Interval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(22, 97);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(42, 13);
            this.label4.TabIndex = 39;
            this.label4.Text = "Interval";
            // 
            // btn_Generate
            // 
            this.btn_Generate.Location = new System.Drawing.Point(204, 17);
            this.btn_Generate.Name = "btn_Generate";
            this.btn_Generate.Size = new System.Drawing.Size(90, 23);
            this.btn_Generate.TabIndex = 38;
            this.btn_Generate.Text = "Generate";
            this.btn_Generate.UseVisualStyleBackColor = true;
            this.btn_Generate.Click += new System.EventHandler(this.btn_Generate_Click);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(136, 71);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(63, 13);
            this.label2.TabIndex = 37;
            this.label2.Text = "milliseconds";
            // 
            // txt_Duration
            // 
            this.txt_Duration.Location = new System.Drawing.Point(79, 68);
            this.txt_Duration.Name = "txt_Duration";
            this.txt_Duration.Size = new System.Drawing.Size(51, 20);
            this.txt_Duration.TabIndex = 36;
            this.txt_Duration.Text = "100";
            this.txt_Duration.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 500;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // level_Pulse
            // 
            this.level_Pulse.Location = new System.Drawing.Point(79, 19);
            this.level_Pulse.Name = "level_Pulse";
            this.level_Pulse.Size = new System.Drawing.Size(106, 21);
            this.level_Pulse.TabIndex = 33;
            // 
            // freq_Pulse
            // 
            this.freq_Pulse.Location = new System.Drawing.Point(79, 42);
            this.freq_Pulse.Name = "freq_Pulse";
            this.freq_Pulse.Size = new System.Drawing.Size(73, 20);
            this.freq_Pulse.TabIndex = 34;
            // 
            // MeterPulseGenCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Generator);
            this.Name = "MeterPulseGenCtrl";
            this.Size = new System.Drawing.Size(476, 147);
            this.gb_Generator.ResumeLayout(false);
            this.gb_Generator.PerformLayout();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// This container receives timer_Update in InitializeComponent and is disposed in Dispose.
        /// </summary>
        private System.ComponentModel.IContainer components;

        #region Controls Declarations

        private FrequencyCtrl freq_Pulse;
        private SignalLevelCtrl level_Pulse;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label6;

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.GroupBox gb_Generator;
        private System.Windows.Forms.TextBox txt_Duration;
        private System.Windows.Forms.Label label2;

        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox txt_Interval;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Button btn_Generate;
        /// <summary>
        /// Both radio buttons share gb_Generator as their parent, so checking one unchecks the
        /// other. Only rb_Infinite.Checked is ever read.
        /// </summary>
        private System.Windows.Forms.RadioButton rb_Infinite;
        private System.Windows.Forms.RadioButton rb_Finite;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.TextBox txt_Count;
        private System.Windows.Forms.Button btn_Reset;
        private System.Windows.Forms.Button btn_Stop;
        private System.Windows.Forms.Timer timer_Update;


        #endregion


        #endregion

    }
}
