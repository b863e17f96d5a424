/*
 * A WinForms control that, while its timer runs, recomputes every 250 ms the generator level
 * needed to reach a desired tip-ring level at a chosen frequency. It uses the telephone
 * interface's AC source impedance and the selected termination, and shows the result beside the
 * meter's measured level. SetSupportObjects must supply the generator, meter and interface before
 * ticks do any work. The Generate button sends the last Result a tick stored.
 */
using System;
using System.Windows.Forms;
using Obtaza.cyneLin;

namespace Obtaza.Controls
{
   public class TerminatedLevels : UserControl
   {
      private System.ComponentModel.IContainer components = null;
      private Timer timer_update;
      private SignalLevelCtrl level_Desired;
      private Label label1;
      private Label label2;
      private Label label3;
      private Label lbl_GeneratorSourceZ;
      private ComboBox cbo_TerminationZ;
      private RadioButton rb_ComplexZ;
      private RadioButton rb_Resistive;
      private TextBox txt_Resistance;
      private Label label4;
      private GroupBox groupBox1;
      private FrequencyCtrl freq_Desired;
      private Label lbl_GeneratorLevel;
      private Label label6;
      private Button btn_Generate;
      private Label lbl_MeasuredSignal;
      private Label label7;
      private Label lbl_DesiredSignal;
      private Label label5;

      public TerminatedLevels()
      {
         InitializeComponent();
         // The update timer is switched on and off to match Enabled each time it changes, so
         // calculation and meter polling happen only while the control is enabled.
         EnabledChanged += new EventHandler(TerminatedLevels_EnabledChanged);
         cbo_TerminationZ.Items.Clear();
         // Index 0 is a plain string, not an Impedance, so the `as` cast in the tick yields a null
         // Zloop for this entry.
         cbo_TerminationZ.Items.Add("Nothing (open Circuit)");
         cbo_TerminationZ.Items.Add(Impedance.Resistive_600);
         cbo_TerminationZ.Items.Add(Impedance.Resistive_900);
         cbo_TerminationZ.Items.Add(Impedance.TBR_21);
         cbo_TerminationZ.Items.Add(Impedance.German_ZR);
         // Starts on the 600 Ω resistive entry.
         cbo_TerminationZ.SelectedIndex = 1;
      }

      public void SetSupportObjects(ToneGenerator Gen, ISignalMeter Meter, ITelephoneInterface TelInt)
      {
         this.Gen = Gen;
         this.Meter = Meter;
         this.TelInt = TelInt;
      }

      void TerminatedLevels_EnabledChanged(object sender, EventArgs e)
      {
         timer_update.Enabled = Enabled;
      }

      /// <summary>
      /// Holds the level from the latest tick that reached the calculation; btn_Generate sends this
      /// value.
      /// </summary>
      SignalLevel Result = SignalLevel.InVrms(0);
      ToneGenerator Gen = null;
      ISignalMeter Meter = null;
      ITelephoneInterface TelInt = null;

      private void timer_update_Tick(object sender, EventArgs e)
      {
         try
         {

            // Until all three support objects are set, ticks return early and the labels keep
            // their text.
            if (TelInt == null || Gen == null || Meter == null)
               return;
            Impedance Zloop = null;
            Impedance Zsource = TelInt.ACImpedance;
            lbl_GeneratorSourceZ.Text = Zsource.ToString();
            if (rb_ComplexZ.Checked)
               Zloop = cbo_TerminationZ.SelectedItem as Impedance;
            else
            {
               double R;
               // Non-numeric, zero or negative text throws here, and the catch shows "?" for the
               // generator level while the other labels keep their earlier text.
               if (!double.TryParse(txt_Resistance.Text, out R) || R <= 0)
                  throw new Exception("Invalid resistance");
               Zloop = ResistiveImpedance.InOhms(R);
            }
            this.Result = SignalLevel.CalculateGeneratorLevel(level_Desired.Level, freq_Desired.Freq, Zsource, Zloop);
            // Converts the result to the desired level's representation, so the calculated and
            // desired levels appear in the same form.
            Result = Result.ToRepresentation(level_Desired.Level.Specification);
            lbl_GeneratorLevel.Text = Result.ToString();
            this.lbl_DesiredSignal.Text =
                  level_Desired.Level.ToString()
                  + " @ "
                  + freq_Desired.Freq.ToString();
            SignalLevel Lvl;
            Frequency Freq;
            Meter.GetMeasurements(out Lvl, out Freq);
            this.lbl_MeasuredSignal.Text =
                  Lvl.ToRepresentation(level_Desired.Level.Specification).ToString()
                  + " @ "
                  + Freq.ToString();
         }
         catch
         {
            lbl_GeneratorLevel.Text = "?";
         }
      }

