/*
 * A Windows Forms panel that drives one AI5620 simulator through tab pages layered onto the
 * inherited DeviceCtrl tab control. Connect stores the simulator in _5620 and GetDeviceReference
 * hands that same object back. InitializeFormFromDevice then passes each simulator sub-object to
 * the sub-control built for it, so the controls act on the live device objects. That method reads
 * _5620 without a null check, so it works only after Connect has stored a device. The Reset
 * Protection button on the General tab is the one action this class handles itself.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using Obtaza.cyneLin;


namespace Obtaza
{
    /// <summary>
    /// Demo panel that binds one connected AI5620 simulator to the tabbed sub-controls inherited
    /// from DeviceCtrl; every sub-control stays unbound until InitializeFormFromDevice runs.
    /// </summary>
    public class DemoAI5620 : Obtaza.Controls.DeviceCtrl
    {
        /// <summary>
        /// Holds null until Connect runs, and each Connect call replaces it. The device getter, the
        /// form binding and the reset handler all read this one field.
        /// </summary>
        private AI5620_TE_Simulator _5620;

        public DemoAI5620()
            : base()
		{
			InitializeComponent();
			
            // Default serial shown in the connect box; the user can overwrite it before
            // connecting.
            this.txt_ConnectSerial.Text = "SN140001";

        }
        /// <summary>
        /// Return a reference to the AI5620.
        /// </summary>

        protected override aiDevice GetDeviceReference()
        {
            // Before any Connect call this returns null, so callers get no device rather than an
            // exception.
            return _5620;
        }

        /// <summary>
        /// A null serial connects through the overload without a serial number rather than passing
        /// null on.
        /// </summary>
        protected override void Connect(String Serial)
        {
            if (Serial != null)
                _5620 = AI5620_TE_Simulator.Connect(Serial);
            else
                _5620 = AI5620_TE_Simulator.Connect();
        }

        /// <summary>
        /// Every binding below dereferences _5620, so if Connect has not stored a device, the first
        /// SetGenerator call throws NullReferenceException.
        /// </summary>
        protected override void InitializeFormFromDevice()
        {
            // The base form is initialized first so the shared tabs and status group are ready
            // before the device-specific controls are bound.
            base.InitializeFormFromDevice();

            // Each control receives the simulator's own sub-object, not a copy of its settings.
            // Edits made in a control therefore go straight to the device member it was given.
            FSKGenCtrl.SetGenerator(_5620.FSKGenerator);
            ToneACtrl.SetGenerator(_5620.ToneA);
            ToneBCtrl.SetGenerator(_5620.ToneB);
            ToneCCtrl.SetGenerator(_5620.ToneC);
            ToneDCtrl.SetGenerator(_5620.ToneD);
            AMCtrl.SetGenerator(_5620.AMGenerator);
            EchoCtrl.SetGenerator(_5620.EchoGenerator);
            DetectedCtrl.SetList(_5620.DetectedSignals);
            // The telephone interface control is the only one here that also receives Capabilities
            // alongside its sub-object.
            TelIntCtrl.SetTelInt(_5620.TelInt, _5620.Capabilities);
            DigitalIO.SetDigitalIO(_5620.DigitalIO);
            MeterCtrl.SetMeter(_5620.Meter);
            PatternCtrl.SetGenerator(_5620.PatternGenerator);
            MFCtrl.SetGenerator(_5620.MFGenerator);
            // The status control is hosted in the inherited gb_Status group instead of its own
            // tab, so device status stays visible whichever tab is selected.
            StatusCtrl.SetStatus(_5620.Status);
            NoiseCtrl.SetGenerator(_5620.NoiseGenerator);
            PulseDialCtrl.SetGenerator(_5620.PulseDialingGenerator);
            // The terminated levels tab shares ToneA, the meter and the telephone interface with
            // their own tabs, so changes made on one tab are seen through the same objects on the
            // other.
            TermLevels.SetSupportObjects(_5620.ToneA, _5620.Meter, _5620.TelInt);
        }

        /// <summary>
        /// Wired to the button's Click event in InitializeComponent. The button sits in
        /// gb_Protection on the inherited tab_General page.
        /// </summary>
        private void btn_ResetProtection_Click(object sender, EventArgs e)
        {
            try
            {
                // Before any connection the button does nothing instead of raising an exception.
                if (_5620 == null)
                {
                    return;
                }

                // Runs on the UI thread, so a slow reset blocks the form until it returns.
                _5620.Protection.ResetToDefaults();
            }
            catch (Exception ex)
            {
                // Device errors from the reset are shown to the user rather than escaping the
                // click handler.
                MessageBox.Show(ex.Message);
            }
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// These tab pages are added to the inherited tab_Main, after the General tab and ahead of
        /// the base control's own children. Their TabIndex values run from 1 for the telephone
        /// interface to 12 for terminated levels.
        /// </summary>
        private System.Windows.Forms.TabPage tabTelInt;
        private System.Windows.Forms.TabPage tabFSKGen;
        private System.Windows.Forms.TabPage tabTones;
        private System.Windows.Forms.TabPage tabAM;
        private System.Windows.Forms.TabPage tabEcho;
        private System.Windows.Forms.TabPage tabMeter;
        private System.Windows.Forms.TabPage tabDigitalIO;
        private System.Windows.Forms.TabPage tabDetected;
        private Obtaza.Controls.FSKGen FSKGenCtrl;
        private Obtaza.Controls.ToneGen ToneACtrl;
        private Obtaza.Controls.ToneGen ToneBCtrl;
        private Obtaza.Controls.ToneGen ToneDCtrl;
        private Obtaza.Controls.ToneGen ToneCCtrl;
        private Obtaza.Controls.AMGenerator AMCtrl;
        private Obtaza.Controls.EchoGen EchoCtrl;
        private Obtaza.Controls.DetectedSignals DetectedCtrl;
        private Obtaza.Controls.AI5620TelInt TelIntCtrl;
        private Obtaza.Controls.AI5620DigitalIO DigitalIO;
        private Obtaza.Controls.AI5620Meter MeterCtrl;
        private System.Windows.Forms.TabPage tabPattern;
        private Obtaza.Controls.PatternGen PatternCtrl;
        private TabPage tabMFGen;
        private Obtaza.Controls.MFGen MFCtrl;
        private Obtaza.Controls.AI5620Status StatusCtrl;
        private System.Windows.Forms.GroupBox gb_Protection;
        private System.Windows.Forms.Label lbl_Reset;
        private System.Windows.Forms.Button btn_ResetProtection;
        private Controls.NoiseGen NoiseCtrl;
        private TabPage tabPulse;
        private Controls.PulseDialing PulseDialCtrl;
        private TabPage tabLevels;
        private Controls.TerminatedLevels TermLevels;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // The components container is released only when Dispose is called explicitly
            // (disposing true). The base class disposal still runs in either case.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DemoAI5620));
            this.tabTelInt = new System.Windows.Forms.TabPage();
            this.TelIntCtrl = new Obtaza.Controls.AI5620TelInt();
            this.tabFSKGen = new System.Windows.Forms.TabPage();
            this.FSKGenCtrl = new Obtaza.Controls.FSKGen();
            this.tabTones = new System.Windows.Forms.TabPage();
            this.NoiseCtrl = new Obtaza.Controls.NoiseGen();
            this.ToneDCtrl = new Obtaza.Controls.ToneGen();
            this.ToneCCtrl = new Obtaza.Controls.ToneGen();
            this.ToneBCtrl = new Obtaza.Controls.ToneGen();
            this.ToneACtrl = new Obtaza.Controls.ToneGen();
            this.tabAM = new System.Windows.Forms.TabPage();
            this.AMCtrl = new Obtaza.Controls.AMGenerator();
            this.tabEcho = new System.Windows.Forms.TabPage();
            this.EchoCtrl = new Obtaza.Controls.EchoGen();
            this.tabMeter = new System.Windows.Forms.TabPage();
            this.MeterCtrl = new Obtaza.Controls.AI5620Meter();
            this.tabDigitalIO = new System.Windows.Forms.TabPage();
            this.DigitalIO = new Obtaza.Controls.AI5620DigitalIO();
            this.tabDetected = new System.Windows.Forms.TabPage();
            this.DetectedCtrl = new Obtaza.Controls.DetectedSignals();
            this.tabPattern = new System.Windows.Forms.TabPage();
            this.PatternCtrl = new Obtaza.Controls.PatternGen();
            this.tabMFGen = new System.Windows.Forms.TabPage();
            this.MFCtrl = new Obtaza.Controls.MFGen();
            this.StatusCtrl = new Obtaza.Controls.AI5620Status();
            this.gb_Protection = new System.Windows.Forms.GroupBox();
            this.lbl_Reset = new System.Windows.Forms.Label();
            this.btn_ResetProtection = new System.Windows.Forms.Button();
            this.tabPulse = new System.Windows.Forms.TabPage();
            this.PulseDialCtrl = new Obtaza.Controls.PulseDialing();
            this.tabLevels = new System.Windows.Forms.TabPage();
            this.TermLevels = new Obtaza.Controls.TerminatedLevels();
            this.tab_Main.SuspendLayout();
            this.gb_Status.SuspendLayout();
            this.tab_General.SuspendLayout();
            this.tabTelInt.SuspendLayout();
            this.tabFSKGen.SuspendLayout();
            this.tabTones.SuspendLayout();
            this.tabAM.SuspendLayout();
            this.tabEcho.SuspendLayout();
            this.tabMeter.SuspendLayout();
            this.tabDigitalIO.SuspendLayout();
            this.tabDetected.SuspendLayout();
            this.tabPattern.SuspendLayout();
            this.tabMFGen.SuspendLayout();
            this.gb_Protection.SuspendLayout();
            this.tabPulse.SuspendLayout();
            this.tabLevels.SuspendLayout();
            this.SuspendLayout();
            // 
            // tab_Main
            // 
            this.tab_Main.Controls.Add(this.tabTelInt);
            this.tab_Main.Controls.Add(this.tabFSKGen);
            this.tab_Main.Controls.Add(this.tabTones);
            this.tab_Main.Controls.Add(this.tabPattern);
            this.tab_Main.Controls.Add(this.tabAM);
            this.tab_Main.Controls.Add(this.tabEcho);
            this.tab_Main.Controls.Add(this.tabMeter);
            this.tab_Main.Controls.Add(this.tabDigitalIO);
            this.tab_Main.Controls.Add(this.tabDetected);
            this.tab_Main.Controls.Add(this.tabMFGen);
            this.tab_Main.Controls.Add(this.tabPulse);
            this.tab_Main.Controls.Add(this.tabLevels);

            this.tab_Main.Controls.SetChildIndex(this.tabLevels, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabPulse, 0);
            this.tab_Main.Controls.SetChildIndex(this.tab_General, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabMFGen, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabDetected, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabDigitalIO, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabMeter, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabEcho, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabAM, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabPattern, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabTones, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabFSKGen, 0);
            this.tab_Main.Controls.SetChildIndex(this.tabTelInt, 0);
            // 
            // gb_Status
            // 
            this.gb_Status.Controls.Add(this.StatusCtrl);
            // 
            // tab_General
            // 
            this.tab_General.Controls.Add(this.gb_Protection);
            this.tab_General.Location = new System.Drawing.Point(4, 40);
            this.tab_General.Size = new System.Drawing.Size(758, 311);
            this.tab_General.Controls.SetChildIndex(this.gb_Protection, 0);
            // 
            // tabTelInt
            // 
            this.tabTelInt.Controls.Add(this.TelIntCtrl);
            this.tabTelInt.Location = new System.Drawing.Point(4, 40);
            this.tabTelInt.Name = "tabTelInt";
            this.tabTelInt.Padding = new System.Windows.Forms.Padding(3);
            this.tabTelInt.Size = new System.Drawing.Size(758, 311);
            this.tabTelInt.TabIndex = 1;
            this.tabTelInt.Text = "Telephone Interface";
            this.tabTelInt.UseVisualStyleBackColor = true;
            // 
            // TelIntCtrl
            // 
            this.TelIntCtrl.Location = new System.Drawing.Point(3, 0);
            this.TelIntCtrl.Name = "TelIntCtrl";
            this.TelIntCtrl.Size = new System.Drawing.Size(591, 284);
            this.TelIntCtrl.TabIndex = 0;
            // 
            // tabFSKGen
            // 
            this.tabFSKGen.Controls.Add(this.FSKGenCtrl);
            this.tabFSKGen.Location = new System.Drawing.Point(4, 40);
            this.tabFSKGen.Name = "tabFSKGen";
            this.tabFSKGen.Padding = new System.Windows.Forms.Padding(3);
            this.tabFSKGen.Size = new System.Drawing.Size(758, 311);
            this.tabFSKGen.TabIndex = 2;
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
            this.tabTones.TabIndex = 3;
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
            // tabAM
            // 
            this.tabAM.Controls.Add(this.AMCtrl);
            this.tabAM.Location = new System.Drawing.Point(4, 40);
            this.tabAM.Name = "tabAM";
            this.tabAM.Padding = new System.Windows.Forms.Padding(3);
            this.tabAM.Size = new System.Drawing.Size(758, 311);
            this.tabAM.TabIndex = 4;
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
            this.tabEcho.TabIndex = 5;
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
            // tabMeter
            // 
            this.tabMeter.Controls.Add(this.MeterCtrl);
            this.tabMeter.Location = new System.Drawing.Point(4, 40);
            this.tabMeter.Name = "tabMeter";
            this.tabMeter.Padding = new System.Windows.Forms.Padding(3);
            this.tabMeter.Size = new System.Drawing.Size(758, 311);
            this.tabMeter.TabIndex = 6;
            this.tabMeter.Text = "Meter";
            this.tabMeter.UseVisualStyleBackColor = true;
            // 
            // MeterCtrl
            // 
            this.MeterCtrl.Location = new System.Drawing.Point(7, 8);
            this.MeterCtrl.Name = "MeterCtrl";
            this.MeterCtrl.Size = new System.Drawing.Size(601, 260);
            this.MeterCtrl.TabIndex = 0;
            // 
            // tabDigitalIO
            // 
            this.tabDigitalIO.Controls.Add(this.DigitalIO);
            this.tabDigitalIO.Location = new System.Drawing.Point(4, 40);
            this.tabDigitalIO.Name = "tabDigitalIO";
            this.tabDigitalIO.Padding = new System.Windows.Forms.Padding(3);
            this.tabDigitalIO.Size = new System.Drawing.Size(758, 311);
            this.tabDigitalIO.TabIndex = 7;
            this.tabDigitalIO.Text = "Digital I/O";
            this.tabDigitalIO.UseVisualStyleBackColor = true;
            // 
            // DigitalIO
            // 
            this.DigitalIO.Location = new System.Drawing.Point(6, 0);
            this.DigitalIO.Name = "DigitalIO";
            this.DigitalIO.Size = new System.Drawing.Size(550, 286);
            this.DigitalIO.TabIndex = 0;
            // 
            // tabDetected
            // 
            this.tabDetected.Controls.Add(this.DetectedCtrl);
            this.tabDetected.Location = new System.Drawing.Point(4, 40);
            this.tabDetected.Name = "tabDetected";
            this.tabDetected.Padding = new System.Windows.Forms.Padding(3);
            this.tabDetected.Size = new System.Drawing.Size(758, 311);
            this.tabDetected.TabIndex = 8;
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
            // tabPattern
            // 
            this.tabPattern.Controls.Add(this.PatternCtrl);
            this.tabPattern.Location = new System.Drawing.Point(4, 40);
            this.tabPattern.Name = "tabPattern";
            this.tabPattern.Padding = new System.Windows.Forms.Padding(3);
            this.tabPattern.Size = new System.Drawing.Size(758, 311);
            this.tabPattern.TabIndex = 9;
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
            // tabMFGen
            // 
            this.tabMFGen.Controls.Add(this.MFCtrl);
            this.tabMFGen.Location = new System.Drawing.Point(4, 40);
            this.tabMFGen.Name = "tabMFGen";
            this.tabMFGen.Padding = new System.Windows.Forms.Padding(3);
            this.tabMFGen.Size = new System.Drawing.Size(758, 311);
            this.tabMFGen.TabIndex = 10;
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
            // StatusCtrl
            // 
            this.StatusCtrl.Location = new System.Drawing.Point(5, 15);
            this.StatusCtrl.Name = "StatusCtrl";
            this.StatusCtrl.Size = new System.Drawing.Size(594, 77);
            this.StatusCtrl.TabIndex = 0;
            // 
            // gb_Protection
            // 
            this.gb_Protection.Controls.Add(this.lbl_Reset);
            this.gb_Protection.Controls.Add(this.btn_ResetProtection);
            this.gb_Protection.Location = new System.Drawing.Point(13, 185);
            this.gb_Protection.Name = "gb_Protection";
            this.gb_Protection.Size = new System.Drawing.Size(636, 83);
            this.gb_Protection.TabIndex = 1;
            this.gb_Protection.TabStop = false;
            this.gb_Protection.Text = "Protection";
            // 
            // lbl_Reset
            // 
            this.lbl_Reset.Location = new System.Drawing.Point(183, 16);
            this.lbl_Reset.Name = "lbl_Reset";
            this.lbl_Reset.Size = new System.Drawing.Size(404, 58);
            this.lbl_Reset.TabIndex = 1;
            this.lbl_Reset.Text = resources.GetString("lbl_Reset.Text");
            // 
            // btn_ResetProtection
            // 
            this.btn_ResetProtection.Location = new System.Drawing.Point(14, 19);
            this.btn_ResetProtection.Name = "btn_ResetProtection";
            this.btn_ResetProtection.Size = new System.Drawing.Size(145, 30);
            this.btn_ResetProtection.TabIndex = 0;
            this.btn_ResetProtection.Text = "Reset Protection";
            this.btn_ResetProtection.UseVisualStyleBackColor = true;
            this.btn_ResetProtection.Click += new System.EventHandler(this.btn_ResetProtection_Click);
            // 
            // tabPulse
            // 
            this.tabPulse.Controls.Add(this.PulseDialCtrl);
            this.tabPulse.Location = new System.Drawing.Point(4, 40);
            this.tabPulse.Name = "tabPulse";
            this.tabPulse.Padding = new System.Windows.Forms.Padding(3);
            this.tabPulse.Size = new System.Drawing.Size(758, 311);
            this.tabPulse.TabIndex = 11;
            this.tabPulse.Text = "Pulse Dialing";
            this.tabPulse.UseVisualStyleBackColor = true;
            // 
            // PulseDialCtrl
            // 
            this.PulseDialCtrl.Location = new System.Drawing.Point(6, 6);
            this.PulseDialCtrl.Name = "PulseDialCtrl";
            this.PulseDialCtrl.Size = new System.Drawing.Size(612, 236);
            this.PulseDialCtrl.TabIndex = 0;
            // 
            // tabLevels
            // 
            this.tabLevels.Controls.Add(this.TermLevels);
            this.tabLevels.Location = new System.Drawing.Point(4, 40);
            this.tabLevels.Name = "tabLevels";
            this.tabLevels.Padding = new System.Windows.Forms.Padding(3);
            this.tabLevels.Size = new System.Drawing.Size(758, 311);
            this.tabLevels.TabIndex = 12;
            this.tabLevels.Text = "Terminated Levels";
            this.tabLevels.UseVisualStyleBackColor = true;
            // 
            // TermLevels
            // 
            this.TermLevels.Location = new System.Drawing.Point(6, 3);
            this.TermLevels.Name = "TermLevels";
            this.TermLevels.Size = new System.Drawing.Size(593, 281);
            this.TermLevels.TabIndex = 0;
            // 
            // DemoAI5620
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "DemoAI5620";
            this.Size = new System.Drawing.Size(787, 480);
            this.tab_Main.ResumeLayout(false);
            this.gb_Status.ResumeLayout(false);
            this.tab_General.ResumeLayout(false);
            this.tabTelInt.ResumeLayout(false);
            this.tabFSKGen.ResumeLayout(false);
            this.tabTones.ResumeLayout(false);
            this.tabAM.ResumeLayout(false);
            this.tabEcho.ResumeLayout(false);
            this.tabMeter.ResumeLayout(false);
            this.tabDigitalIO.ResumeLayout(false);
            this.tabDetected.ResumeLayout(false);
            this.tabPattern.ResumeLayout(false);
            this.tabMFGen.ResumeLayout(false);
            this.gb_Protection.ResumeLayout(false);
            this.tabPulse.ResumeLayout(false);
            this.tabLevels.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        #endregion

    }
}
