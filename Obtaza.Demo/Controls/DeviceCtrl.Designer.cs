namespace Obtaza.Controls
{
    partial class DeviceCtrl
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
        private void InitializeComponent()
        {
            this.txt_ConnectSerial = new System.Windows.Forms.TextBox();
            this.rb_ConnectToSerial = new System.Windows.Forms.RadioButton();
            this.rb_ConnectToAnything = new System.Windows.Forms.RadioButton();
            this.btn_Disconnect = new System.Windows.Forms.Button();
            this.btn_Connect = new System.Windows.Forms.Button();
            this.tab_General = new System.Windows.Forms.TabPage();
            this.tab_Main = new System.Windows.Forms.TabControl();
            this.gb_Status = new System.Windows.Forms.GroupBox();
            this.gb_Info = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.lbl_Serial = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.lbl_FirmwareVersion = new System.Windows.Forms.Label();
            this.GenCtrl = new Obtaza.Controls.General();
            this.tab_General.SuspendLayout();
            this.tab_Main.SuspendLayout();
            this.gb_Info.SuspendLayout();
            this.SuspendLayout();
            // 
            // txt_ConnectSerial
            // 
            this.txt_ConnectSerial.Location = new System.Drawing.Point(81, 60);
            this.txt_ConnectSerial.Name = "txt_ConnectSerial";
            this.txt_ConnectSerial.Size = new System.Drawing.Size(72, 20);
            this.txt_ConnectSerial.TabIndex = 14;
            // 
            // rb_ConnectToSerial
            // 
            this.rb_ConnectToSerial.AutoSize = true;
            this.rb_ConnectToSerial.Location = new System.Drawing.Point(24, 61);
            this.rb_ConnectToSerial.Name = "rb_ConnectToSerial";
            this.rb_ConnectToSerial.Size = new System.Drawing.Size(56, 17);
            this.rb_ConnectToSerial.TabIndex = 13;
            this.rb_ConnectToSerial.Text = "serial#";
            this.rb_ConnectToSerial.UseVisualStyleBackColor = true;
            // 
            // rb_ConnectToAnything
            // 
            this.rb_ConnectToAnything.AutoSize = true;
            this.rb_ConnectToAnything.Checked = true;
            this.rb_ConnectToAnything.Location = new System.Drawing.Point(24, 41);
            this.rb_ConnectToAnything.Name = "rb_ConnectToAnything";
            this.rb_ConnectToAnything.Size = new System.Drawing.Size(119, 17);
            this.rb_ConnectToAnything.TabIndex = 12;
            this.rb_ConnectToAnything.TabStop = true;
            this.rb_ConnectToAnything.Text = "to any available unit";
            this.rb_ConnectToAnything.UseVisualStyleBackColor = true;
            // 
            // btn_Disconnect
            // 
            this.btn_Disconnect.Location = new System.Drawing.Point(14, 84);
            this.btn_Disconnect.Name = "btn_Disconnect";
            this.btn_Disconnect.Size = new System.Drawing.Size(139, 25);
            this.btn_Disconnect.TabIndex = 10;
            this.btn_Disconnect.Text = "Disconnect";
            this.btn_Disconnect.UseVisualStyleBackColor = true;
            this.btn_Disconnect.Click += new System.EventHandler(this.btn_Disconnect_Click);
            // 
            // btn_Connect
            // 
            this.btn_Connect.Location = new System.Drawing.Point(14, 10);
            this.btn_Connect.Name = "btn_Connect";
            this.btn_Connect.Size = new System.Drawing.Size(139, 25);
            this.btn_Connect.TabIndex = 9;
            this.btn_Connect.Text = "Connect";
            this.btn_Connect.UseVisualStyleBackColor = true;
            this.btn_Connect.Click += new System.EventHandler(this.btn_Connect_Click);
            // 
            // tab_General
            // 
            this.tab_General.Controls.Add(this.GenCtrl);
            this.tab_General.Location = new System.Drawing.Point(4, 22);
            this.tab_General.Name = "tab_General";
            this.tab_General.Padding = new System.Windows.Forms.Padding(3);
            this.tab_General.Size = new System.Drawing.Size(758, 329);
            this.tab_General.TabIndex = 0;
            this.tab_General.Text = "General";
            this.tab_General.UseVisualStyleBackColor = true;
            // 
            // tab_Main
            // 
            this.tab_Main.Controls.Add(this.tab_General);
            this.tab_Main.Enabled = false;
            this.tab_Main.Location = new System.Drawing.Point(14, 120);
            this.tab_Main.Multiline = true;
            this.tab_Main.Name = "tab_Main";
            this.tab_Main.SelectedIndex = 0;
            this.tab_Main.Size = new System.Drawing.Size(766, 355);
            this.tab_Main.TabIndex = 11;
            // 
            // gb_Status
            // 
            this.gb_Status.Location = new System.Drawing.Point(336, 6);
            this.gb_Status.Name = "gb_Status";
            this.gb_Status.Size = new System.Drawing.Size(440, 103);
            this.gb_Status.TabIndex = 15;
            this.gb_Status.TabStop = false;
            this.gb_Status.Text = "Status";
            // 
            // gb_Info
            // 
            this.gb_Info.Controls.Add(this.lbl_FirmwareVersion);
            this.gb_Info.Controls.Add(this.label2);
            this.gb_Info.Controls.Add(this.lbl_Serial);
            this.gb_Info.Controls.Add(this.label1);
            this.gb_Info.Location = new System.Drawing.Point(159, 6);
            this.gb_Info.Name = "gb_Info";
            this.gb_Info.Size = new System.Drawing.Size(162, 103);
            this.gb_Info.TabIndex = 16;
            this.gb_Info.TabStop = false;
            this.gb_Info.Text = "Info";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(31, 16);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(36, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Serial:";
            // 
            // lbl_Serial
            // 
            this.lbl_Serial.AutoSize = true;
            this.lbl_Serial.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Serial.Location = new System.Drawing.Point(76, 16);
            this.lbl_Serial.Name = "lbl_Serial";
            this.lbl_Serial.Size = new System.Drawing.Size(67, 13);
            this.lbl_Serial.TabIndex = 1;
            this.lbl_Serial.Text = "(unavailable)";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(15, 35);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(52, 13);
            this.label2.TabIndex = 2;
            this.label2.Text = "Firmware:";
            // 
            // lbl_FirmwareVersion
            // 
            this.lbl_FirmwareVersion.AutoSize = true;
            this.lbl_FirmwareVersion.ForeColor = System.Drawing.Color.Blue;
            this.lbl_FirmwareVersion.Location = new System.Drawing.Point(76, 35);
            this.lbl_FirmwareVersion.Name = "lbl_FirmwareVersion";
            this.lbl_FirmwareVersion.Size = new System.Drawing.Size(67, 13);
            this.lbl_FirmwareVersion.TabIndex = 3;
            this.lbl_FirmwareVersion.Text = "(unavailable)";
            // 
            // GenCtrl
            // 
            this.GenCtrl.Location = new System.Drawing.Point(6, 6);
            this.GenCtrl.Name = "GenCtrl";
            this.GenCtrl.Size = new System.Drawing.Size(682, 179);
            this.GenCtrl.TabIndex = 0;
            // 
            // DeviceCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Info);
            this.Controls.Add(this.gb_Status);
            this.Controls.Add(this.txt_ConnectSerial);
            this.Controls.Add(this.rb_ConnectToSerial);
            this.Controls.Add(this.rb_ConnectToAnything);
            this.Controls.Add(this.tab_Main);
            this.Controls.Add(this.btn_Disconnect);
            this.Controls.Add(this.btn_Connect);
            this.Name = "DeviceCtrl";
            this.Size = new System.Drawing.Size(814, 493);
            this.Load += new System.EventHandler(this.DeviceCtrl_Load);
            this.tab_General.ResumeLayout(false);
            this.tab_Main.ResumeLayout(false);
            this.gb_Info.ResumeLayout(false);
            this.gb_Info.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.RadioButton rb_ConnectToSerial;
        private System.Windows.Forms.RadioButton rb_ConnectToAnything;
        private System.Windows.Forms.Button btn_Disconnect;
        private System.Windows.Forms.Button btn_Connect;
        private General GenCtrl;
        protected internal System.Windows.Forms.TabControl tab_Main;
        protected System.Windows.Forms.TextBox txt_ConnectSerial;
        protected System.Windows.Forms.GroupBox gb_Status;
        protected System.Windows.Forms.TabPage tab_General;
        private System.Windows.Forms.GroupBox gb_Info;
        private System.Windows.Forms.Label lbl_FirmwareVersion;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label lbl_Serial;
        private System.Windows.Forms.Label label1;
    }
}
