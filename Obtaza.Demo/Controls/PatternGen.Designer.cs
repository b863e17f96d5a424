namespace Obtaza.Controls
{
    partial class PatternGen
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
            this.gb_Generator = new System.Windows.Forms.GroupBox();
            this.btn_Stop = new System.Windows.Forms.Button();
            this.btn_Generate = new System.Windows.Forms.Button();
            this.cbo_Pattern = new System.Windows.Forms.ComboBox();
            this.cbo_Signal = new System.Windows.Forms.ComboBox();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.gb_Generator.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Generator
            // 
            this.gb_Generator.Controls.Add(this.btn_Stop);
            this.gb_Generator.Controls.Add(this.btn_Generate);
            this.gb_Generator.Controls.Add(this.cbo_Pattern);
            this.gb_Generator.Controls.Add(this.cbo_Signal);
            this.gb_Generator.Controls.Add(this.label2);
            this.gb_Generator.Controls.Add(this.label1);
            this.gb_Generator.Location = new System.Drawing.Point(3, 3);
            this.gb_Generator.Name = "gb_Generator";
            this.gb_Generator.Size = new System.Drawing.Size(336, 112);
            this.gb_Generator.TabIndex = 0;
            this.gb_Generator.TabStop = false;
            this.gb_Generator.Text = "Pattern Generator";
            // 
            // btn_Stop
            // 
            this.btn_Stop.Location = new System.Drawing.Point(161, 77);
            this.btn_Stop.Name = "btn_Stop";
            this.btn_Stop.Size = new System.Drawing.Size(75, 23);
            this.btn_Stop.TabIndex = 3;
            this.btn_Stop.Text = "Stop";
            this.btn_Stop.UseVisualStyleBackColor = true;
            this.btn_Stop.Click += new System.EventHandler(this.btn_Stop_Click);
            // 
            // btn_Generate
            // 
            this.btn_Generate.Location = new System.Drawing.Point(80, 77);
            this.btn_Generate.Name = "btn_Generate";
            this.btn_Generate.Size = new System.Drawing.Size(75, 23);
            this.btn_Generate.TabIndex = 2;
            this.btn_Generate.Text = "Generate";
            this.btn_Generate.UseVisualStyleBackColor = true;
            this.btn_Generate.Click += new System.EventHandler(this.btn_Generate_Click);
            // 
            // cbo_Pattern
            // 
            this.cbo_Pattern.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Pattern.FormattingEnabled = true;
            this.cbo_Pattern.Location = new System.Drawing.Point(80, 46);
            this.cbo_Pattern.Name = "cbo_Pattern";
            this.cbo_Pattern.Size = new System.Drawing.Size(240, 21);
            this.cbo_Pattern.TabIndex = 1;
            // 
            // cbo_Signal
            // 
            this.cbo_Signal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Signal.FormattingEnabled = true;
            this.cbo_Signal.Location = new System.Drawing.Point(80, 19);
            this.cbo_Signal.Name = "cbo_Signal";
            this.cbo_Signal.Size = new System.Drawing.Size(240, 21);
            this.cbo_Signal.TabIndex = 0;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 49);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(50, 13);
            this.label2.TabIndex = 5;
            this.label2.Text = "Cadence";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 22);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(36, 13);
            this.label1.TabIndex = 4;
            this.label1.Text = "Signal";
            // 
            // PatternGen
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Generator);
            this.Name = "PatternGen";
            this.Size = new System.Drawing.Size(731, 302);
            this.gb_Generator.ResumeLayout(false);
            this.gb_Generator.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox gb_Generator;
        private System.Windows.Forms.Button btn_Stop;
        private System.Windows.Forms.Button btn_Generate;
        private System.Windows.Forms.ComboBox cbo_Pattern;
        private System.Windows.Forms.ComboBox cbo_Signal;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
    }
}
