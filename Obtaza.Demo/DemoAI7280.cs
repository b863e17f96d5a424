/*
 * Binds one AI7280 simulator to a tabbed panel built on DeviceCtrl. Connect stores the simulator
 * returned by AI7280_CO_Simulator.Connect in _7280, and GetDeviceReference returns that same
 * instance. InitializeFormFromDevice then hands each generator, the meter, both recorders and the
 * detected-signal list to the control on its tab, so it needs a successful Connect first.
 * InitializeComponent adds twelve tab pages to the inherited tab_Main and then orders them.
 */
using System;
using System.Windows.Forms;
using Obtaza.cyneLin;


namespace Obtaza
{
    /// <summary>
    /// Demo panel that binds one connected AI7280 simulator to the tabbed sub-controls inherited
    /// from DeviceCtrl; every sub-control stays unbound until InitializeFormFromDevice runs.
    /// </summary>
    public class DemoAI7280 : Obtaza.Controls.DeviceCtrl
    {
        /// <summary>
        /// Null until Connect assigns it. Each call to Connect replaces the previous instance.
        /// </summary>
        private AI7280_CO_Simulator _7280;

        public DemoAI7280()
            : base()
        {
            // InitializeComponent uses tab_Main and tab_General from the base class, and base()
            // has already run at this point.
            InitializeComponent();

            // Default serial shown in the connect box; the user can overwrite it before
            // connecting.
            this.txt_ConnectSerial.Text = "SN120001";
        }

        /// <summary>
        /// Return a reference to the AI7280.
        /// </summary>
        protected override aiDevice GetDeviceReference()
        {
            // Returns whatever Connect last stored, which is null if it has not been called.
            return _7280;
        }

        /// <summary>
        /// A null serial connects through the overload without a serial number rather than passing
        /// null on.
        /// </summary>
        protected override void Connect(String Serial)
        {
            // Both overloads produce the instance that every later binding reads through _7280.
            if (Serial != null)
                _7280 = AI7280_CO_Simulator.Connect(Serial);
            else
                _7280 = AI7280_CO_Simulator.Connect();
        }

