/*
 * A WinForms panel that reads a ringing level, frequency, DC bias and waveshape from its boxes and
 * passes them to a RingingGenerator to start, update, stop or reset it. SetGenerator stores the
 * generator, copies its current values into the boxes, and starts a timer whose ticks rewrite the
 * group box caption to show whether the generator is active. Start and Update both build their
 * settings through GetUserRingingSettings. Start also passes the chosen cadence when one is
 * selected. Any exception from a button action is shown in a message box rather than raised.
 */
using System;
using System.Windows.Forms;
using Obtaza.cyneLin;

namespace Obtaza.Controls
{
   /// <summary>
   /// Panel that edits the settings of a RingingGenerator and starts, updates, stops or resets it.
   /// Every button handler assumes SetGenerator has been called first.
   /// </summary>
   public class RingingCtrl : UserControl
   {
      /// <summary>
      /// Null until SetGenerator runs. RefreshControls and UpdateStatus return early while it is
      /// null, but the button handlers call it directly, so a click before then throws and is
      /// reported in a message box.
      /// </summary>
      RingingGenerator Gen = null;

      private System.ComponentModel.IContainer components = null;
      private Button btn_UpdateRinging;
      private ComboBox cbo_Waveshape;
      private Label label9;
      private Label label8;
      private TextBox txt_DC;
      private Label label7;
      private TextBox txt_Freq;
      private Label label6;
      private TextBox txt_Level;
      private ComboBox cbo_RingingPatterns;
      private Button btn_StopRinging;
      private Button btn_StartRinging;
      private Label label1;
      private Timer timer_Update;
      private GroupBox gb_Ringing;
      private Button btn_ResetToDefaults;
      
      public RingingCtrl()
      {
         InitializeComponent();
         // The "None" entry is a plain string, not an ISignalPattern, so choosing it makes the
         // start handler use the Generate overload without a pattern.
         cbo_RingingPatterns.Items.Clear();
         cbo_RingingPatterns.Items.Add("None");
         // TimeInterval values are built in seconds or milliseconds. Here a single 1 s interval is
         // given to the non-repeating Cadence type.
         cbo_RingingPatterns.Items.Add(new Cadence("Single 1 second ring", new TimeInterval[] { TimeInterval.InSeconds(1.0) }));
         cbo_RingingPatterns.Items.Add(new RepeatingCadence("Standard North American Ringing", new TimeInterval[] { TimeInterval.InSeconds(2.0), TimeInterval.InSeconds(4.0) }));
         // The four intervals add up to 0.5 + 0.5 + 0.5 + 3.5 = 5 s per cycle. The Standard
         // pattern above is 2 + 4 = 6 s.
         cbo_RingingPatterns.Items.Add(new RepeatingCadence("Double Ring", new TimeInterval[] { TimeInterval.InMilliseconds(500), TimeInterval.InMilliseconds(500), TimeInterval.InMilliseconds(500), TimeInterval.InSeconds(3.5) }));
         // Five 250 ms intervals plus 3 s give 4.25 s per cycle.
         cbo_RingingPatterns.Items.Add(new RepeatingCadence("Triple Ring", new TimeInterval[] { TimeInterval.InMilliseconds(250), TimeInterval.InMilliseconds(250), TimeInterval.InMilliseconds(250), TimeInterval.InMilliseconds(250), TimeInterval.InMilliseconds(250), TimeInterval.InSeconds(3.0) }));
         // Index 0 is "None", so no pattern is chosen until the user picks one.
         cbo_RingingPatterns.SelectedIndex = 0;
         // The items are enum values, so GetUserRingingSettings can cast SelectedItem straight
         // back to Waveshape. RefreshControls selects the entry equal to Gen.Shape. With nothing
         // selected, that cast throws and the handler shows the error.
         cbo_Waveshape.Items.Clear();
         cbo_Waveshape.Items.Add(Waveshape.Sinusoiodal);
         cbo_Waveshape.Items.Add(Waveshape.Triangular);
         cbo_Waveshape.Items.Add(Waveshape.Square);
         // Hooking EnabledChanged ties polling to the control's enabled state.
         EnabledChanged += new EventHandler(RingingCtrl_EnabledChanged);
      }

      private void RingingCtrl_EnabledChanged(object sender, EventArgs e)
      {
         // Re-enabling before SetGenerator starts ticks, but UpdateStatus does nothing while Gen
         // is null.
         timer_Update.Enabled = Enabled;
      }