      private void btn_Generate_Click(object sender, EventArgs e)
      {
         try
         {
            // Stops any running tone before starting the new one.
            Gen.StopGenerator();
            Gen.Generate(new Tone(Result, freq_Desired.Freq), Phase.InDegrees(0));
         }
         catch (Exception ex)
         {
            MessageBox.Show(ex.Message);
         }
      }

      protected override void Dispose(bool disposing)
      {
         if (disposing && (components != null))
         {
            components.Dispose();
         }
         base.Dispose(disposing);
      }

      private void InitializeComponent()
      {
         this.components = new System.ComponentModel.Container();
         this.timer_update = new System.Windows.Forms.Timer(this.components);
         this.label1 = new System.Windows.Forms.Label();
         this.label2 = new System.Windows.Forms.Label();
         this.label3 = new System.Windows.Forms.Label();
         this.lbl_GeneratorSourceZ = new System.Windows.Forms.Label();
         this.cbo_TerminationZ = new System.Windows.Forms.ComboBox();
         this.rb_ComplexZ = new System.Windows.Forms.RadioButton();
         this.rb_Resistive = new System.Windows.Forms.RadioButton();
         this.txt_Resistance = new System.Windows.Forms.TextBox();
         this.label4 = new System.Windows.Forms.Label();
         this.groupBox1 = new System.Windows.Forms.GroupBox();
         this.btn_Generate = new System.Windows.Forms.Button();
         this.lbl_MeasuredSignal = new System.Windows.Forms.Label();
         this.label7 = new System.Windows.Forms.Label();
         this.lbl_DesiredSignal = new System.Windows.Forms.Label();
         this.label5 = new System.Windows.Forms.Label();
         this.lbl_GeneratorLevel = new System.Windows.Forms.Label();
         this.label6 = new System.Windows.Forms.Label();
         this.freq_Desired = new FrequencyCtrl();
         this.level_Desired = new SignalLevelCtrl();
         this.groupBox1.SuspendLayout();
         this.SuspendLayout();
         // 
         // timer_update
         // 
         this.timer_update.Interval = 250;
         this.timer_update.Tick += new System.EventHandler(this.timer_update_Tick);
         // 
         // label1
         // 
         this.label1.AutoSize = true;
         this.label1.Location = new System.Drawing.Point(27, 33);
         this.label1.Name = "label1";
         this.label1.Size = new System.Drawing.Size(118, 13);
         this.label1.TabIndex = 1;
         this.label1.Text = "Desired Tip-Ring Signal";
         // 
         // label2
         // 
         this.label2.AutoSize = true;
         this.label2.Location = new System.Drawing.Point(31, 60);
         this.label2.Name = "label2";
         this.label2.Size = new System.Drawing.Size(114, 13);
         this.label2.TabIndex = 2;
         this.label2.Text = "AC Source Impedance";
         // 
         // label3
         // 
         this.label3.AutoSize = true;
         this.label3.Location = new System.Drawing.Point(64, 97);
         this.label3.Name = "label3";
         this.label3.Size = new System.Drawing.Size(62, 13);
         this.label3.TabIndex = 3;
         this.label3.Text = "Termination";
         // 
         // lbl_GeneratorSourceZ
         // 
         this.lbl_GeneratorSourceZ.AutoSize = true;
         this.lbl_GeneratorSourceZ.ForeColor = System.Drawing.Color.Blue;
         this.lbl_GeneratorSourceZ.Location = new System.Drawing.Point(151, 60);
         this.lbl_GeneratorSourceZ.Name = "lbl_GeneratorSourceZ";
         this.lbl_GeneratorSourceZ.Size = new System.Drawing.Size(53, 13);
         this.lbl_GeneratorSourceZ.TabIndex = 4;
         this.lbl_GeneratorSourceZ.Text = "Unknown";
         // 
         // cbo_TerminationZ
         // 
         this.cbo_TerminationZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
         this.cbo_TerminationZ.FormattingEnabled = true;
         this.cbo_TerminationZ.Location = new System.Drawing.Point(174, 83);
         this.cbo_TerminationZ.Name = "cbo_TerminationZ";
         this.cbo_TerminationZ.Size = new System.Drawing.Size(110, 21);
         this.cbo_TerminationZ.TabIndex = 5;
         // 
         // rb_ComplexZ
         // 
         this.rb_ComplexZ.AutoSize = true;
         this.rb_ComplexZ.Checked = true;
         this.rb_ComplexZ.Location = new System.Drawing.Point(154, 86);
         this.rb_ComplexZ.Name = "rb_ComplexZ";
         this.rb_ComplexZ.Size = new System.Drawing.Size(14, 13);
         this.rb_ComplexZ.TabIndex = 6;
         this.rb_ComplexZ.TabStop = true;
         this.rb_ComplexZ.UseVisualStyleBackColor = true;
         // 
         // rb_Resistive
         // 
         this.rb_Resistive.AutoSize = true;
         this.rb_Resistive.Location = new System.Drawing.Point(154, 113);
         this.rb_Resistive.Name = "rb_Resistive";
         this.rb_Resistive.Size = new System.Drawing.Size(14, 13);
         this.rb_Resistive.TabIndex = 7;
         this.rb_Resistive.UseVisualStyleBackColor = true;
         // 
         // txt_Resistance
         // 
         this.txt_Resistance.Location = new System.Drawing.Point(174, 110);
         this.txt_Resistance.Name = "txt_Resistance";
         this.txt_Resistance.Size = new System.Drawing.Size(50, 20);
         this.txt_Resistance.TabIndex = 8;
         this.txt_Resistance.Text = "600";
         this.txt_Resistance.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
         // 
         // label4
         // 
         this.label4.AutoSize = true;
         this.label4.Location = new System.Drawing.Point(230, 113);
         this.label4.Name = "label4";
         this.label4.Size = new System.Drawing.Size(16, 13);
         this.label4.TabIndex = 9;
         this.label4.Text = "Ω";
         // 
         // groupBox1
         // 
         this.groupBox1.Controls.Add(this.btn_Generate);
         this.groupBox1.Controls.Add(this.lbl_MeasuredSignal);
         this.groupBox1.Controls.Add(this.label7);
         this.groupBox1.Controls.Add(this.lbl_DesiredSignal);
         this.groupBox1.Controls.Add(this.label5);
         this.groupBox1.Controls.Add(this.lbl_GeneratorLevel);
         this.groupBox1.Controls.Add(this.label6);
         this.groupBox1.Controls.Add(this.freq_Desired);
         this.groupBox1.Controls.Add(this.cbo_TerminationZ);
         this.groupBox1.Controls.Add(this.label4);
         this.groupBox1.Controls.Add(this.level_Desired);
         this.groupBox1.Controls.Add(this.txt_Resistance);
         this.groupBox1.Controls.Add(this.label1);
         this.groupBox1.Controls.Add(this.rb_Resistive);
         this.groupBox1.Controls.Add(this.label2);
         this.groupBox1.Controls.Add(this.rb_ComplexZ);
         this.groupBox1.Controls.Add(this.label3);
         this.groupBox1.Controls.Add(this.lbl_GeneratorSourceZ);
         this.groupBox1.Location = new System.Drawing.Point(15, 12);
         this.groupBox1.Name = "groupBox1";
         this.groupBox1.Size = new System.Drawing.Size(369, 233);
         this.groupBox1.TabIndex = 10;
         this.groupBox1.TabStop = false;
         this.groupBox1.Text = "Generator Level Calculations";
         // 
         // btn_Generate
         // 
         this.btn_Generate.Location = new System.Drawing.Point(243, 141);
         this.btn_Generate.Name = "btn_Generate";
         this.btn_Generate.Size = new System.Drawing.Size(78, 24);
         this.btn_Generate.TabIndex = 18;
         this.btn_Generate.Text = "Generate";
         this.btn_Generate.UseVisualStyleBackColor = true;
         this.btn_Generate.Click += new System.EventHandler(this.btn_Generate_Click);
         // 
         // lbl_MeasuredSignal
         // 
         this.lbl_MeasuredSignal.AutoSize = true;
         this.lbl_MeasuredSignal.ForeColor = System.Drawing.Color.Blue;
         this.lbl_MeasuredSignal.Location = new System.Drawing.Point(175, 205);
         this.lbl_MeasuredSignal.Name = "lbl_MeasuredSignal";
         this.lbl_MeasuredSignal.Size = new System.Drawing.Size(53, 13);
         this.lbl_MeasuredSignal.TabIndex = 17;
         this.lbl_MeasuredSignal.Text = "Unknown";
         // 
         // label7
         // 
         this.label7.AutoSize = true;
         this.label7.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
         this.label7.Location = new System.Drawing.Point(50, 205);
         this.label7.Name = "label7";
         this.label7.Size = new System.Drawing.Size(125, 13);
         this.label7.TabIndex = 16;
         this.label7.Text = "Measured Line Level";
         // 
         // lbl_DesiredSignal
         // 
         this.lbl_DesiredSignal.AutoSize = true;
         this.lbl_DesiredSignal.ForeColor = System.Drawing.Color.Blue;
         this.lbl_DesiredSignal.Location = new System.Drawing.Point(175, 176);
         this.lbl_DesiredSignal.Name = "lbl_DesiredSignal";
         this.lbl_DesiredSignal.Size = new System.Drawing.Size(53, 13);
         this.lbl_DesiredSignal.TabIndex = 15;
         this.lbl_DesiredSignal.Text = "Unknown";
         // 
         // label5
         // 
         this.label5.AutoSize = true;
         this.label5.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
         this.label5.Location = new System.Drawing.Point(62, 176);
         this.label5.Name = "label5";
         this.label5.Size = new System.Drawing.Size(113, 13);
         this.label5.TabIndex = 14;
         this.label5.Text = "Desired Line Level";
         // 
         // lbl_GeneratorLevel
         // 
         this.lbl_GeneratorLevel.AutoSize = true;
         this.lbl_GeneratorLevel.ForeColor = System.Drawing.Color.Blue;
         this.lbl_GeneratorLevel.Location = new System.Drawing.Point(175, 147);
         this.lbl_GeneratorLevel.Name = "lbl_GeneratorLevel";
         this.lbl_GeneratorLevel.Size = new System.Drawing.Size(53, 13);
         this.lbl_GeneratorLevel.TabIndex = 13;
         this.lbl_GeneratorLevel.Text = "Unknown";
         // 
         // label6
         // 
         this.label6.AutoSize = true;
         this.label6.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
         this.label6.Location = new System.Drawing.Point(16, 147);
         this.label6.Name = "label6";
         this.label6.Size = new System.Drawing.Size(159, 13);
         this.label6.TabIndex = 12;
         this.label6.Text = "Calcuated Generator Level";
         // 
         // freq_Desired
         // 
         this.freq_Desired.Location = new System.Drawing.Point(266, 30);
         this.freq_Desired.Name = "freq_Desired";
         this.freq_Desired.Size = new System.Drawing.Size(75, 23);
         this.freq_Desired.TabIndex = 11;
         // 
         // level_Desired
         // 
         this.level_Desired.Location = new System.Drawing.Point(151, 30);
         this.level_Desired.Name = "level_Desired";
         this.level_Desired.Size = new System.Drawing.Size(109, 21);
         this.level_Desired.TabIndex = 0;
         // 
         // TerminatedLevels
         // 
         this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.Controls.Add(this.groupBox1);
         this.Name = "TerminatedLevels";
         this.Size = new System.Drawing.Size(429, 269);
         this.groupBox1.ResumeLayout(false);
         this.groupBox1.PerformLayout();
         this.ResumeLayout(false);
      }
   }
}
