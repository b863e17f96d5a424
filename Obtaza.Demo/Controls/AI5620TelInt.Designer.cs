namespace Obtaza.Controls
{
    partial class AI5620TelInt
    {
        private System.ComponentModel.IContainer components = null;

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
            this.btn_ResetToDefaults = new System.Windows.Forms.Button();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label11 = new System.Windows.Forms.Label();
            this.txt_ACResistance = new System.Windows.Forms.TextBox();
            this.rb_ResistiveAC = new System.Windows.Forms.RadioButton();
            this.rb_ComplexAC = new System.Windows.Forms.RadioButton();
            this.label10 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.cbo_REN = new System.Windows.Forms.ComboBox();
            this.chk_HighGainMuteTX = new System.Windows.Forms.CheckBox();
            this.label2 = new System.Windows.Forms.Label();
            this.cbo_Terminationmode = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.cbo_ACTermBandwidth = new System.Windows.Forms.ComboBox();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.cbo_ACImpedance = new System.Windows.Forms.ComboBox();
            this.cbo_Balance = new System.Windows.Forms.ComboBox();
            this.btn_GoOffHook = new System.Windows.Forms.Button();
            this.btn_Disconnect = new System.Windows.Forms.Button();
            this.btn_Connect = new System.Windows.Forms.Button();
            this.btn_GoOnHook = new System.Windows.Forms.Button();
            this.chk_FastSettle = new System.Windows.Forms.CheckBox();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.label8 = new System.Windows.Forms.Label();
            this.txt_OnHookDCR = new System.Windows.Forms.TextBox();
            this.label7 = new System.Windows.Forms.Label();
            this.rb_OnHookR = new System.Windows.Forms.RadioButton();
            this.rb_MaxOnHookResistance = new System.Windows.Forms.RadioButton();
            this.label6 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.txt_OffHookResistance = new System.Windows.Forms.TextBox();
            this.cbo_FixedTermination = new System.Windows.Forms.ComboBox();
            this.btn_Flash = new System.Windows.Forms.Button();
            this.groupBox1.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.SuspendLayout();
            // 
            // btn_ResetToDefaults
            // 
            this.btn_ResetToDefaults.Location = new System.Drawing.Point(442, 195);
            this.btn_ResetToDefaults.Name = "btn_ResetToDefaults";
            this.btn_ResetToDefaults.Size = new System.Drawing.Size(103, 26);
            this.btn_ResetToDefaults.TabIndex = 26;
            this.btn_ResetToDefaults.Text = "Reset To Defaults";
            this.btn_ResetToDefaults.UseVisualStyleBackColor = true;
            this.btn_ResetToDefaults.Click += new System.EventHandler(this.btn_ResetToDefaults_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.AutoSize = true;
            this.groupBox1.Controls.Add(this.label11);
            this.groupBox1.Controls.Add(this.txt_ACResistance);
            this.groupBox1.Controls.Add(this.rb_ResistiveAC);
            this.groupBox1.Controls.Add(this.rb_ComplexAC);
            this.groupBox1.Controls.Add(this.label10);
            this.groupBox1.Controls.Add(this.label9);
            this.groupBox1.Controls.Add(this.cbo_REN);
            this.groupBox1.Controls.Add(this.chk_HighGainMuteTX);
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.cbo_Terminationmode);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.cbo_ACTermBandwidth);
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.cbo_ACImpedance);
            this.groupBox1.Controls.Add(this.cbo_Balance);
            this.groupBox1.Location = new System.Drawing.Point(3, 3);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(265, 218);
            this.groupBox1.TabIndex = 27;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "AC Settings";
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(234, 45);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(16, 13);
            this.label11.TabIndex = 26;
            this.label11.Text = "Ω";
            this.label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txt_ACResistance
            // 
            this.txt_ACResistance.AcceptsReturn = true;
            this.txt_ACResistance.Location = new System.Drawing.Point(141, 42);
            this.txt_ACResistance.Name = "txt_ACResistance";
            this.txt_ACResistance.Size = new System.Drawing.Size(87, 20);
            this.txt_ACResistance.TabIndex = 25;
            this.txt_ACResistance.Text = "600";
            this.txt_ACResistance.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // rb_ResistiveAC
            // 
            this.rb_ResistiveAC.AutoSize = true;
            this.rb_ResistiveAC.Checked = true;
            this.rb_ResistiveAC.Location = new System.Drawing.Point(121, 45);
            this.rb_ResistiveAC.Name = "rb_ResistiveAC";
            this.rb_ResistiveAC.Size = new System.Drawing.Size(14, 13);
            this.rb_ResistiveAC.TabIndex = 24;
            this.rb_ResistiveAC.TabStop = true;
            this.rb_ResistiveAC.UseVisualStyleBackColor = true;
            // 
            // rb_ComplexAC
            // 
            this.rb_ComplexAC.AutoSize = true;
            this.rb_ComplexAC.Location = new System.Drawing.Point(121, 19);
            this.rb_ComplexAC.Name = "rb_ComplexAC";
            this.rb_ComplexAC.Size = new System.Drawing.Size(14, 13);
            this.rb_ComplexAC.TabIndex = 23;
            this.rb_ComplexAC.UseVisualStyleBackColor = true;
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(49, 150);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(65, 13);
            this.label10.TabIndex = 22;
            this.label10.Text = "Ringer Load";
            this.label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(213, 150);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(30, 13);
            this.label9.TabIndex = 21;
            this.label9.Text = "REN";
            this.label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // cbo_REN
            // 
            this.cbo_REN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_REN.FormattingEnabled = true;
            this.cbo_REN.Location = new System.Drawing.Point(121, 147);
            this.cbo_REN.Name = "cbo_REN";
            this.cbo_REN.Size = new System.Drawing.Size(86, 21);
            this.cbo_REN.TabIndex = 18;
            this.cbo_REN.SelectedIndexChanged += new System.EventHandler(this.cbo_REN_SelectedIndexChanged);
            // 
            // chk_HighGainMuteTX
            // 
            this.chk_HighGainMuteTX.AutoSize = true;
            this.chk_HighGainMuteTX.Location = new System.Drawing.Point(121, 174);
            this.chk_HighGainMuteTX.Name = "chk_HighGainMuteTX";
            this.chk_HighGainMuteTX.Size = new System.Drawing.Size(129, 17);
            this.chk_HighGainMuteTX.TabIndex = 17;
            this.chk_HighGainMuteTX.Text = "High Gain +  Mute TX";
            this.chk_HighGainMuteTX.UseVisualStyleBackColor = true;
            this.chk_HighGainMuteTX.CheckedChanged += new System.EventHandler(this.chk_HighGainMuteTX_CheckedChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(33, 98);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(81, 13);
            this.label2.TabIndex = 15;
            this.label2.Text = "AC Term. Mode";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // cbo_Terminationmode
            // 
            this.cbo_Terminationmode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Terminationmode.FormattingEnabled = true;
            this.cbo_Terminationmode.Location = new System.Drawing.Point(121, 95);
            this.cbo_Terminationmode.Name = "cbo_Terminationmode";
            this.cbo_Terminationmode.Size = new System.Drawing.Size(129, 21);
            this.cbo_Terminationmode.TabIndex = 14;
            this.cbo_Terminationmode.SelectedIndexChanged += new System.EventHandler(this.cbo_Terminationmode_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(10, 71);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(104, 13);
            this.label1.TabIndex = 13;
            this.label1.Text = "AC Term. Bandwidth";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // cbo_ACTermBandwidth
            // 
            this.cbo_ACTermBandwidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_ACTermBandwidth.FormattingEnabled = true;
            this.cbo_ACTermBandwidth.Location = new System.Drawing.Point(121, 68);
            this.cbo_ACTermBandwidth.Name = "cbo_ACTermBandwidth";
            this.cbo_ACTermBandwidth.Size = new System.Drawing.Size(129, 21);
            this.cbo_ACTermBandwidth.TabIndex = 12;
            this.cbo_ACTermBandwidth.SelectedIndexChanged += new System.EventHandler(this.cbo_ACTermBandwidth_SelectedIndexChanged);
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(68, 123);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(46, 13);
            this.label5.TabIndex = 11;
            this.label5.Text = "Balance";
            this.label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(37, 33);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(77, 13);
            this.label4.TabIndex = 9;
            this.label4.Text = "AC Impedance";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // cbo_ACImpedance
            // 
            this.cbo_ACImpedance.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_ACImpedance.FormattingEnabled = true;
            this.cbo_ACImpedance.Location = new System.Drawing.Point(141, 15);
            this.cbo_ACImpedance.Name = "cbo_ACImpedance";
            this.cbo_ACImpedance.Size = new System.Drawing.Size(109, 21);
            this.cbo_ACImpedance.TabIndex = 8;
            // 
            // cbo_Balance
            // 
            this.cbo_Balance.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Balance.FormattingEnabled = true;
            this.cbo_Balance.Location = new System.Drawing.Point(121, 120);
            this.cbo_Balance.Name = "cbo_Balance";
            this.cbo_Balance.Size = new System.Drawing.Size(129, 21);
            this.cbo_Balance.TabIndex = 10;
            // 
            // btn_GoOffHook
            // 
            this.btn_GoOffHook.Location = new System.Drawing.Point(357, 163);
            this.btn_GoOffHook.Name = "btn_GoOffHook";
            this.btn_GoOffHook.Size = new System.Drawing.Size(79, 26);
            this.btn_GoOffHook.TabIndex = 25;
            this.btn_GoOffHook.Text = "Go Off Hook";
            this.btn_GoOffHook.UseVisualStyleBackColor = true;
            this.btn_GoOffHook.Click += new System.EventHandler(this.btn_GoOffHook_Click);
            // 
            // btn_Disconnect
            // 
            this.btn_Disconnect.Location = new System.Drawing.Point(274, 195);
            this.btn_Disconnect.Name = "btn_Disconnect";
            this.btn_Disconnect.Size = new System.Drawing.Size(78, 26);
            this.btn_Disconnect.TabIndex = 24;
            this.btn_Disconnect.Text = "Disconnect";
            this.btn_Disconnect.UseVisualStyleBackColor = true;
            this.btn_Disconnect.Click += new System.EventHandler(this.btn_Disconnect_Click);
            // 
            // btn_Connect
            // 
            this.btn_Connect.Location = new System.Drawing.Point(274, 163);
            this.btn_Connect.Name = "btn_Connect";
            this.btn_Connect.Size = new System.Drawing.Size(77, 26);
            this.btn_Connect.TabIndex = 23;
            this.btn_Connect.Text = "Connect";
            this.btn_Connect.UseVisualStyleBackColor = true;
            this.btn_Connect.Click += new System.EventHandler(this.btn_Connect_Click);
            // 
            // btn_GoOnHook
            // 
            this.btn_GoOnHook.Location = new System.Drawing.Point(358, 195);
            this.btn_GoOnHook.Name = "btn_GoOnHook";
            this.btn_GoOnHook.Size = new System.Drawing.Size(78, 26);
            this.btn_GoOnHook.TabIndex = 29;
            this.btn_GoOnHook.Text = "Go On Hook";
            this.btn_GoOnHook.UseVisualStyleBackColor = true;
            this.btn_GoOnHook.Click += new System.EventHandler(this.btn_GoOnHook_Click);
            // 
            // chk_FastSettle
            // 
            this.chk_FastSettle.AutoSize = true;
            this.chk_FastSettle.Location = new System.Drawing.Point(140, 128);
            this.chk_FastSettle.Name = "chk_FastSettle";
            this.chk_FastSettle.Size = new System.Drawing.Size(84, 17);
            this.chk_FastSettle.TabIndex = 16;
            this.chk_FastSettle.Text = "Fast Settling";
            this.chk_FastSettle.UseVisualStyleBackColor = true;
            this.chk_FastSettle.CheckedChanged += new System.EventHandler(this.chk_FastSettle_CheckedChanged);
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.label8);
            this.groupBox3.Controls.Add(this.txt_OnHookDCR);
            this.groupBox3.Controls.Add(this.label7);
            this.groupBox3.Controls.Add(this.rb_OnHookR);
            this.groupBox3.Controls.Add(this.rb_MaxOnHookResistance);
            this.groupBox3.Controls.Add(this.label6);
            this.groupBox3.Controls.Add(this.label3);
            this.groupBox3.Controls.Add(this.txt_OffHookResistance);
            this.groupBox3.Controls.Add(this.cbo_FixedTermination);
            this.groupBox3.Controls.Add(this.chk_FastSettle);
            this.groupBox3.Location = new System.Drawing.Point(274, 3);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(271, 154);
            this.groupBox3.TabIndex = 30;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "DC Settings";
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(220, 77);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(22, 13);
            this.label8.TabIndex = 25;
            this.label8.Text = "kΩ";
            this.label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txt_OnHookDCR
            // 
            this.txt_OnHookDCR.Location = new System.Drawing.Point(159, 74);
            this.txt_OnHookDCR.Name = "txt_OnHookDCR";
            this.txt_OnHookDCR.Size = new System.Drawing.Size(55, 20);
            this.txt_OnHookDCR.TabIndex = 24;
            this.txt_OnHookDCR.Text = "5";
            this.txt_OnHookDCR.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(9, 67);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(124, 13);
            this.label7.TabIndex = 23;
            this.label7.Text = "On Hook Resistance (Ω)";
            this.label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // rb_OnHookR
            // 
            this.rb_OnHookR.AutoSize = true;
            this.rb_OnHookR.Location = new System.Drawing.Point(139, 77);
            this.rb_OnHookR.Name = "rb_OnHookR";
            this.rb_OnHookR.Size = new System.Drawing.Size(14, 13);
            this.rb_OnHookR.TabIndex = 22;
            this.rb_OnHookR.UseVisualStyleBackColor = true;
            // 
            // rb_MaxOnHookResistance
            // 
            this.rb_MaxOnHookResistance.AutoSize = true;
            this.rb_MaxOnHookResistance.Checked = true;
            this.rb_MaxOnHookResistance.Location = new System.Drawing.Point(139, 54);
            this.rb_MaxOnHookResistance.Name = "rb_MaxOnHookResistance";
            this.rb_MaxOnHookResistance.Size = new System.Drawing.Size(114, 17);
            this.rb_MaxOnHookResistance.TabIndex = 21;
            this.rb_MaxOnHookResistance.TabStop = true;
            this.rb_MaxOnHookResistance.Text = "Maximum (> 5 MΩ)";
            this.rb_MaxOnHookResistance.UseVisualStyleBackColor = true;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(43, 104);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(90, 13);
            this.label6.TabIndex = 20;
            this.label6.Text = "Fixed Termination";
            this.label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(9, 23);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(124, 13);
            this.label3.TabIndex = 19;
            this.label3.Text = "Off Hook Resistance (Ω)";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txt_OffHookResistance
            // 
            this.txt_OffHookResistance.Location = new System.Drawing.Point(139, 19);
            this.txt_OffHookResistance.Name = "txt_OffHookResistance";
            this.txt_OffHookResistance.Size = new System.Drawing.Size(75, 20);
            this.txt_OffHookResistance.TabIndex = 18;
            this.txt_OffHookResistance.Text = "200";
            this.txt_OffHookResistance.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // cbo_FixedTermination
            // 
            this.cbo_FixedTermination.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_FixedTermination.FormattingEnabled = true;
            this.cbo_FixedTermination.Location = new System.Drawing.Point(139, 101);
            this.cbo_FixedTermination.Name = "cbo_FixedTermination";
            this.cbo_FixedTermination.Size = new System.Drawing.Size(111, 21);
            this.cbo_FixedTermination.TabIndex = 17;
            this.cbo_FixedTermination.SelectedIndexChanged += new System.EventHandler(this.cbo_FixedTermination_SelectedIndexChanged);
            // 
            // btn_Flash
            // 
            this.btn_Flash.Location = new System.Drawing.Point(442, 163);
            this.btn_Flash.Name = "btn_Flash";
            this.btn_Flash.Size = new System.Drawing.Size(101, 26);
            this.btn_Flash.TabIndex = 31;
            this.btn_Flash.Text = "Flash";
            this.btn_Flash.UseVisualStyleBackColor = true;
            this.btn_Flash.Click += new System.EventHandler(this.btn_Flash_Click);
            // 
            // AI5620TelInt
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btn_Flash);
            this.Controls.Add(this.groupBox3);
            this.Controls.Add(this.btn_GoOnHook);
            this.Controls.Add(this.btn_ResetToDefaults);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.btn_GoOffHook);
            this.Controls.Add(this.btn_Disconnect);
            this.Controls.Add(this.btn_Connect);
            this.Name = "AI5620TelInt";
            this.Size = new System.Drawing.Size(555, 228);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button btn_ResetToDefaults;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.ComboBox cbo_ACImpedance;
        private System.Windows.Forms.ComboBox cbo_Balance;
        private System.Windows.Forms.Button btn_GoOffHook;
        private System.Windows.Forms.Button btn_Disconnect;
        private System.Windows.Forms.Button btn_Connect;
        private System.Windows.Forms.Button btn_GoOnHook;
        private System.Windows.Forms.CheckBox chk_FastSettle;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.ComboBox cbo_Terminationmode;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox cbo_ACTermBandwidth;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.CheckBox chk_HighGainMuteTX;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox txt_OffHookResistance;
        private System.Windows.Forms.ComboBox cbo_FixedTermination;
        private System.Windows.Forms.Button btn_Flash;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.TextBox txt_OnHookDCR;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.RadioButton rb_OnHookR;
        private System.Windows.Forms.RadioButton rb_MaxOnHookResistance;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.ComboBox cbo_REN;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.TextBox txt_ACResistance;
        private System.Windows.Forms.RadioButton rb_ResistiveAC;
        private System.Windows.Forms.RadioButton rb_ComplexAC;
    }
}
