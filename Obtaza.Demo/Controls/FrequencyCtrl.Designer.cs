namespace Obtaza.Controls
{
    partial class FrequencyCtrl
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
            this.txt_Freq = new System.Windows.Forms.TextBox();
            this.lbl_Hz = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // txt_Freq
            // 
            this.txt_Freq.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txt_Freq.Location = new System.Drawing.Point(0, 0);
            this.txt_Freq.Name = "txt_Freq";
            this.txt_Freq.Size = new System.Drawing.Size(53, 20);
            this.txt_Freq.TabIndex = 0;
            // 
            // lbl_Hz
            // 
            this.lbl_Hz.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lbl_Hz.AutoSize = true;
            this.lbl_Hz.Location = new System.Drawing.Point(55, 3);
            this.lbl_Hz.Name = "lbl_Hz";
            this.lbl_Hz.Size = new System.Drawing.Size(20, 13);
            this.lbl_Hz.TabIndex = 1;
            this.lbl_Hz.Text = "Hz";
            // 
            // FrequencyCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lbl_Hz);
            this.Controls.Add(this.txt_Freq);
            this.Name = "FrequencyCtrl";
            this.Size = new System.Drawing.Size(75, 20);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TextBox txt_Freq;
        private System.Windows.Forms.Label lbl_Hz;
    }
}
