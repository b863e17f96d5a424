/*
 * Edits the taps of an echo generator and starts it. SetGenerator builds one row per tap, each
 * with a delay box, a gain box and an enable checkbox, then lays the rows out and fills them from
 * the generator. Generate parses each row into an Echo, or null when the row is unchecked, and
 * writes it back with SetEcho before calling Generate and reloading the rows. A 500 ms timer runs
 * only while the control is enabled and copies the generator's IsActive into a label. The button
 * handlers expect SetGenerator to have supplied a generator, and they show any exception in a
 * message box.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using Obtaza.cyneLin;

namespace Obtaza.Controls
{
	/// <summary>
	/// A control which allows the user to generate echoes
	/// </summary>
	public class EchoGen : System.Windows.Forms.UserControl
	{
		public EchoGen()
		{
			//
			// Required for Windows.Forms Class Composition Designer support
			//
			InitializeComponent();

			// Layout places the tap rows, so every PerformLayout call, including the one in
			// SetGenerator, puts them back under the column labels.
			this.Layout += new LayoutEventHandler(EchoCtrl_Layout);
			this.EnabledChanged += new EventHandler(EchoCtrl_EnabledChanged);
		}

		private void EchoCtrl_EnabledChanged(object sender, EventArgs e)
		{
			// Timer polling follows the Enabled state, so a disabled control stops updating the
			// IsActive label.
			this.timer_Update.Enabled = this.Enabled;
		}

		/// <summary>
		/// Holds the input controls for one tap. Once SetGenerator adds them to this control's
		/// Controls collection, only SetGenerator removes and disposes them.
		/// </summary>
		private class Tap
		{
			public TextBox Delay;
			public TextBox Gain;
			public CheckBox Enabled;

			public Tap()
			{
				this.Delay = new TextBox();
				this.Gain = new TextBox();
				this.Enabled = new CheckBox();
				this.Enabled.Text = "Enable";
			}

			/// <summary>
			/// Both boxes are checked before the checkbox, so an unchecked row with bad text still
			/// throws and stops Generate. For example, Delay "abc" on an unchecked row gives
			/// "Invalid delay abc", while valid text on an unchecked row returns null. Delay is
			/// read as milliseconds and gain as an absolute factor, so "0.5" becomes
			/// InAbsolute(0.5).
			/// </summary>
			public Echo Parse()
			{
				double v;
				double d;

				if(!double.TryParse(this.Delay.Text,out v))
				{
					throw new Exception("Invalid delay " + this.Delay.Text);
				}

				if(!double.TryParse(this.Gain.Text, out d))
				{
					throw new Exception("Invalid gain " + this.Gain.Text);
				}

				if(!this.Enabled.Checked)
				{
					return null;
				}

				return new Echo(TimeInterval.InMilliseconds(v), UnitlessQuantity.InAbsolute(d));
			}
		}

		/// <summary>
		/// Row i always stands for tap i, matching GetEcho(i) and SetEcho(i).
		/// </summary>
		List<Tap> Taps = new List<Tap>(3);

		/// <summary>
		/// Rows start at the Delay label's left edge and 8 px below the Gain label. Each row has an
		/// 80 px delay box, an 8 px gap, an 80 px gain box, another 8 px gap and the checkbox. With
		/// the designer's Delay label at x 28, the gain box lands at 116 and the checkbox at 204.
		/// </summary>
		private void EchoCtrl_Layout(object sender, LayoutEventArgs e)
		{
			int X = this.lbl_Delay.Left;
			int Y = this.lbl_Gain.Top + this.lbl_Gain.Height + 8;

			for(int loop=0;loop<Taps.Count;loop++)
			{
				Tap T = this.Taps[loop];

				T.Delay.Location = new System.Drawing.Point(X,Y);
				T.Delay.Width = 80;

				T.Gain.Location = new System.Drawing.Point(X + 80 + 8, Y);
				T.Gain.Width = 80;

				if(loop == 0)
				{
					// The Gain header is moved over the first row's gain column so the header and
					// the column stay aligned.
					lbl_Gain.Left = T.Gain.Left;
				}

				T.Enabled.Location = new System.Drawing.Point(T.Gain.Left + 80 + 8, Y);

				// Each following row sits one text-box height plus 8 px lower.
				Y+=T.Delay.Height + 8;
			}
		}

		EchoGenerator Echos;

		/// <summary>
		/// Old rows are removed and disposed first, so repeated calls do not pile up controls.
		/// Passing null leaves the control with no rows and skips the layout and refresh.
		/// </summary>
		public void SetGenerator(EchoGenerator EchoGen)
		{
			foreach(Tap T in this.Taps)
			{
				Controls.Remove(T.Delay);
				Controls.Remove(T.Gain);
				Controls.Remove(T.Enabled);

				T.Delay.Dispose();
				T.Gain.Dispose();
				T.Enabled.Dispose();
			}

			this.Taps.Clear();
			this.Taps = new List<Tap>(3);

			this.Echos = EchoGen;

			if(this.Echos != null)
			{
				for(int loop=0;loop<EchoGen.TapCount;loop++)
				{
					Tap t = new Tap();

					this.Controls.Add(t.Delay);
					this.Controls.Add(t.Gain);
					this.Controls.Add(t.Enabled);

					this.Taps.Add(t);
				}

				this.PerformLayout();

				RefreshControls();
			}
		}

		/// <summary>
		/// A tap whose echo is null or has zero absolute gain is shown as "0", "0" and unchecked.
		/// Zero gain therefore reads as disabled. Exceptions are swallowed, so the rows after a
		/// failing GetEcho keep their old contents.
		/// </summary>
		private void RefreshControls()
		{
			try
			{
				if(this.Echos == null) return;

				for(int loop=0;loop<this.Taps.Count;loop++)
				{
					Tap T = this.Taps[loop];
					Echo e = this.Echos.GetEcho(loop);

					if(e != null)
					{
						double v = e.Gain.ToAbsolute().Value;
						if(v != 0)
						{
							T.Delay.Text = e.Delay.ValueInMilliseconds.ToString();
							T.Gain.Text = v.ToString();
							T.Enabled.Checked = true;
							continue;
						}
					}

					T.Delay.Text = "0";
					T.Gain.Text = "0";
					T.Enabled.Checked = false;
				}
			}
			catch
			{
			}
		}



		//
		// Rest of this file is the usual junk from the VS.NET auto-generated file
		//

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.lbl_Delay = new System.Windows.Forms.Label();
			this.lbl_Gain = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.lbl_IsActive = new System.Windows.Forms.Label();
			this.timer_Update = new System.Windows.Forms.Timer(this.components);
			this.btn_Generate = new System.Windows.Forms.Button();
			this.btn_Stop = new System.Windows.Forms.Button();
			this.btn_resetToDefaults = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// lbl_Delay
			// 
			this.lbl_Delay.AutoSize = true;
			this.lbl_Delay.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lbl_Delay.Location = new System.Drawing.Point(28, 38);
			this.lbl_Delay.Name = "lbl_Delay";
			this.lbl_Delay.Size = new System.Drawing.Size(66, 13);
			this.lbl_Delay.TabIndex = 2;
			this.lbl_Delay.Text = "Delay (ms)";
			// 
			// lbl_Gain
			// 
			this.lbl_Gain.AutoSize = true;
			this.lbl_Gain.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lbl_Gain.Location = new System.Drawing.Point(128, 38);
			this.lbl_Gain.Name = "lbl_Gain";
			this.lbl_Gain.Size = new System.Drawing.Size(33, 13);
			this.lbl_Gain.TabIndex = 3;
			this.lbl_Gain.Text = "Gain";
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(28, 11);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(45, 13);
			this.label1.TabIndex = 4;
			this.label1.Text = "IsActive";
			// 
			// lbl_IsActive
			// 
			this.lbl_IsActive.AutoSize = true;
			this.lbl_IsActive.ForeColor = System.Drawing.Color.Blue;
			this.lbl_IsActive.Location = new System.Drawing.Point(79, 11);
			this.lbl_IsActive.Name = "lbl_IsActive";
			this.lbl_IsActive.Size = new System.Drawing.Size(32, 13);
			this.lbl_IsActive.TabIndex = 5;
			this.lbl_IsActive.Text = "False";
			// 
			// timer_Update
			// 
			this.timer_Update.Interval = 500;
			this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
			// 
			// btn_Generate
			// 
			this.btn_Generate.Location = new System.Drawing.Point(266, 55);
			this.btn_Generate.Name = "btn_Generate";
			this.btn_Generate.Size = new System.Drawing.Size(72, 21);
			this.btn_Generate.TabIndex = 6;
			this.btn_Generate.Text = "Generate";
			this.btn_Generate.UseVisualStyleBackColor = true;
			this.btn_Generate.Click += new System.EventHandler(this.btn_Generate_Click);
			// 
			// btn_Stop
			// 
			this.btn_Stop.Location = new System.Drawing.Point(266, 82);
			this.btn_Stop.Name = "btn_Stop";
			this.btn_Stop.Size = new System.Drawing.Size(72, 21);
			this.btn_Stop.TabIndex = 7;
			this.btn_Stop.Text = "Stop";
			this.btn_Stop.UseVisualStyleBackColor = true;
			this.btn_Stop.Click += new System.EventHandler(this.btn_Stop_Click);
			// 
			// btn_resetToDefaults
			// 
			this.btn_resetToDefaults.Location = new System.Drawing.Point(266, 109);
			this.btn_resetToDefaults.Name = "btn_resetToDefaults";
			this.btn_resetToDefaults.Size = new System.Drawing.Size(103, 21);
			this.btn_resetToDefaults.TabIndex = 8;
			this.btn_resetToDefaults.Text = "Reset to Defaults";
			this.btn_resetToDefaults.UseVisualStyleBackColor = true;
			this.btn_resetToDefaults.Click += new System.EventHandler(this.btn_resetToDefaults_Click);
			// 
			// EchoCtrl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.btn_resetToDefaults);
			this.Controls.Add(this.btn_Stop);
			this.Controls.Add(this.btn_Generate);
			this.Controls.Add(this.lbl_IsActive);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.lbl_Gain);
			this.Controls.Add(this.lbl_Delay);
			this.Name = "EchoCtrl";
			this.Size = new System.Drawing.Size(423, 257);
			this.Load += new System.EventHandler(this.EchoGen_Load);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Label lbl_Delay;
		private System.Windows.Forms.Label lbl_Gain;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label lbl_IsActive;
		private System.Windows.Forms.Timer timer_Update;
		private System.Windows.Forms.Button btn_Generate;
		private System.Windows.Forms.Button btn_Stop;
		private System.Windows.Forms.Button btn_resetToDefaults;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		private void EchoGen_Load(object sender, EventArgs e)
		{

		}

		/// <summary>
		/// Any exception while polling is ignored, so the label keeps its last text.
		/// </summary>
		private void timer_Update_Tick(object sender, EventArgs e)
		{
			try
			{
				if(Echos == null) return;

				this.lbl_IsActive.Text = Echos.IsActive.ToString();
			}
			catch
			{
			}
		}

		/// <summary>
		/// The first row that fails to parse stops the loop. Earlier taps have already been set,
		/// Generate is not called and the message is shown. The finally block always reloads the
		/// rows from the generator, so text the user typed is replaced by what the generator now
		/// holds.
		/// </summary>
		private void btn_Generate_Click(object sender, EventArgs e)
		{
			try
			{
				try
				{
					for(int loop=0;loop<this.Taps.Count;loop++)
					{
						Echos.SetEcho(loop,this.Taps[loop].Parse());
					}

					Echos.Generate();
				}
				catch(Exception exp)
				{
					MessageBox.Show(exp.Message);
				}
			}
			finally
			{
				RefreshControls();
			}
		}

		private void btn_Stop_Click(object sender, EventArgs e)
		{
			try
			{
				Echos.StopGenerator();
			}
			catch(Exception exp)
			{
				MessageBox.Show(exp.Message);
			}
		}

		private void btn_resetToDefaults_Click(object sender, EventArgs e)
		{
			try
			{
				// The rows are reloaded only after a successful reset; if the reset fails, the
				// message is shown instead.
				Echos.ResetToDefaults();
				RefreshControls();
			}
			catch(Exception exp)
			{
				MessageBox.Show(exp.Message);
			}
		}
	}
}
