namespace Obtaza.Controls
{
    partial class AI7280Meter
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
            this.components = new System.ComponentModel.Container();
            this.cbo_ACSpeed = new System.Windows.Forms.ComboBox();
            this.gb_Measurements = new System.Windows.Forms.GroupBox();
            this.lbl_Notched = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.lbl_Freq = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.cbo_Units = new System.Windows.Forms.ComboBox();
            this.lbl_Level = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.gb_DCmeasurements = new System.Windows.Forms.GroupBox();
            this.lbl_Unbalanced = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.lbl_LoopCurrent = new System.Windows.Forms.Label();
            this.label10 = new System.Windows.Forms.Label();
            this.lbl_LineVoltage = new System.Windows.Forms.Label();
            this.label12 = new System.Windows.Forms.Label();
            this.cbo_DCSpeed = new System.Windows.Forms.ComboBox();
            this.gb_Measurements.SuspendLayout();
            this.gb_DCmeasurements.SuspendLayout();
            this.SuspendLayout();
            // 
            // cbo_ACSpeed
            // 
            this.cbo_ACSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_ACSpeed.FormattingEnabled = true;
            this.cbo_ACSpeed.Location = new System.Drawing.Point(70, 22);
            this.cbo_ACSpeed.Name = "cbo_ACSpeed";
            this.cbo_ACSpeed.Size = new System.Drawing.Size(98, 21);
            this.cbo_ACSpeed.TabIndex = 0;
            this.cbo_ACSpeed.SelectedIndexChanged += new System.EventHandler(this.cbo_ACSpeed_SelectedIndexChanged);
            // 
            // gb_Measurements
            // 
            this.gb_Measurements.Controls.Add(this.lbl_Notched);
            this.gb_Measurements.Controls.Add(this.label7);
            this.gb_Measurements.Controls.Add(this.lbl_Freq);
            this.gb_Measurements.Controls.Add(this.label2);
            this.gb_Measurements.Controls.Add(this.label4);
            this.gb_Measurements.Controls.Add(this.label3);
            this.gb_Measurements.Controls.Add(this.cbo_Units);
            this.gb_Measurements.Controls.Add(this.lbl_Level);
            this.gb_Measurements.Controls.Add(this.cbo_ACSpeed);
            this.gb_Measurements.Controls.Add(this.label1);
            this.gb_Measurements.Location = new System.Drawing.Point(3, 3);
            this.gb_Measurements.Name = "gb_Measurements";
            this.gb_Measurements.Size = new System.Drawing.Size(176, 149);
            this.gb_Measurements.TabIndex = 2;
            this.gb_Measurements.TabStop = false;
            this.gb_Measurements.Text = "AC Measurements";
            // 
            // lbl_Notched
            // 
            this.lbl_Notched.AutoSize = true;
            this.lbl_Notched.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Notched.Location = new System.Drawing.Point(67, 122);
            this.lbl_Notched.Name = "lbl_Notched";
            this.lbl_Notched.Size = new System.Drawing.Size(39, 13);
            this.lbl_Notched.TabIndex = 7;
            this.lbl_Notched.Text = "0 Vrms";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(13, 122);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(48, 13);
            this.label7.TabIndex = 6;
            this.label7.Text = "Notched";
            // 
            // lbl_Freq
            // 
            this.lbl_Freq.AutoSize = true;
            this.lbl_Freq.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Freq.Location = new System.Drawing.Point(67, 100);
            this.lbl_Freq.Name = "lbl_Freq";
            this.lbl_Freq.Size = new System.Drawing.Size(29, 13);
            this.lbl_Freq.TabIndex = 5;
            this.lbl_Freq.Text = "0 Hz";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(9, 100);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(57, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "Frequency";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(28, 25);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(38, 13);
            this.label4.TabIndex = 3;
            this.label4.Text = "Speed";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(33, 52);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(31, 13);
            this.label3.TabIndex = 4;
            this.label3.Text = "Units";
            // 
            // cbo_Units
            // 
            this.cbo_Units.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Units.FormattingEnabled = true;
            this.cbo_Units.Location = new System.Drawing.Point(70, 49);
            this.cbo_Units.Name = "cbo_Units";
            this.cbo_Units.Size = new System.Drawing.Size(98, 21);
            this.cbo_Units.TabIndex = 3;
            // 
            // lbl_Level
            // 
            this.lbl_Level.AutoSize = true;
            this.lbl_Level.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Level.Location = new System.Drawing.Point(67, 78);
            this.lbl_Level.Name = "lbl_Level";
            this.lbl_Level.Size = new System.Drawing.Size(39, 13);
            this.lbl_Level.TabIndex = 2;
            this.lbl_Level.Text = "0 Vrms";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(33, 78);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(33, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Level";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(15, 24);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(38, 13);
            this.label5.TabIndex = 4;
            this.label5.Text = "Speed";
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 200;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // gb_DCmeasurements
            // 
            this.gb_DCmeasurements.Controls.Add(this.lbl_Unbalanced);
            this.gb_DCmeasurements.Controls.Add(this.label5);
            this.gb_DCmeasurements.Controls.Add(this.label8);
            this.gb_DCmeasurements.Controls.Add(this.lbl_LoopCurrent);
            this.gb_DCmeasurements.Controls.Add(this.label10);
            this.gb_DCmeasurements.Controls.Add(this.lbl_LineVoltage);
            this.gb_DCmeasurements.Controls.Add(this.label12);
            this.gb_DCmeasurements.Controls.Add(this.cbo_DCSpeed);
            this.gb_DCmeasurements.Location = new System.Drawing.Point(185, 3);
            this.gb_DCmeasurements.Name = "gb_DCmeasurements";
            this.gb_DCmeasurements.Size = new System.Drawing.Size(175, 149);
            this.gb_DCmeasurements.TabIndex = 5;
            this.gb_DCmeasurements.TabStop = false;
            this.gb_DCmeasurements.Text = "DC measurements";
            // 
            // lbl_Unbalanced
            // 
            this.lbl_Unbalanced.AutoSize = true;
            this.lbl_Unbalanced.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Unbalanced.Location = new System.Drawing.Point(92, 94);
            this.lbl_Unbalanced.Name = "lbl_Unbalanced";
            this.lbl_Unbalanced.Size = new System.Drawing.Size(31, 13);
            this.lbl_Unbalanced.TabIndex = 13;
            this.lbl_Unbalanced.Text = "0 mA";
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(18, 94);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(65, 13);
            this.label8.TabIndex = 12;
            this.label8.Text = "Unbalanced";
            // 
            // lbl_LoopCurrent
            // 
            this.lbl_LoopCurrent.AutoSize = true;
            this.lbl_LoopCurrent.ForeColor = System.Drawing.Color.Blue;
            this.lbl_LoopCurrent.Location = new System.Drawing.Point(92, 72);
            this.lbl_LoopCurrent.Name = "lbl_LoopCurrent";
            this.lbl_LoopCurrent.Size = new System.Drawing.Size(31, 13);
            this.lbl_LoopCurrent.TabIndex = 11;
            this.lbl_LoopCurrent.Text = "0 mA";
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(18, 72);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(68, 13);
            this.label10.TabIndex = 9;
            this.label10.Text = "Loop Current";
            // 
            // lbl_LineVoltage
            // 
            this.lbl_LineVoltage.AutoSize = true;
            this.lbl_LineVoltage.ForeColor = System.Drawing.Color.Blue;
            this.lbl_LineVoltage.Location = new System.Drawing.Point(92, 51);
            this.lbl_LineVoltage.Name = "lbl_LineVoltage";
            this.lbl_LineVoltage.Size = new System.Drawing.Size(23, 13);
            this.lbl_LineVoltage.TabIndex = 10;
            this.lbl_LineVoltage.Text = "0 V";
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(20, 51);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(66, 13);
            this.label12.TabIndex = 8;
            this.label12.Text = "Line Voltage";
            // 
            // cbo_DCSpeed
            // 
            this.cbo_DCSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_DCSpeed.FormattingEnabled = true;
            this.cbo_DCSpeed.Location = new System.Drawing.Point(59, 19);
            this.cbo_DCSpeed.Name = "cbo_DCSpeed";
            this.cbo_DCSpeed.Size = new System.Drawing.Size(103, 21);
            this.cbo_DCSpeed.TabIndex = 1;
            this.cbo_DCSpeed.SelectedIndexChanged += new System.EventHandler(this.cbo_DCSpeed_SelectedIndexChanged);
            // 
            // AI7280Meter
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_DCmeasurements);
            this.Controls.Add(this.gb_Measurements);
            this.Name = "AI7280MeterCtrl";
            this.Size = new System.Drawing.Size(566, 316);
            this.gb_Measurements.ResumeLayout(false);
            this.gb_Measurements.PerformLayout();
            this.gb_DCmeasurements.ResumeLayout(false);
            this.gb_DCmeasurements.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ComboBox cbo_ACSpeed;
        private System.Windows.Forms.GroupBox gb_Measurements;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lbl_Level;
        private System.Windows.Forms.Label lbl_Freq;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ComboBox cbo_Units;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Timer timer_Update;
        private System.Windows.Forms.Label lbl_Notched;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.GroupBox gb_DCmeasurements;
        private System.Windows.Forms.ComboBox cbo_DCSpeed;
        private System.Windows.Forms.Label lbl_Unbalanced;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label lbl_LoopCurrent;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label lbl_LineVoltage;
        private System.Windows.Forms.Label label12;
    }
}
