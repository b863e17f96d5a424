namespace Obtaza.Controls
{
    partial class FSKGen
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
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
        private void InitializeComponent() {
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.lbl_Baud = new System.Windows.Forms.Label();
            this.gp_PhysicalSettings = new System.Windows.Forms.GroupBox();
            this.gb_Message = new System.Windows.Forms.GroupBox();
            this.label9 = new System.Windows.Forms.Label();
            this.btn_Generate = new System.Windows.Forms.Button();
            this.cbo_VMWI = new System.Windows.Forms.ComboBox();
            this.label8 = new System.Windows.Forms.Label();
            this.txt_CallingNumber = new System.Windows.Forms.TextBox();
            this.label7 = new System.Windows.Forms.Label();
            this.txt_CallingName = new System.Windows.Forms.TextBox();
            this.rb_VMWI = new System.Windows.Forms.RadioButton();
            this.rb_CallSetup = new System.Windows.Forms.RadioButton();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.txt_MarkOut = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.txt_Stopbits = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.txt_Markbits = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.txt_CSBits = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.cbo_MessageFormat = new System.Windows.Forms.ComboBox();
            this.freq_Space = new FrequencyCtrl();
            this.freq_Baud = new FrequencyCtrl();
            this.level_Mark = new SignalLevelCtrl();
            this.level_Space = new SignalLevelCtrl();
            this.freq_Mark = new FrequencyCtrl();
            this.gp_PhysicalSettings.SuspendLayout();
            this.gb_Message.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(9, 49);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(38, 13);
            this.label3.TabIndex = 33;
            this.label3.Text = "Space";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(16, 22);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(31, 13);
            this.label2.TabIndex = 31;
            this.label2.Text = "Mark";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lbl_Baud
            // 
            this.lbl_Baud.AutoSize = true;
            this.lbl_Baud.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbl_Baud.Location = new System.Drawing.Point(15, 76);
            this.lbl_Baud.Name = "lbl_Baud";
            this.lbl_Baud.Size = new System.Drawing.Size(32, 13);
            this.lbl_Baud.TabIndex = 38;
            this.lbl_Baud.Text = "Baud";
            this.lbl_Baud.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // gp_PhysicalSettings
            // 
            this.gp_PhysicalSettings.Controls.Add(this.freq_Space);
            this.gp_PhysicalSettings.Controls.Add(this.freq_Baud);
            this.gp_PhysicalSettings.Controls.Add(this.level_Mark);
            this.gp_PhysicalSettings.Controls.Add(this.lbl_Baud);
            this.gp_PhysicalSettings.Controls.Add(this.label2);
            this.gp_PhysicalSettings.Controls.Add(this.level_Space);
            this.gp_PhysicalSettings.Controls.Add(this.freq_Mark);
            this.gp_PhysicalSettings.Controls.Add(this.label3);
            this.gp_PhysicalSettings.Location = new System.Drawing.Point(3, 3);
            this.gp_PhysicalSettings.Name = "gp_PhysicalSettings";
            this.gp_PhysicalSettings.Size = new System.Drawing.Size(256, 102);
            this.gp_PhysicalSettings.TabIndex = 40;
            this.gp_PhysicalSettings.TabStop = false;
            this.gp_PhysicalSettings.Text = "Physical";
            // 
            // gb_Message
            // 
            this.gb_Message.Controls.Add(this.cbo_MessageFormat);
            this.gb_Message.Controls.Add(this.label9);
            this.gb_Message.Controls.Add(this.btn_Generate);
            this.gb_Message.Controls.Add(this.cbo_VMWI);
            this.gb_Message.Controls.Add(this.label8);
            this.gb_Message.Controls.Add(this.txt_CallingNumber);
            this.gb_Message.Controls.Add(this.label7);
            this.gb_Message.Controls.Add(this.txt_CallingName);
            this.gb_Message.Controls.Add(this.rb_VMWI);
            this.gb_Message.Controls.Add(this.rb_CallSetup);
            this.gb_Message.Location = new System.Drawing.Point(265, 9);
            this.gb_Message.Name = "gb_Message";
            this.gb_Message.Size = new System.Drawing.Size(251, 229);
            this.gb_Message.TabIndex = 41;
            this.gb_Message.TabStop = false;
            this.gb_Message.Text = "Message";
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(38, 128);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(67, 13);
            this.label9.TabIndex = 45;
            this.label9.Text = "Inidicator On";
            // 
            // btn_Generate
            // 
            this.btn_Generate.Enabled = false;
            this.btn_Generate.Location = new System.Drawing.Point(16, 173);
            this.btn_Generate.Name = "btn_Generate";
            this.btn_Generate.Size = new System.Drawing.Size(79, 26);
            this.btn_Generate.TabIndex = 44;
            this.btn_Generate.Text = "Generate";
            this.btn_Generate.UseVisualStyleBackColor = true;
            this.btn_Generate.Click += new System.EventHandler(this.btn_Generate_Click);
            // 
            // cbo_VMWI
            // 
            this.cbo_VMWI.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_VMWI.FormattingEnabled = true;
            this.cbo_VMWI.Location = new System.Drawing.Point(111, 125);
            this.cbo_VMWI.Name = "cbo_VMWI";
            this.cbo_VMWI.Size = new System.Drawing.Size(64, 21);
            this.cbo_VMWI.TabIndex = 6;
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(38, 72);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(44, 13);
            this.label8.TabIndex = 5;
            this.label8.Text = "Number";
            // 
            // txt_CallingNumber
            // 
            this.txt_CallingNumber.Location = new System.Drawing.Point(88, 69);
            this.txt_CallingNumber.Name = "txt_CallingNumber";
            this.txt_CallingNumber.Size = new System.Drawing.Size(147, 20);
            this.txt_CallingNumber.TabIndex = 4;
            this.txt_CallingNumber.Text = "5551234567";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(38, 46);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(35, 13);
            this.label7.TabIndex = 3;
            this.label7.Text = "Name";
            // 
            // txt_CallingName
            // 
            this.txt_CallingName.Location = new System.Drawing.Point(88, 43);
            this.txt_CallingName.Name = "txt_CallingName";
            this.txt_CallingName.Size = new System.Drawing.Size(147, 20);
            this.txt_CallingName.TabIndex = 2;
            this.txt_CallingName.Text = "Example Caller";
            // 
            // rb_VMWI
            // 
            this.rb_VMWI.AutoSize = true;
            this.rb_VMWI.Location = new System.Drawing.Point(16, 102);
            this.rb_VMWI.Name = "rb_VMWI";
            this.rb_VMWI.Size = new System.Drawing.Size(138, 17);
            this.rb_VMWI.TabIndex = 1;
            this.rb_VMWI.Text = "Visual Message Waiting";
            this.rb_VMWI.UseVisualStyleBackColor = true;
            // 
            // rb_CallSetup
            // 
            this.rb_CallSetup.AutoSize = true;
            this.rb_CallSetup.Checked = true;
            this.rb_CallSetup.Location = new System.Drawing.Point(16, 19);
            this.rb_CallSetup.Name = "rb_CallSetup";
            this.rb_CallSetup.Size = new System.Drawing.Size(119, 17);
            this.rb_CallSetup.TabIndex = 0;
            this.rb_CallSetup.TabStop = true;
            this.rb_CallSetup.Text = "Call Setup Message";
            this.rb_CallSetup.UseVisualStyleBackColor = true;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.txt_MarkOut);
            this.groupBox1.Controls.Add(this.label6);
            this.groupBox1.Controls.Add(this.txt_Stopbits);
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.txt_Markbits);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.txt_CSBits);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Location = new System.Drawing.Point(3, 111);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(256, 127);
            this.groupBox1.TabIndex = 42;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Presentation";
            // 
            // txt_MarkOut
            // 
            this.txt_MarkOut.Location = new System.Drawing.Point(143, 97);
            this.txt_MarkOut.Name = "txt_MarkOut";
            this.txt_MarkOut.Size = new System.Drawing.Size(53, 20);
            this.txt_MarkOut.TabIndex = 7;
            this.txt_MarkOut.Text = "3";
            this.txt_MarkOut.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(56, 100);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(76, 13);
            this.label6.TabIndex = 6;
            this.label6.Text = "Mark Out (bits)";
            // 
            // txt_Stopbits
            // 
            this.txt_Stopbits.Location = new System.Drawing.Point(143, 71);
            this.txt_Stopbits.Name = "txt_Stopbits";
            this.txt_Stopbits.Size = new System.Drawing.Size(53, 20);
            this.txt_Stopbits.TabIndex = 5;
            this.txt_Stopbits.Text = "1";
            this.txt_Stopbits.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(83, 74);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(49, 13);
            this.label5.TabIndex = 4;
            this.label5.Text = "Stop Bits";
            // 
            // txt_Markbits
            // 
            this.txt_Markbits.Location = new System.Drawing.Point(143, 45);
            this.txt_Markbits.Name = "txt_Markbits";
            this.txt_Markbits.Size = new System.Drawing.Size(53, 20);
            this.txt_Markbits.TabIndex = 3;
            this.txt_Markbits.Text = "180";
            this.txt_Markbits.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(33, 48);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(99, 13);
            this.label4.TabIndex = 2;
            this.label4.Text = "Mark Duration (bits)";
            // 
            // txt_CSBits
            // 
            this.txt_CSBits.Location = new System.Drawing.Point(143, 19);
            this.txt_CSBits.Name = "txt_CSBits";
            this.txt_CSBits.Size = new System.Drawing.Size(53, 20);
            this.txt_CSBits.TabIndex = 1;
            this.txt_CSBits.Text = "80";
            this.txt_CSBits.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(23, 22);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(109, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Channel Seizure (bits)";
            // 
            // cbo_MessageFormat
            // 
            this.cbo_MessageFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_MessageFormat.FormattingEnabled = true;
            this.cbo_MessageFormat.Location = new System.Drawing.Point(111, 176);
            this.cbo_MessageFormat.Name = "cbo_MessageFormat";
            this.cbo_MessageFormat.Size = new System.Drawing.Size(100, 21);
            this.cbo_MessageFormat.TabIndex = 46;
            // 
            // freq_Space
            // 
            this.freq_Space.Location = new System.Drawing.Point(176, 46);
            this.freq_Space.Name = "freq_Space";
            this.freq_Space.Size = new System.Drawing.Size(69, 23);
            this.freq_Space.TabIndex = 35;
            // 
            // freq_Baud
            // 
            this.freq_Baud.Location = new System.Drawing.Point(53, 73);
            this.freq_Baud.Name = "freq_Baud";
            this.freq_Baud.Size = new System.Drawing.Size(85, 23);
            this.freq_Baud.TabIndex = 39;
            // 
            // level_Mark
            // 
            this.level_Mark.Location = new System.Drawing.Point(53, 19);
            this.level_Mark.Name = "level_Mark";
            this.level_Mark.Size = new System.Drawing.Size(117, 21);
            this.level_Mark.TabIndex = 30;
            // 
            // level_Space
            // 
            this.level_Space.Location = new System.Drawing.Point(53, 46);
            this.level_Space.Name = "level_Space";
            this.level_Space.Size = new System.Drawing.Size(117, 21);
            this.level_Space.TabIndex = 32;
            // 
            // freq_Mark
            // 
            this.freq_Mark.Location = new System.Drawing.Point(176, 19);
            this.freq_Mark.Name = "freq_Mark";
            this.freq_Mark.Size = new System.Drawing.Size(69, 23);
            this.freq_Mark.TabIndex = 34;
            // 
            // FSKGen
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.gb_Message);
            this.Controls.Add(this.gp_PhysicalSettings);
            this.Name = "FSKGen";
            this.Size = new System.Drawing.Size(550, 256);
            this.Load += new System.EventHandler(this.FSKGenCtrl_Load);
            this.gp_PhysicalSettings.ResumeLayout(false);
            this.gp_PhysicalSettings.PerformLayout();
            this.gb_Message.ResumeLayout(false);
            this.gb_Message.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private SignalLevelCtrl level_Mark;
        private SignalLevelCtrl level_Space;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private FrequencyCtrl freq_Mark;
        private FrequencyCtrl freq_Space;
        private System.Windows.Forms.Label lbl_Baud;
        private FrequencyCtrl freq_Baud;
        private System.Windows.Forms.GroupBox gp_PhysicalSettings;
        private System.Windows.Forms.GroupBox gb_Message;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox txt_CSBits;
        private System.Windows.Forms.TextBox txt_Markbits;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.TextBox txt_Stopbits;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.TextBox txt_MarkOut;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.RadioButton rb_CallSetup;
        private System.Windows.Forms.RadioButton rb_VMWI;
        private System.Windows.Forms.TextBox txt_CallingName;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.TextBox txt_CallingNumber;
        private System.Windows.Forms.ComboBox cbo_VMWI;
        private System.Windows.Forms.Button btn_Generate;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.ComboBox cbo_MessageFormat;
    }
}
