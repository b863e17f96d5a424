/*
 * Lists a fixed set of demonstration signals in a drop-down and sends the chosen one to an
 * MFGenerator. The constructor builds every entry from the cyneLin signal types and selects the
 * first one. The entries include tone sequences with cadences, multi-frequency signals, a CAS
 * tone, single DTMF digits and a DTMF dialing string. SetGenerator only stores the generator. The
 * Generate button passes the selection, cast to ISignal, to the generator and shows any exception
 * in a message box. A 250 ms timer, active only while the control is enabled, sets the group box
 * title from the generator's IsActive.
 */
using System;
using System.Windows.Forms;
using Obtaza.cyneLin;

namespace Obtaza.Controls
{
	/// <summary>
	/// A control which allows the user to generate an MF Signal
	/// </summary>
	public class MFGen : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.GroupBox gb_MFGenerator;
		private System.Windows.Forms.Button btn_Generate;
		private System.Windows.Forms.ComboBox cbo_Signal;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Timer timer_Update;
		private MFGenerator MF;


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

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.gb_MFGenerator = new System.Windows.Forms.GroupBox();
			this.label1 = new System.Windows.Forms.Label();
			this.cbo_Signal = new System.Windows.Forms.ComboBox();
			this.btn_Generate = new System.Windows.Forms.Button();
			this.timer_Update = new System.Windows.Forms.Timer(this.components);
			this.gb_MFGenerator.SuspendLayout();
			this.SuspendLayout();
			// 
			// gb_MFGenerator
			// 
			this.gb_MFGenerator.Controls.Add(this.label1);
			this.gb_MFGenerator.Controls.Add(this.cbo_Signal);
			this.gb_MFGenerator.Controls.Add(this.btn_Generate);
			this.gb_MFGenerator.Location = new System.Drawing.Point(3, 3);
			this.gb_MFGenerator.Name = "gb_MFGenerator";
			this.gb_MFGenerator.Size = new System.Drawing.Size(496, 110);
			this.gb_MFGenerator.TabIndex = 0;
			this.gb_MFGenerator.TabStop = false;
			this.gb_MFGenerator.Text = "MF Generator";
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(23, 27);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(450, 35);
			this.label1.TabIndex = 2;
			this.label1.Text = "The following list is pre-configured with a selection of signals designed to show" +
				" the features and flexibility of the MF generator. Click \'Generate\' to transmi" +
				"t the selected signal.";
			// 
			// cbo_Signal
			// 
			this.cbo_Signal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbo_Signal.FormattingEnabled = true;
			this.cbo_Signal.Location = new System.Drawing.Point(155, 69);
			this.cbo_Signal.Name = "cbo_Signal";
			this.cbo_Signal.Size = new System.Drawing.Size(309, 21);
			this.cbo_Signal.TabIndex = 1;
			// 
			// btn_Generate
			// 
			this.btn_Generate.Location = new System.Drawing.Point(26, 65);
			this.btn_Generate.Name = "btn_Generate";
			this.btn_Generate.Size = new System.Drawing.Size(123, 26);
			this.btn_Generate.TabIndex = 0;
			this.btn_Generate.Text = "Generate";
			this.btn_Generate.UseVisualStyleBackColor = true;
			this.btn_Generate.Click += new System.EventHandler(this.btn_Generate_Click);
			// 
			// timer_Update
			// 
			this.timer_Update.Interval = 250;
			this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
			// 
			// MFGen
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.gb_MFGenerator);
			this.Name = "MFGen";
			this.Size = new System.Drawing.Size(530, 135);
			this.gb_MFGenerator.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		public MFGen()
		{
			//
			// Required for Windows.Forms Class Composition Designer support
			//
			InitializeComponent();

			MultiToneSignal AscendingTone1, AscendingTone2, AscendingTone3;

			// These three durations are shared by several entries below, and each entry builds its
			// own Cadence from them.
			TimeInterval ToneDuration = TimeInterval.InMilliseconds(330);
			TimeInterval SITonesDuration = TimeInterval.InMilliseconds(274);
			TimeInterval NetherlandsCallIntrusionDuration = TimeInterval.InMilliseconds(200);

			//
			// Add some hardcoded MF sequences to the combobox
			//
			cbo_Signal.Items.Clear();

			//
			// Add SIT for no-circuit
			//

			Cadence SIT1_Cadence =
				Cadence.AdjacentTiming(ToneDuration, ToneDuration, ToneDuration);

			// All tones in the tone-sequence entries are at -10 dBV, so only their frequencies and
			// timing differ. In each AdjacentTiming call the number of intervals equals the number
			// of tones or signals that follow.
			Tone[] SIT1_Tones =
			{
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(985)),
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(1428)),
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(1776))
			};

			cbo_Signal.Items.Add(MultiToneSequence.Create("Special Information Tone (No Circuit Found)", SIT1_Cadence, SIT1_Tones));

			//
			// Add SIT for Reorder
			//
			Cadence SIT2_Cadence =
				Cadence.AdjacentTiming(SITonesDuration, SITonesDuration, SITonesDuration);

			// This entry differs from the first only in its first frequency, 913 Hz instead of 985
			// Hz, and in its 274 ms intervals.
			Tone[] SIT2_Tones =
			{
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(913)),
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(1428)),
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(1776))
			};

			cbo_Signal.Items.Add(MultiToneSequence.Create("Special Information Tone (Reorder)", SIT2_Cadence, SIT2_Tones));


			//
			// Add FICC Netherlands
			//

			Cadence FICC_Cadence_NL =
				Cadence.AdjacentTiming(NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration);

			Tone[] FICC_Tones_NL =
			{
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(1250)),
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(900)),
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(800)),
				new Tone(SignalLevel.IndBV(-10),Frequency.InHz(1000))
			};

			cbo_Signal.Items.Add(MultiToneSequence.Create("Netherlands - Call Intrusion", FICC_Cadence_NL, FICC_Tones_NL));


			//
			// Add Payphone Recognition Digit using MultiToneSignal, MultiToneSequence
			//
			Cadence payphoneRecognitionCadence = new Cadence(NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration);
			// Each signal here carries one level and two frequencies. The constructor is called
			// directly instead of Create, with a cadence of three intervals for the two signals.
			MultiToneSignal[] payphoneRecognitionSignals =
				new MultiToneSignal[]
					{
						new MultiToneSignal(SignalLevel.IndBV(-10), Frequency.InHz(1100), Frequency.InHz(1750)),
						new MultiToneSignal(SignalLevel.IndBV(-10), Frequency.InHz(750), Frequency.InHz(1450))
					};

			cbo_Signal.Items.Add(new MultiToneSequence("Irish - Payphone Recognition", payphoneRecognitionCadence, payphoneRecognitionSignals));


			//
			// Add ascending and descending tones
			//
			AscendingTone1 = new MultiToneSignal(SignalLevel.IndBV(-10),Frequency.InHz(440),Frequency.InHz(523));
			AscendingTone2 = new MultiToneSignal(SignalLevel.IndBV(-10),Frequency.InHz(466),Frequency.InHz(554));
			AscendingTone3 = new MultiToneSignal(SignalLevel.IndBV(-10),Frequency.InHz(523),Frequency.InHz(587));


			cbo_Signal.Items.Add(new MultiToneSequence("Ascending and Descending tones",
				Cadence.AdjacentTiming(NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration, NetherlandsCallIntrusionDuration),
				AscendingTone1, AscendingTone2, AscendingTone3, AscendingTone2, AscendingTone1));

			//
			// Add Morse code SOS using MultiToneSequence
			//


			TimeInterval MorseElementDuration = TimeInterval.InMilliseconds(150);
			TimeInterval MorseElementIntraGap = TimeInterval.InMilliseconds(50);

			// This level is given in Vrms, unlike the dBV levels used everywhere else in this
			// constructor.
			Tone MorseElementTone = new Tone(SignalLevel.InVrms(0.25), Frequency.InHz(1200));
			
			// The cadence lists eighteen intervals for nine identical 1200 Hz tones: six of 50 ms,
			// then six of 150 ms, then six of 50 ms.
			cbo_Signal.Items.Add(MultiToneSequence.Create("Morse code SOS",
				new Cadence(MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap,
				            MorseElementDuration,MorseElementDuration,MorseElementDuration,MorseElementDuration,MorseElementDuration,MorseElementDuration,
				            MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap,MorseElementIntraGap),
				MorseElementTone,MorseElementTone,MorseElementTone,
				MorseElementTone,MorseElementTone,MorseElementTone,
				MorseElementTone,MorseElementTone,MorseElementTone));

			//
			// Add CAS Tone
			//
			cbo_Signal.Items.Add(new CAS(SignalLevel.IndBV(-5),TimeInterval.InMilliseconds(80)));

			//
			// Add a DTMF Digit
			//
			cbo_Signal.Items.Add(new DTMFDigit('3',SignalLevel.IndBV(-10), TimeInterval.InMilliseconds(250)));

			//
			// Add an arbitrary DTMF dialing sequence
			//
			cbo_Signal.Items.Add(DTMF.CreateDTMFDialing("5550100123", SignalLevel.IndBV(-8), UnitlessQuantity.IndB(3), 100/1000.0, TimeInterval.InMilliseconds(100), TimeInterval.InMilliseconds(200)));

			//
			// Add an arbitrary sequence of DTMF digits, setting tone levels and frequencies
			// on each individual signal.
			//
			cbo_Signal.Items.Add(MultiToneSequence.Create("DTMF '123' with arbitrary levels/frequencies/timing",

				new IFiniteSignal[]
				{
					new DTMFDigit('1',0.25, SignalLevel.IndBV(-15), UnitlessQuantity.IndB(-1), TimeInterval.InMilliseconds(100)),
					new DTMFDigit('2',-0.50, SignalLevel.IndBV(-5), UnitlessQuantity.IndB(2), TimeInterval.InMilliseconds(150)),
					new DTMFDigit('3',0.00, SignalLevel.IndBV(0), UnitlessQuantity.IndB(0), TimeInterval.InMilliseconds(200))
				},

				new TimeInterval[]
				{
					TimeInterval.InMilliseconds(250),
					TimeInterval.InMilliseconds(300)
				}
				));

			// The list is never empty and DropDownList style blocks free text, so Generate always
			// has one of these entries selected.
			cbo_Signal.SelectedIndex = 0;

			EnabledChanged += new EventHandler(MFGenCtrl_EnabledChanged);
		}

		private void MFGenCtrl_EnabledChanged(object sender, EventArgs e)
		{
			// Polling runs only while the control is enabled.
			this.timer_Update.Enabled = this.Enabled;
		}


		/// <summary>
		/// Only the reference is stored. Until this is called, Generate fails on a null generator
		/// and the error appears in a message box.
		/// </summary>
		public void SetGenerator(MFGenerator MF)
		{
			this.MF = MF;
		}

		private void btn_Generate_Click(object sender, EventArgs e)
		{
			try
			{
				// Each entry is cast to ISignal here. A failing cast or an error from the
				// generator lands in the catch and is shown to the user.
				this.MF.Generate((ISignal)cbo_Signal.SelectedItem);
			}
			catch(Exception exp)
			{
				MessageBox.Show(exp.Message);
			}
		}

		/// <summary>
		/// If the generator is unset or IsActive throws, the exception is ignored and the title
		/// stays as it was.
		/// </summary>
		private void timer_Update_Tick(object sender, EventArgs e)
		{
			try
			{
				if(MF.IsActive)
				{
					gb_MFGenerator.Text = "MF Generator (Active)";
				}
				else
				{
					gb_MFGenerator.Text = "MF Generator";
				}
			}
			catch
			{
			}
		}

	}
}
