namespace Obtaza.Controls {
    partial class AI7280ACRecord {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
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
            this.components = new System.ComponentModel.Container();
            this.gb_Recorder = new System.Windows.Forms.GroupBox();
            this.lbl_Status = new System.Windows.Forms.Label();
            this.btn_DownloadAC = new System.Windows.Forms.Button();
            this.label11 = new System.Windows.Forms.Label();
            this.label15 = new System.Windows.Forms.Label();
            this.txt_SampleCount = new System.Windows.Forms.TextBox();
            this.label14 = new System.Windows.Forms.Label();
            this.cbo_Mode = new System.Windows.Forms.ComboBox();
            this.cbo_SampleRates = new System.Windows.Forms.ComboBox();
            this.btn_Stop = new System.Windows.Forms.Button();
            this.btn_Record = new System.Windows.Forms.Button();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.gb_Recorder.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Recorder
            // 
            this.gb_Recorder.Controls.Add(this.lbl_Status);
            this.gb_Recorder.Controls.Add(this.btn_DownloadAC);
            this.gb_Recorder.Controls.Add(this.label11);
            this.gb_Recorder.Controls.Add(this.label15);
            this.gb_Recorder.Controls.Add(this.txt_SampleCount);
            this.gb_Recorder.Controls.Add(this.label14);
            this.gb_Recorder.Controls.Add(this.cbo_Mode);
            this.gb_Recorder.Controls.Add(this.cbo_SampleRates);
            this.gb_Recorder.Controls.Add(this.btn_Stop);
            this.gb_Recorder.Controls.Add(this.btn_Record);
            this.gb_Recorder.Location = new System.Drawing.Point(3, 3);
            this.gb_Recorder.Name = "gb_Recorder";
            this.gb_Recorder.Size = new System.Drawing.Size(462, 120);
            this.gb_Recorder.TabIndex = 23;
            this.gb_Recorder.TabStop = false;
            this.gb_Recorder.Text = "AC Recording";
            // 
            // lbl_Status
            // 
            this.lbl_Status.AutoSize = true;
            this.lbl_Status.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbl_Status.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Status.Location = new System.Drawing.Point(82, 27);
            this.lbl_Status.Name = "lbl_Status";
            this.lbl_Status.Size = new System.Drawing.Size(24, 13);
            this.lbl_Status.TabIndex = 2;
            this.lbl_Status.Text = "Idle";
            this.lbl_Status.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // btn_DownloadAC
            // 
            this.btn_DownloadAC.Location = new System.Drawing.Point(107, 85);
            this.btn_DownloadAC.Name = "btn_DownloadAC";
            this.btn_DownloadAC.Size = new System.Drawing.Size(83, 24);
            this.btn_DownloadAC.TabIndex = 21;
            this.btn_DownloadAC.Text = "Download";
            this.btn_DownloadAC.UseVisualStyleBackColor = true;
            this.btn_DownloadAC.Click += new System.EventHandler(this.btn_DownloadAC_Click);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(36, 27);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(40, 13);
            this.label11.TabIndex = 0;
            this.label11.Text = "Status:";
            // 
            // label15
            // 
            this.label15.AutoSize = true;
            this.label15.Location = new System.Drawing.Point(403, 58);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(45, 13);
            this.label15.TabIndex = 20;
            this.label15.Text = "samples";
            // 
            // txt_SampleCount
            // 
            this.txt_SampleCount.Location = new System.Drawing.Point(314, 55);
            this.txt_SampleCount.Name = "txt_SampleCount";
            this.txt_SampleCount.Size = new System.Drawing.Size(83, 20);
            this.txt_SampleCount.TabIndex = 19;
            this.txt_SampleCount.Text = "0";
            this.txt_SampleCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label14
            // 
            this.label14.AutoSize = true;
            this.label14.Location = new System.Drawing.Point(283, 58);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(34, 13);
            this.label14.TabIndex = 18;
            this.label14.Text = "up to ";
            // 
            // cbo_Mode
            // 
            this.cbo_Mode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Mode.FormattingEnabled = true;
            this.cbo_Mode.Location = new System.Drawing.Point(107, 55);
            this.cbo_Mode.Name = "cbo_Mode";
            this.cbo_Mode.Size = new System.Drawing.Size(94, 21);
            this.cbo_Mode.TabIndex = 17;
            // 
            // cbo_SampleRates
            // 
            this.cbo_SampleRates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_SampleRates.FormattingEnabled = true;
            this.cbo_SampleRates.Location = new System.Drawing.Point(204, 55);
            this.cbo_SampleRates.Name = "cbo_SampleRates";
            this.cbo_SampleRates.Size = new System.Drawing.Size(73, 21);
            this.cbo_SampleRates.TabIndex = 15;
            // 
            // btn_Stop
            // 
            this.btn_Stop.Location = new System.Drawing.Point(18, 85);
            this.btn_Stop.Name = "btn_Stop";
            this.btn_Stop.Size = new System.Drawing.Size(83, 24);
            this.btn_Stop.TabIndex = 14;
            this.btn_Stop.Text = "Stop";
            this.btn_Stop.UseVisualStyleBackColor = true;
            this.btn_Stop.Click += new System.EventHandler(this.btn_Stop_Click);
            // 
            // btn_Record
            // 
            this.btn_Record.Location = new System.Drawing.Point(18, 55);
            this.btn_Record.Name = "btn_Record";
            this.btn_Record.Size = new System.Drawing.Size(83, 24);
            this.btn_Record.TabIndex = 13;
            this.btn_Record.Text = "Record";
            this.btn_Record.UseVisualStyleBackColor = true;
            this.btn_Record.Click += new System.EventHandler(this.btn_Record_Click);
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 500;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // AI7280ACRecord
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Recorder);
            this.Name = "AI7280ACRecordCtrl";
            this.Size = new System.Drawing.Size(502, 160);
            this.gb_Recorder.ResumeLayout(false);
            this.gb_Recorder.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox gb_Recorder;
        private System.Windows.Forms.Label lbl_Status;
        private System.Windows.Forms.Button btn_DownloadAC;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.TextBox txt_SampleCount;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.ComboBox cbo_Mode;
        private System.Windows.Forms.ComboBox cbo_SampleRates;
        private System.Windows.Forms.Button btn_Stop;
        private System.Windows.Forms.Button btn_Record;
        private System.Windows.Forms.Timer timer_Update;
    }
}
