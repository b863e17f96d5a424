using System;
using System.Windows.Forms;
using Obtaza.cyneLin;
namespace Obtaza.Controls
{
	partial class AI7280SpecificExamples : System.Windows.Forms.UserControl 
	{         
         private AI7280_CO_Simulator _7280;

		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
      protected override void Dispose( bool disposing ) 
      {
         if( disposing && (components != null) ) 
         {
            components.Dispose();
         }
         base.Dispose( disposing );
      }
        #region Windows Form Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.btn_FrequencySweep = new System.Windows.Forms.Button();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.txt_linger = new System.Windows.Forms.TextBox();
            this.txt_Points = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.btn_Send_CallerID_Ring = new System.Windows.Forms.Button();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.btn_SendCIDWithNoise = new System.Windows.Forms.Button();
            this.btn_CallerID_CustomEncoding = new System.Windows.Forms.Button();
            this.btn_SendCIDBadXSum = new System.Windows.Forms.Button();
            this.btn_SendCasCallerID = new System.Windows.Forms.Button();
            this.freq_Start = new Obtaza.Controls.FrequencyCtrl();
            this.freq_Stop = new Obtaza.Controls.FrequencyCtrl();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.SuspendLayout();
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(16, 31);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(29, 13);
            this.label2.TabIndex = 9;
            this.label2.Text = "Start";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(19, 60);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(26, 13);
            this.label1.TabIndex = 8;
            this.label1.Text = "End";
            // 
            // btn_FrequencySweep
            // 
            this.btn_FrequencySweep.Location = new System.Drawing.Point(64, 140);
            this.btn_FrequencySweep.Name = "btn_FrequencySweep";
            this.btn_FrequencySweep.Size = new System.Drawing.Size(56, 25);
            this.btn_FrequencySweep.TabIndex = 5;
            this.btn_FrequencySweep.Text = "Sweep";
            this.btn_FrequencySweep.UseVisualStyleBackColor = true;
            this.btn_FrequencySweep.Click += new System.EventHandler(this.btn_FrequencySweep_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.txt_linger);
            this.groupBox1.Controls.Add(this.txt_Points);
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Controls.Add(this.freq_Start);
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.btn_FrequencySweep);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.freq_Stop);
            this.groupBox1.Location = new System.Drawing.Point(12, 3);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(163, 174);
            this.groupBox1.TabIndex = 10;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Frequency Sweep";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(124, 117);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(20, 13);
            this.label5.TabIndex = 14;
            this.label5.Text = "ms";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(19, 117);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(36, 13);
            this.label4.TabIndex = 13;
            this.label4.Text = "Linger";
            // 
            // txt_linger
            // 
            this.txt_linger.Location = new System.Drawing.Point(64, 114);
            this.txt_linger.Name = "txt_linger";
            this.txt_linger.Size = new System.Drawing.Size(56, 20);
            this.txt_linger.TabIndex = 12;
            this.txt_linger.Text = "1000";
            this.txt_linger.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // txt_Points
            // 
            this.txt_Points.Location = new System.Drawing.Point(64, 88);
            this.txt_Points.Name = "txt_Points";
            this.txt_Points.Size = new System.Drawing.Size(56, 20);
            this.txt_Points.TabIndex = 11;
            this.txt_Points.Text = "10";
            this.txt_Points.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(19, 91);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(36, 13);
            this.label3.TabIndex = 10;
            this.label3.Text = "Points";
            // 
            // btn_Send_CallerID_Ring
            // 
            this.btn_Send_CallerID_Ring.Location = new System.Drawing.Point(15, 19);
            this.btn_Send_CallerID_Ring.Name = "btn_Send_CallerID_Ring";
            this.btn_Send_CallerID_Ring.Size = new System.Drawing.Size(207, 24);
            this.btn_Send_CallerID_Ring.TabIndex = 11;
            this.btn_Send_CallerID_Ring.Text = "Send CallerID after Ring";
            this.btn_Send_CallerID_Ring.UseVisualStyleBackColor = true;
            this.btn_Send_CallerID_Ring.Click += new System.EventHandler(this.btn_Send_CallerID_Ring_Click);
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.btn_SendCIDWithNoise);
            this.groupBox2.Controls.Add(this.btn_CallerID_CustomEncoding);
            this.groupBox2.Controls.Add(this.btn_SendCIDBadXSum);
            this.groupBox2.Controls.Add(this.btn_SendCasCallerID);
            this.groupBox2.Controls.Add(this.btn_Send_CallerID_Ring);
            this.groupBox2.Location = new System.Drawing.Point(192, 3);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(237, 174);
            this.groupBox2.TabIndex = 12;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Caller ID";
            // 
            // btn_SendCIDWithNoise
            // 
            this.btn_SendCIDWithNoise.Location = new System.Drawing.Point(15, 139);
            this.btn_SendCIDWithNoise.Name = "btn_SendCIDWithNoise";
            this.btn_SendCIDWithNoise.Size = new System.Drawing.Size(207, 24);
            this.btn_SendCIDWithNoise.TabIndex = 15;
            this.btn_SendCIDWithNoise.Text = "Send CallerID with Noise";
            this.btn_SendCIDWithNoise.UseVisualStyleBackColor = true;
            this.btn_SendCIDWithNoise.Click += new System.EventHandler(this.btn_SendCIDWithNoise_Click);
            // 
            // btn_CallerID_CustomEncoding
            // 
            this.btn_CallerID_CustomEncoding.Location = new System.Drawing.Point(15, 109);
            this.btn_CallerID_CustomEncoding.Name = "btn_CallerID_CustomEncoding";
            this.btn_CallerID_CustomEncoding.Size = new System.Drawing.Size(207, 24);
            this.btn_CallerID_CustomEncoding.TabIndex = 14;
            this.btn_CallerID_CustomEncoding.Text = "Send CallerID with stop bit stuffing";
            this.btn_CallerID_CustomEncoding.UseVisualStyleBackColor = true;
            this.btn_CallerID_CustomEncoding.Click += new System.EventHandler(this.btn_CallerID_CustomEncoding_Click);
            // 
            // btn_SendCIDBadXSum
            // 
            this.btn_SendCIDBadXSum.Location = new System.Drawing.Point(15, 79);
            this.btn_SendCIDBadXSum.Name = "btn_SendCIDBadXSum";
            this.btn_SendCIDBadXSum.Size = new System.Drawing.Size(207, 24);
            this.btn_SendCIDBadXSum.TabIndex = 13;
            this.btn_SendCIDBadXSum.Text = "Send CallerID with Bad Checksum";
            this.btn_SendCIDBadXSum.UseVisualStyleBackColor = true;
            this.btn_SendCIDBadXSum.Click += new System.EventHandler(this.btn_SendCIDBadXSum_Click);
            // 
            // btn_SendCasCallerID
            // 
            this.btn_SendCasCallerID.Location = new System.Drawing.Point(15, 49);
            this.btn_SendCasCallerID.Name = "btn_SendCasCallerID";
            this.btn_SendCasCallerID.Size = new System.Drawing.Size(207, 24);
            this.btn_SendCasCallerID.TabIndex = 12;
            this.btn_SendCasCallerID.Text = "Send CAS +Caller ID";
            this.btn_SendCasCallerID.UseVisualStyleBackColor = true;
            this.btn_SendCasCallerID.Click += new System.EventHandler(this.btn_SendCASCallerID_Click);
            // 
            // freq_Start
            // 
            this.freq_Start.Location = new System.Drawing.Point(64, 31);
            this.freq_Start.Name = "freq_Start";
            this.freq_Start.Size = new System.Drawing.Size(80, 23);
            this.freq_Start.TabIndex = 6;
            // 
            // freq_Stop
            // 
            this.freq_Stop.Location = new System.Drawing.Point(64, 59);
            this.freq_Stop.Name = "freq_Stop";
            this.freq_Stop.Size = new System.Drawing.Size(80, 23);
            this.freq_Stop.TabIndex = 7;
            // 
            // AI7280SpecificExamples
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox1);
            this.Name = "AI7280SpecificExamples";
            this.Size = new System.Drawing.Size(451, 192);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        private Label label1;
        private Label label2;
        private FrequencyCtrl freq_Stop;
        private FrequencyCtrl freq_Start;
        private Button btn_FrequencySweep;
        private GroupBox groupBox1;
        private Button btn_Send_CallerID_Ring;
        private GroupBox groupBox2;
        private Label label5;
        private Label label4;
        private TextBox txt_linger;
        private TextBox txt_Points;
        private Label label3;
        private Button btn_SendCasCallerID;
        private Button btn_SendCIDBadXSum;
        private Button btn_CallerID_CustomEncoding;
        private Button btn_SendCIDWithNoise;
    }
}