      /// <summary>
      /// Fills the edit boxes from the generator before the first status poll. This also overrides
      /// the designer's 500 ms interval with 1000 ms.
      /// </summary>
      public void SetGenerator(RingingGenerator R)
      {
         Gen = R;
         RefreshControls();
         UpdateStatus();
         // The interval is set before Enabled so the first tick uses 1000 ms.
         timer_Update.Interval = 1000;
         timer_Update.Enabled = true;
      }

      /// <summary>
      /// Throws with a user-facing message on any unparsable box; the button handlers show that
      /// message in a dialog. TryParse uses the current culture, which matches the ToString calls
      /// in RefreshControls.
      /// </summary>
      private Ringing GetUserRingingSettings()
      {
         double ringlevel, ringfreq, dcbias;
         // The boxes are checked in order and the first failure stops the rest. For example, "abc"
         // in the level box throws "Invalid ringing level" even if the frequency box is also bad.
         if (!double.TryParse(txt_Level.Text, out ringlevel))
            throw new Exception("Invalid ringing level");
         if (!double.TryParse(txt_Freq.Text, out ringfreq))
            throw new Exception("Invalid ringing frequency");
         if (!double.TryParse(txt_DC.Text, out dcbias))
            throw new Exception("Invalid dc level");
         // The level is read as Vrms, the same unit RefreshControls writes into txt_Level.
         return new Ringing(
            SignalLevel.InVrms(ringlevel),
            Frequency.InHz(ringfreq),
            DCVoltage.InVolts(dcbias),
            (Waveshape) cbo_Waveshape.SelectedItem
         );
      }

      /// <summary>
      /// Shows the generator's current values. Failures are swallowed so a bad read leaves the
      /// boxes as they were.
      /// </summary>
      void RefreshControls()
      {
         try
         {
            if (Gen == null)
               return;
            txt_Freq.Text = Gen.Freq.Value.ToString();
            // ToVrms makes the box show the level in the unit GetUserRingingSettings parses it
            // back as.
            txt_Level.Text = Gen.Level.ToVrms().Value.ToString();
            txt_DC.Text = Gen.DC.Value.ToString();
            cbo_Waveshape.SelectedItem = Gen.Shape;
         }
         catch { }
      }

      /// <summary>
      /// Replaces the designer caption "Ring Generator" and is polled by the timer to show whether
      /// the generator is active.
      /// </summary>
      void UpdateStatus()
      {
         try
         {
            if (Gen == null)
               return;
            // IsActive is read on every tick, so the caption catches up within one interval after
            // a start or stop.
            if (Gen.IsActive)
               gb_Ringing.Text = "Ringing Generator (Active)";
            else
               gb_Ringing.Text = "Ringing Generator";
         }
         catch { }
      }

      private void btn_StartRinging_Click(object sender, EventArgs e)
      {
         try
         {
            // The cast gives null for the "None" string entry.
            ISignalPattern Pattern = cbo_RingingPatterns.SelectedItem as ISignalPattern;
            if (Pattern != null)
               Gen.Generate(GetUserRingingSettings(), Pattern);
            else
               Gen.Generate(GetUserRingingSettings());
         }
         catch (Exception ex)
         {
            MessageBox.Show(ex.Message);
         }
      }

      private void btn_UpdateRinging_Click(object sender, EventArgs e)
      {
         try
         {
            // Only the level, frequency, DC and shape are sent. The cadence box is not read here.
            Gen.Update(GetUserRingingSettings());
         }
         catch (Exception ex)
         {
            MessageBox.Show(ex.Message);
         }
      }

      private void btn_StopRinging_Click(object sender, EventArgs e)
      {
         try
         {
            Gen.StopGenerator();
         }
         catch (Exception ex)
         {
            MessageBox.Show(ex.Message);
         }
      }

      /// <summary>
      /// UpdateStatus already catches its own errors. This outer catch keeps a timer tick from ever
      /// raising.
      /// </summary>
      private void timer_Update_Tick(object sender, EventArgs e)
      {
         try
         {
            UpdateStatus();
         }
         catch
         {
         }
      }

      private void btn_ResetToDefaults_Click(object sender, EventArgs e)
      {
         try
         {
            // The boxes are refreshed only after a successful reset. If ResetToDefaults throws,
            // they keep their old text.
            Gen.ResetToDefaults();
            RefreshControls();
         }
         catch (Exception ex)
         {
            MessageBox.Show(ex.Message);
         }
      }

