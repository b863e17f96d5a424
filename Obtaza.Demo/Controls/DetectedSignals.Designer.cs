namespace Obtaza.Controls
{
    partial class DetectedSignals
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
            this.gb_Detected = new System.Windows.Forms.GroupBox();
            this.lst_Signals = new System.Windows.Forms.ListBox();
            this.btn_Clear = new System.Windows.Forms.Button();
            this.chk_Enable = new System.Windows.Forms.CheckBox();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.gb_Detected.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Detected
            // 
            this.gb_Detected.Controls.Add(this.lst_Signals);
            this.gb_Detected.Controls.Add(this.btn_Clear);
            this.gb_Detected.Controls.Add(this.chk_Enable);
            this.gb_Detected.Location = new System.Drawing.Point(3, 3);
            this.gb_Detected.Name = "gb_Detected";
            this.gb_Detected.Size = new System.Drawing.Size(632, 266);
            this.gb_Detected.TabIndex = 0;
            this.gb_Detected.TabStop = false;
            this.gb_Detected.Text = "Detected Signals";
            // 
            // lst_Signals
            // 
            this.lst_Signals.FormattingEnabled = true;
            this.lst_Signals.Location = new System.Drawing.Point(12, 48);
            this.lst_Signals.Name = "lst_Signals";
            this.lst_Signals.Size = new System.Drawing.Size(608, 199);
            this.lst_Signals.TabIndex = 2;
            // 
            // btn_Clear
            // 
            this.btn_Clear.Location = new System.Drawing.Point(545, 17);
            this.btn_Clear.Name = "btn_Clear";
            this.btn_Clear.Size = new System.Drawing.Size(75, 23);
            this.btn_Clear.TabIndex = 1;
            this.btn_Clear.Text = "Clear";
            this.btn_Clear.UseVisualStyleBackColor = true;
            this.btn_Clear.Click += new System.EventHandler(this.btn_Clear_Click);
            // 
            // chk_Enable
            // 
            this.chk_Enable.AutoSize = true;
            this.chk_Enable.Location = new System.Drawing.Point(12, 21);
            this.chk_Enable.Name = "chk_Enable";
            this.chk_Enable.Size = new System.Drawing.Size(98, 17);
            this.chk_Enable.TabIndex = 0;
            this.chk_Enable.Text = "Enable logging";
            this.chk_Enable.UseVisualStyleBackColor = true;
            this.chk_Enable.CheckedChanged += new System.EventHandler(this.chk_Enable_CheckedChanged);
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 250;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // DetectedSignals
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Detected);
            this.Name = "DetectedSignals";
            this.Size = new System.Drawing.Size(638, 272);
            this.gb_Detected.ResumeLayout(false);
            this.gb_Detected.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox gb_Detected;
        private System.Windows.Forms.ListBox lst_Signals;
        private System.Windows.Forms.Button btn_Clear;
        private System.Windows.Forms.CheckBox chk_Enable;
        private System.Windows.Forms.Timer timer_Update;
    }
}