        protected override void InitializeFormFromDevice()
        {
            // The base form is initialized first so the shared tabs are ready before the
            // device-specific controls are bound.
            base.InitializeFormFromDevice();

            // Each call gives one control the matching simulator member. A control left out here
            // keeps a null reference and fails when its buttons are used.
            RingingCtrl.SetGenerator(_7280.RingGenerator);
            MeterPulseCtrl.SetGenerator(_7280.MeteringPulseGenerator);
            FSKGenCtrl.SetGenerator(_7280.FSKGenerator);
            // The four tone controls on the Tones tab get ToneA to ToneD in the same order as
            // their names.
            ToneACtrl.SetGenerator(_7280.ToneA);
            ToneBCtrl.SetGenerator(_7280.ToneB);
            ToneCCtrl.SetGenerator(_7280.ToneC);
            ToneDCtrl.SetGenerator(_7280.ToneD);
            NoiseCtrl.SetGenerator(_7280.NoiseGenerator);
            PatternCtrl.SetGenerator(_7280.PatternGenerator);
            AMCtrl.SetGenerator(_7280.AMGenerator);
            EchoCtrl.SetGenerator(_7280.EchoGenerator);
            MFCtrl.SetGenerator(_7280.MFGenerator);
            // The meter, the recorders and the detected list use their own setter names.
            // ExamplesCtrl receives the whole simulator instead of a single part.
            MeterCtrl.SetMeter(_7280.Meter);
            ACRecordCtrl.SetRecorder(_7280.ACRecording);
            DCRecordCtrl.SetRecorder(_7280.DCRecording);
            DetectedCtrl.SetList(_7280.DetectedSignals);
            ExamplesCtrl.SetDevice(_7280);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Each tab page holds one control. The exceptions are Tones, which holds four ToneGen
        /// controls and a NoiseGen, and Recording, which holds the DC and AC recorders.
        /// </summary>
        private System.Windows.Forms.TabPage tabRinging;
        private Obtaza.Controls.RingingCtrl RingingCtrl;
        private System.Windows.Forms.TabPage tabMeterPulse;
        private Obtaza.Controls.MeterPulseGen MeterPulseCtrl;
        private System.Windows.Forms.TabPage tabFSKGen;
        private Obtaza.Controls.FSKGen FSKGenCtrl;
        private System.Windows.Forms.TabPage tabTones;
        private Obtaza.Controls.NoiseGen NoiseCtrl;
        private Obtaza.Controls.ToneGen ToneDCtrl;
        private Obtaza.Controls.ToneGen ToneCCtrl;
        private Obtaza.Controls.ToneGen ToneBCtrl;
        private Obtaza.Controls.ToneGen ToneACtrl;
        private System.Windows.Forms.TabPage tabPattern;
        private Obtaza.Controls.PatternGen PatternCtrl;
        private System.Windows.Forms.TabPage tabAM;
        private Obtaza.Controls.AMGenerator AMCtrl;
        private System.Windows.Forms.TabPage tabEcho;
        private Obtaza.Controls.EchoGen EchoCtrl;
        private System.Windows.Forms.TabPage tabMFGen;
        private Obtaza.Controls.MFGen MFCtrl;
        private System.Windows.Forms.TabPage tabMeter;
        private Obtaza.Controls.AI7280Meter MeterCtrl;
        private System.Windows.Forms.TabPage tabRecording;
        private Obtaza.Controls.AI7280DCRecord DCRecordCtrl;
        private Obtaza.Controls.AI7280ACRecord ACRecordCtrl;
        private System.Windows.Forms.TabPage tabDetected;
        private Obtaza.Controls.DetectedSignals DetectedCtrl;
        private System.Windows.Forms.TabPage tabExamples;
        private Obtaza.Controls.AI7280SpecificExamples ExamplesCtrl;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // components is disposed only during explicit disposal and when it is set.
            // base.Dispose runs in both cases.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tabRinging = new System.Windows.Forms.TabPage();
            this.RingingCtrl = new Obtaza.Controls.RingingCtrl();
            this.tabMeterPulse = new System.Windows.Forms.TabPage();
            this.MeterPulseCtrl = new Obtaza.Controls.MeterPulseGen();
            this.tabFSKGen = new System.Windows.Forms.TabPage();
            this.FSKGenCtrl = new Obtaza.Controls.FSKGen();
            this.tabTones = new System.Windows.Forms.TabPage();
            this.NoiseCtrl = new Obtaza.Controls.NoiseGen();
            this.ToneDCtrl = new Obtaza.Controls.ToneGen();
            this.ToneCCtrl = new Obtaza.Controls.ToneGen();
            this.ToneBCtrl = new Obtaza.Controls.ToneGen();
            this.ToneACtrl = new Obtaza.Controls.ToneGen();
            this.tabPattern = new System.Windows.Forms.TabPage();
            this.PatternCtrl = new Obtaza.Controls.PatternGen();
            this.tabAM = new System.Windows.Forms.TabPage();
            this.AMCtrl = new Obtaza.Controls.AMGenerator();
            this.tabEcho = new System.Windows.Forms.TabPage();
            this.EchoCtrl = new Obtaza.Controls.EchoGen();
            this.tabMFGen = new System.Windows.Forms.TabPage();
            this.MFCtrl = new Obtaza.Controls.MFGen();
            this.tabMeter = new System.Windows.Forms.TabPage();
            this.MeterCtrl = new Obtaza.Controls.AI7280Meter();
            this.tabRecording = new System.Windows.Forms.TabPage();
            this.DCRecordCtrl = new Obtaza.Controls.AI7280DCRecord();
            this.ACRecordCtrl = new Obtaza.Controls.AI7280ACRecord();
            this.tabDetected = new System.Windows.Forms.TabPage();
            this.DetectedCtrl = new Obtaza.Controls.DetectedSignals();
            this.tabExamples = new System.Windows.Forms.TabPage();
            this.ExamplesCtrl = new Obtaza.Controls.AI7280SpecificExamples();
            this.tab_Main.SuspendLayout();
            this.tabRinging.SuspendLayout();
            this.tabMeterPulse.SuspendLayout();
            this.tabFSKGen.SuspendLayout();
            this.tabTones.SuspendLayout();
            this.tabPattern.SuspendLayout();
            this.tabAM.SuspendLayout();
            this.tabEcho.SuspendLayout();
            this.tabMFGen.SuspendLayout();
            this.tabMeter.SuspendLayout();
            this.tabRecording.SuspendLayout();
            this.tabDetected.SuspendLayout();
            this.tabExamples.SuspendLayout();
            this.SuspendLayout();
            // 
            // tab_Main
            // 
            this.tab_Main.Controls.Add(this.tabRinging);
            this.tab_Main.Controls.Add(this.tabMeterPulse);
            this.tab_Main.Controls.Add(this.tabFSKGen);
            this.tab_Main.Controls.Add(this.tabTones);
            this.tab_Main.Controls.Add(this.tabPattern);
            this.tab_Main.Controls.Add(this.tabAM);
            this.tab_Main.Controls.Add(this.tabEcho);
            this.tab_Main.Controls.Add(this.tabMFGen);
            this.tab_Main.Controls.Add(this.tabMeter);
            this.tab_Main.Controls.Add(this.tabRecording);
            this.tab_Main.Controls.Add(this.tabDetected);
            this.tab_Main.Controls.Add(this.tabExamples);

            this.tab_Main.Controls.SetChildIndex(this.tab_General, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabExamples, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabDetected, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabRecording, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabMeter, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabMFGen, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabEcho, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabAM, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabPattern, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabTones, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabFSKGen, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabMeterPulse, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabRinging, 0);
            // 
            // tabRinging
            // 
            this.tabRinging.Controls.Add(this.RingingCtrl);
            this.tabRinging.Location = new System.Drawing.Point(4, 40);
            this.tabRinging.Name = "tabRinging";
            this.tabRinging.Padding = new System.Windows.Forms.Padding(3);
            this.tabRinging.Size = new System.Drawing.Size(758, 311);
            this.tabRinging.TabIndex = 1;
            this.tabRinging.Text = "Ringing";
            this.tabRinging.UseVisualStyleBackColor = true;
            // 
            // RingingCtrl
            // 
            this.RingingCtrl.Location = new System.Drawing.Point(6, 6);
            this.RingingCtrl.Name = "RingingCtrl";
            this.RingingCtrl.Size = new System.Drawing.Size(581, 237);
            this.RingingCtrl.TabIndex = 0;
            // 
            // tabMeterPulse
            // 
            this.tabMeterPulse.Controls.Add(this.MeterPulseCtrl);
            this.tabMeterPulse.Location = new System.Drawing.Point(4, 40);
            this.tabMeterPulse.Name = "tabMeterPulse";
            this.tabMeterPulse.Padding = new System.Windows.Forms.Padding(3);
            this.tabMeterPulse.Size = new System.Drawing.Size(758, 311);
            this.tabMeterPulse.TabIndex = 2;
            this.tabMeterPulse.Text = "Metering Pulses";
            this.tabMeterPulse.UseVisualStyleBackColor = true;
            // 
            // MeterPulseCtrl
            // 
            this.MeterPulseCtrl.Location = new System.Drawing.Point(6, 6);
            this.MeterPulseCtrl.Name = "MeterPulseCtrl";
            this.MeterPulseCtrl.Size = new System.Drawing.Size(476, 147);
            this.MeterPulseCtrl.TabIndex = 0;
            // 
            // tabFSKGen
            // 
            this.tabFSKGen.Controls.Add(this.FSKGenCtrl);
            this.tabFSKGen.Location = new System.Drawing.Point(4, 40);
            this.tabFSKGen.Name = "tabFSKGen";
            this.tabFSKGen.Padding = new System.Windows.Forms.Padding(3);
            this.tabFSKGen.Size = new System.Drawing.Size(758, 311);
            this.tabFSKGen.TabIndex = 3;
            this.tabFSKGen.Text = "FSK Generator";
            this.tabFSKGen.UseVisualStyleBackColor = true;
            // 
            // FSKGenCtrl
            // 
            this.FSKGenCtrl.Location = new System.Drawing.Point(3, 6);
            this.FSKGenCtrl.Name = "FSKGenCtrl";
            this.FSKGenCtrl.Size = new System.Drawing.Size(612, 261);
            this.FSKGenCtrl.TabIndex = 0;
            // 
            // tabTones
            // 
            this.tabTones.Controls.Add(this.NoiseCtrl);
            this.tabTones.Controls.Add(this.ToneDCtrl);
            this.tabTones.Controls.Add(this.ToneCCtrl);
            this.tabTones.Controls.Add(this.ToneBCtrl);
            this.tabTones.Controls.Add(this.ToneACtrl);
            this.tabTones.Location = new System.Drawing.Point(4, 40);
            this.tabTones.Name = "tabTones";
            this.tabTones.Padding = new System.Windows.Forms.Padding(3);
            this.tabTones.Size = new System.Drawing.Size(758, 311);
            this.tabTones.TabIndex = 4;
            this.tabTones.Text = "Tones and Noise";
            this.tabTones.UseVisualStyleBackColor = true;
            // 
            // NoiseCtrl
            // 
            this.NoiseCtrl.Location = new System.Drawing.Point(462, 17);
            this.NoiseCtrl.Name = "NoiseCtrl";
            this.NoiseCtrl.Size = new System.Drawing.Size(206, 94);
            this.NoiseCtrl.TabIndex = 4;
            // 
            // ToneDCtrl
            // 
            this.ToneDCtrl.Location = new System.Drawing.Point(234, 117);
            this.ToneDCtrl.Name = "ToneDCtrl";
            this.ToneDCtrl.Size = new System.Drawing.Size(222, 105);
            this.ToneDCtrl.TabIndex = 3;
            // 
            // ToneCCtrl
            // 
            this.ToneCCtrl.Location = new System.Drawing.Point(234, 6);
            this.ToneCCtrl.Name = "ToneCCtrl";
            this.ToneCCtrl.Size = new System.Drawing.Size(222, 105);
            this.ToneCCtrl.TabIndex = 2;
            // 
            // ToneBCtrl
            // 
            this.ToneBCtrl.Location = new System.Drawing.Point(6, 117);
            this.ToneBCtrl.Name = "ToneBCtrl";
            this.ToneBCtrl.Size = new System.Drawing.Size(222, 105);
            this.ToneBCtrl.TabIndex = 1;
            // 
            // ToneACtrl
            // 
            this.ToneACtrl.Location = new System.Drawing.Point(6, 6);
            this.ToneACtrl.Name = "ToneACtrl";
            this.ToneACtrl.Size = new System.Drawing.Size(222, 105);
            this.ToneACtrl.TabIndex = 0;
            // 
            // tabPattern
            // 
            this.tabPattern.Controls.Add(this.PatternCtrl);
            this.tabPattern.Location = new System.Drawing.Point(4, 40);
            this.tabPattern.Name = "tabPattern";
            this.tabPattern.Padding = new System.Windows.Forms.Padding(3);
            this.tabPattern.Size = new System.Drawing.Size(758, 311);
            this.tabPattern.TabIndex = 5;
            this.tabPattern.Text = "Patterns";
            this.tabPattern.UseVisualStyleBackColor = true;
            // 
            // PatternCtrl
            // 
            this.PatternCtrl.Location = new System.Drawing.Point(3, 3);
            this.PatternCtrl.Name = "PatternCtrl";
            this.PatternCtrl.Size = new System.Drawing.Size(731, 302);
            this.PatternCtrl.TabIndex = 0;
            // 
            // tabAM
            // 
            this.tabAM.Controls.Add(this.AMCtrl);
            this.tabAM.Location = new System.Drawing.Point(4, 40);
            this.tabAM.Name = "tabAM";
            this.tabAM.Padding = new System.Windows.Forms.Padding(3);
            this.tabAM.Size = new System.Drawing.Size(758, 311);
            this.tabAM.TabIndex = 6;
            this.tabAM.Text = "AM";
            this.tabAM.UseVisualStyleBackColor = true;
            // 
            // AMCtrl
            // 
            this.AMCtrl.Location = new System.Drawing.Point(6, 6);
            this.AMCtrl.Name = "AMCtrl";
            this.AMCtrl.Size = new System.Drawing.Size(396, 136);
            this.AMCtrl.TabIndex = 0;
            // 
            // tabEcho
            // 
            this.tabEcho.Controls.Add(this.EchoCtrl);
            this.tabEcho.Location = new System.Drawing.Point(4, 40);
            this.tabEcho.Name = "tabEcho";
            this.tabEcho.Padding = new System.Windows.Forms.Padding(3);
            this.tabEcho.Size = new System.Drawing.Size(758, 311);
            this.tabEcho.TabIndex = 7;
            this.tabEcho.Text = "Echo";
            this.tabEcho.UseVisualStyleBackColor = true;
            // 
            // EchoCtrl
            // 
            this.EchoCtrl.Location = new System.Drawing.Point(6, 6);
            this.EchoCtrl.Name = "EchoCtrl";
            this.EchoCtrl.Size = new System.Drawing.Size(484, 250);
            this.EchoCtrl.TabIndex = 0;
            // 
            // tabMFGen
            // 
            this.tabMFGen.Controls.Add(this.MFCtrl);
            this.tabMFGen.Location = new System.Drawing.Point(4, 40);
            this.tabMFGen.Name = "tabMFGen";
            this.tabMFGen.Padding = new System.Windows.Forms.Padding(3);
            this.tabMFGen.Size = new System.Drawing.Size(758, 311);
            this.tabMFGen.TabIndex = 8;
            this.tabMFGen.Text = "MF Generator";
            this.tabMFGen.UseVisualStyleBackColor = true;
            // 
            // MFCtrl
            // 
            this.MFCtrl.Location = new System.Drawing.Point(6, 6);
            this.MFCtrl.Name = "MFCtrl";
            this.MFCtrl.Size = new System.Drawing.Size(650, 291);
            this.MFCtrl.TabIndex = 0;
            // 
            // tabMeter
            // 
            this.tabMeter.Controls.Add(this.MeterCtrl);
            this.tabMeter.Location = new System.Drawing.Point(4, 40);
            this.tabMeter.Name = "tabMeter";
            this.tabMeter.Padding = new System.Windows.Forms.Padding(3);
            this.tabMeter.Size = new System.Drawing.Size(758, 311);
            this.tabMeter.TabIndex = 9;
            this.tabMeter.Text = "Meter";
            this.tabMeter.UseVisualStyleBackColor = true;
            // 
            // MeterCtrl
            // 
            this.MeterCtrl.Location = new System.Drawing.Point(3, 0);
            this.MeterCtrl.Name = "MeterCtrl";
            this.MeterCtrl.Size = new System.Drawing.Size(566, 311);
            this.MeterCtrl.TabIndex = 0;
            // 
            // tabRecording
            // 
            this.tabRecording.Controls.Add(this.DCRecordCtrl);
            this.tabRecording.Controls.Add(this.ACRecordCtrl);
            this.tabRecording.Location = new System.Drawing.Point(4, 40);
            this.tabRecording.Name = "tabRecording";
            this.tabRecording.Padding = new System.Windows.Forms.Padding(3);
            this.tabRecording.Size = new System.Drawing.Size(758, 311);
            this.tabRecording.TabIndex = 10;
            this.tabRecording.Text = "Recording";
            this.tabRecording.UseVisualStyleBackColor = true;
            // 
            // DCRecordCtrl
            // 
            this.DCRecordCtrl.Location = new System.Drawing.Point(6, 157);
            this.DCRecordCtrl.Name = "DCRecordCtrl";
            this.DCRecordCtrl.Size = new System.Drawing.Size(488, 150);
            this.DCRecordCtrl.TabIndex = 1;
            // 
            // ACRecordCtrl
            // 
            this.ACRecordCtrl.Location = new System.Drawing.Point(6, 0);
            this.ACRecordCtrl.Name = "ACRecordCtrl";
            this.ACRecordCtrl.Size = new System.Drawing.Size(502, 160);
            this.ACRecordCtrl.TabIndex = 0;
            // 
            // tabDetected
            // 
            this.tabDetected.Controls.Add(this.DetectedCtrl);
            this.tabDetected.Location = new System.Drawing.Point(4, 40);
            this.tabDetected.Name = "tabDetected";
            this.tabDetected.Padding = new System.Windows.Forms.Padding(3);
            this.tabDetected.Size = new System.Drawing.Size(758, 311);
            this.tabDetected.TabIndex = 11;
            this.tabDetected.Text = "Detected Signals";
            this.tabDetected.UseVisualStyleBackColor = true;
            // 
            // DetectedCtrl
            // 
            this.DetectedCtrl.Location = new System.Drawing.Point(6, 6);
            this.DetectedCtrl.Name = "DetectedCtrl";
            this.DetectedCtrl.Size = new System.Drawing.Size(638, 272);
            this.DetectedCtrl.TabIndex = 0;
            // 
            // tabExamples
            // 
            this.tabExamples.Controls.Add(this.ExamplesCtrl);
            this.tabExamples.Location = new System.Drawing.Point(4, 40);
            this.tabExamples.Name = "tabExamples";
            this.tabExamples.Padding = new System.Windows.Forms.Padding(3);
            this.tabExamples.Size = new System.Drawing.Size(758, 311);
            this.tabExamples.TabIndex = 12;
            this.tabExamples.Text = "Examples";
            this.tabExamples.UseVisualStyleBackColor = true;
            // 
            // ExamplesCtrl
            // 
            this.ExamplesCtrl.Location = new System.Drawing.Point(6, 6);
            this.ExamplesCtrl.Name = "ExamplesCtrl";
            this.ExamplesCtrl.Size = new System.Drawing.Size(451, 192);
            this.ExamplesCtrl.TabIndex = 0;
            // 
            // tab_General
            // 
            this.tab_General.Location = new System.Drawing.Point(4, 40);
            this.tab_General.Size = new System.Drawing.Size(758, 311);
            // 
            // DemoAI7280
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "DemoAI7280";
            this.Size = new System.Drawing.Size(787, 480);
            this.tab_Main.ResumeLayout(false);
            this.tabRinging.ResumeLayout(false);
            this.tabMeterPulse.ResumeLayout(false);
            this.tabFSKGen.ResumeLayout(false);
            this.tabTones.ResumeLayout(false);
            this.tabPattern.ResumeLayout(false);
            this.tabAM.ResumeLayout(false);
            this.tabEcho.ResumeLayout(false);
            this.tabMFGen.ResumeLayout(false);
            this.tabMeter.ResumeLayout(false);
            this.tabRecording.ResumeLayout(false);
            this.tabDetected.ResumeLayout(false);
            this.tabExamples.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

    }
}