      /// <summary>
      /// The timer was created with the components container, so disposing that container also
      /// disposes the timer.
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
      /// Designer layout. Every field control is placed inside gb_Ringing, and the button and timer
      /// handlers are wired here.
      /// </summary>
      private void InitializeComponent()
      {
         this.components = new System.ComponentModel.Container();
         this.btn_UpdateRinging = new System.Windows.Forms.Button();
         this.cbo_Waveshape = new System.Windows.Forms.ComboBox();
         this.label9 = new System.Windows.Forms.Label();
         this.label8 = new System.Windows.Forms.Label();
         this.txt_DC = new System.Windows.Forms.TextBox();
         this.label7 = new System.Windows.Forms.Label();
         this.txt_Freq = new System.Windows.Forms.TextBox();
         this.label6 = new System.Windows.Forms.Label();
         this.txt_Level = new System.Windows.Forms.TextBox();
         this.cbo_RingingPatterns = new System.Windows.Forms.ComboBox();
         this.btn_StopRinging = new System.Windows.Forms.Button();
         this.btn_StartRinging = new System.Windows.Forms.Button();
         this.label1 = new System.Windows.Forms.Label();
         this.timer_Update = new System.Windows.Forms.Timer(this.components);
         this.gb_Ringing = new System.Windows.Forms.GroupBox();
         this.btn_ResetToDefaults = new System.Windows.Forms.Button();
         this.gb_Ringing.SuspendLayout();
         this.SuspendLayout();
         // 
         // btn_UpdateRinging
         // 
         this.btn_UpdateRinging.Location = new System.Drawing.Point(209, 51);
         this.btn_UpdateRinging.Name = "btn_UpdateRinging";
         this.btn_UpdateRinging.Size = new System.Drawing.Size(121, 25);
         this.btn_UpdateRinging.TabIndex = 29;
         this.btn_UpdateRinging.Text = "Update";
         this.btn_UpdateRinging.UseVisualStyleBackColor = true;
         this.btn_UpdateRinging.Click += new System.EventHandler(this.btn_UpdateRinging_Click);
         // 
         // cbo_Waveshape
         // 
         this.cbo_Waveshape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
         this.cbo_Waveshape.FormattingEnabled = true;
         this.cbo_Waveshape.Location = new System.Drawing.Point(86, 100);
         this.cbo_Waveshape.Name = "cbo_Waveshape";
         this.cbo_Waveshape.Size = new System.Drawing.Size(95, 21);
         this.cbo_Waveshape.TabIndex = 28;
         // 
         // label9
         // 
         this.label9.AutoSize = true;
         this.label9.Location = new System.Drawing.Point(37, 103);
         this.label9.Name = "label9";
         this.label9.Size = new System.Drawing.Size(38, 13);
         this.label9.TabIndex = 27;
         this.label9.Text = "Shape";
         // 
         // label8
         // 
         this.label8.AutoSize = true;
         this.label8.Location = new System.Drawing.Point(19, 77);
         this.label8.Name = "label8";
         this.label8.Size = new System.Drawing.Size(61, 13);
         this.label8.TabIndex = 26;
         this.label8.Text = "DC Bias (V)";
         // 
         // txt_DC
         // 
         this.txt_DC.AcceptsReturn = true;
         this.txt_DC.Location = new System.Drawing.Point(86, 74);
         this.txt_DC.Name = "txt_DC";
         this.txt_DC.Size = new System.Drawing.Size(95, 20);
         this.txt_DC.TabIndex = 25;
         // 
         // label7
         // 
         this.label7.AutoSize = true;
         this.label7.Location = new System.Drawing.Point(1, 51);
         this.label7.Name = "label7";
         this.label7.Size = new System.Drawing.Size(79, 13);
         this.label7.TabIndex = 24;
         this.label7.Text = "Frequency (Hz)";
         // 
         // txt_Freq
         // 
         this.txt_Freq.AcceptsReturn = true;
         this.txt_Freq.Location = new System.Drawing.Point(86, 48);
         this.txt_Freq.Name = "txt_Freq";
         this.txt_Freq.Size = new System.Drawing.Size(95, 20);
         this.txt_Freq.TabIndex = 23;
         // 
         // label6
         // 
         this.label6.AutoSize = true;
         this.label6.Location = new System.Drawing.Point(10, 25);
         this.label6.Name = "label6";
         this.label6.Size = new System.Drawing.Size(65, 13);
         this.label6.TabIndex = 22;
         this.label6.Text = "Level (Vrms)";
         // 
         // txt_Level
         // 
         this.txt_Level.AcceptsReturn = true;
         this.txt_Level.Location = new System.Drawing.Point(86, 22);
         this.txt_Level.Name = "txt_Level";
         this.txt_Level.Size = new System.Drawing.Size(95, 20);
         this.txt_Level.TabIndex = 21;
         // 
         // cbo_RingingPatterns
         // 
         this.cbo_RingingPatterns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
         this.cbo_RingingPatterns.FormattingEnabled = true;
         this.cbo_RingingPatterns.Location = new System.Drawing.Point(368, 21);
         this.cbo_RingingPatterns.Name = "cbo_RingingPatterns";
         this.cbo_RingingPatterns.Size = new System.Drawing.Size(186, 21);
         this.cbo_RingingPatterns.TabIndex = 32;
         // 
         // btn_StopRinging
         // 
         this.btn_StopRinging.Location = new System.Drawing.Point(209, 82);
         this.btn_StopRinging.Name = "btn_StopRinging";
         this.btn_StopRinging.Size = new System.Drawing.Size(121, 23);
         this.btn_StopRinging.TabIndex = 31;
         this.btn_StopRinging.Text = "Stop Generator";
         this.btn_StopRinging.UseVisualStyleBackColor = true;
         this.btn_StopRinging.Click += new System.EventHandler(this.btn_StopRinging_Click);
         // 
         // btn_StartRinging
         // 
         this.btn_StartRinging.Location = new System.Drawing.Point(209, 19);
         this.btn_StartRinging.Name = "btn_StartRinging";
         this.btn_StartRinging.Size = new System.Drawing.Size(121, 25);
         this.btn_StartRinging.TabIndex = 30;
         this.btn_StartRinging.Text = "Generate";
         this.btn_StartRinging.UseVisualStyleBackColor = true;
         this.btn_StartRinging.Click += new System.EventHandler(this.btn_StartRinging_Click);
         // 
         // label1
         // 
         this.label1.AutoSize = true;
         this.label1.Location = new System.Drawing.Point(336, 25);
         this.label1.Name = "label1";
         this.label1.Size = new System.Drawing.Size(26, 13);
         this.label1.TabIndex = 33;
         this.label1.Text = "with";
         // 
         // timer_Update
         // 
         this.timer_Update.Interval = 500;
         this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
         // 
         // gb_Ringing
         // 
         this.gb_Ringing.Controls.Add(this.btn_ResetToDefaults);
         this.gb_Ringing.Controls.Add(this.btn_StartRinging);
         this.gb_Ringing.Controls.Add(this.txt_Level);
         this.gb_Ringing.Controls.Add(this.label1);
         this.gb_Ringing.Controls.Add(this.label6);
         this.gb_Ringing.Controls.Add(this.cbo_RingingPatterns);
         this.gb_Ringing.Controls.Add(this.txt_Freq);
         this.gb_Ringing.Controls.Add(this.btn_StopRinging);
         this.gb_Ringing.Controls.Add(this.label7);
         this.gb_Ringing.Controls.Add(this.txt_DC);
         this.gb_Ringing.Controls.Add(this.btn_UpdateRinging);
         this.gb_Ringing.Controls.Add(this.label8);
         this.gb_Ringing.Controls.Add(this.cbo_Waveshape);
         this.gb_Ringing.Controls.Add(this.label9);
         this.gb_Ringing.Location = new System.Drawing.Point(3, 3);
         this.gb_Ringing.Name = "gb_Ringing";
         this.gb_Ringing.Size = new System.Drawing.Size(560, 133);
         this.gb_Ringing.TabIndex = 35;
         this.gb_Ringing.TabStop = false;
         this.gb_Ringing.Text = "Ring Generator";
         // 
         // btn_ResetToDefaults
         // 
         this.btn_ResetToDefaults.Location = new System.Drawing.Point(424, 93);
         this.btn_ResetToDefaults.Name = "btn_ResetToDefaults";
         this.btn_ResetToDefaults.Size = new System.Drawing.Size(121, 23);
         this.btn_ResetToDefaults.TabIndex = 34;
         this.btn_ResetToDefaults.Text = "Reset to Defaults";
         this.btn_ResetToDefaults.UseVisualStyleBackColor = true;
         this.btn_ResetToDefaults.Click += new System.EventHandler(this.btn_ResetToDefaults_Click);
         // 
         // RingingCtrl
         // 
         this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.Controls.Add(this.gb_Ringing);
         this.Name = "RingingCtrl";
         this.Size = new System.Drawing.Size(581, 237);
         this.gb_Ringing.ResumeLayout(false);
         this.gb_Ringing.PerformLayout();
         this.ResumeLayout(false);
      }
   }
}
