namespace Obtaza.Controls
{
    partial class NoiseGen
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
            this.gb_Generator = new System.Windows.Forms.GroupBox();
            this.level_Noise = new Obtaza.Controls.SignalLevelCtrl();
            this.btn_Stop = new System.Windows.Forms.Button();
            this.btn_Start = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.gb_Generator.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Generator
            // 
            this.gb_Generator.Controls.Add(this.level_Noise);
            this.gb_Generator.Controls.Add(this.btn_Stop);
            this.gb_Generator.Controls.Add(this.btn_Start);
            this.gb_Generator.Controls.Add(this.label1);
            this.gb_Generator.Location = new System.Drawing.Point(3, 3);
            this.gb_Generator.Name = "gb_Generator";
            this.gb_Generator.Size = new System.Drawing.Size(198, 86);
            this.gb_Generator.TabIndex = 0;
            this.gb_Generator.TabStop = false;
            this.gb_Generator.Text = "Noise Generator";
            // 
            // level_Noise
            // 
            this.level_Noise.Location = new System.Drawing.Point(49, 19);
            this.level_Noise.Name = "level_Noise";
            this.level_Noise.Size = new System.Drawing.Size(136, 21);
            this.level_Noise.TabIndex = 0;
            // 
            // btn_Stop
            // 
            this.btn_Stop.Location = new System.Drawing.Point(128, 52);
            this.btn_Stop.Name = "btn_Stop";
            this.btn_Stop.Size = new System.Drawing.Size(57, 22);
            this.btn_Stop.TabIndex = 2;
            this.btn_Stop.Text = "Stop";
            this.btn_Stop.UseVisualStyleBackColor = true;
            this.btn_Stop.Click += new System.EventHandler(this.btn_Stop_Click);
            // 
            // btn_Start
            // 
            this.btn_Start.Location = new System.Drawing.Point(65, 52);
            this.btn_Start.Name = "btn_Start";
            this.btn_Start.Size = new System.Drawing.Size(57, 22);
            this.btn_Start.TabIndex = 1;
            this.btn_Start.Text = "Start";
            this.btn_Start.UseVisualStyleBackColor = true;
            this.btn_Start.Click += new System.EventHandler(this.btn_Start_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(10, 22);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(33, 13);
            this.label1.TabIndex = 3;
            this.label1.Text = "Level";
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 500;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // NoiseGen
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Generator);
            this.Name = "NoiseGen";
            this.Size = new System.Drawing.Size(206, 94);
            this.gb_Generator.ResumeLayout(false);
            this.gb_Generator.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox gb_Generator;
        private SignalLevelCtrl level_Noise;
        private System.Windows.Forms.Button btn_Stop;
        private System.Windows.Forms.Button btn_Start;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Timer timer_Update;
    }
}
