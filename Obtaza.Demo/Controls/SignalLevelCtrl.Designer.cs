namespace Obtaza.Controls
{
    partial class SignalLevelCtrl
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
            this.txt_Level = new System.Windows.Forms.TextBox();
            this.cbo_Units = new System.Windows.Forms.ComboBox();
            this.SuspendLayout();
            // 
            // txt_Level
            // 
            this.txt_Level.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txt_Level.Location = new System.Drawing.Point(0, 0);
            this.txt_Level.Name = "txt_Level";
            this.txt_Level.Size = new System.Drawing.Size(78, 20);
            this.txt_Level.TabIndex = 0;
            // 
            // cbo_Units
            // 
            this.cbo_Units.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.cbo_Units.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Units.FormattingEnabled = true;
            this.cbo_Units.Location = new System.Drawing.Point(80, 0);
            this.cbo_Units.Name = "cbo_Units";
            this.cbo_Units.Size = new System.Drawing.Size(56, 21);
            this.cbo_Units.TabIndex = 1;
            // 
            // SignalLevelCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.cbo_Units);
            this.Controls.Add(this.txt_Level);
            this.Name = "SignalLevelCtrl";
            this.Size = new System.Drawing.Size(136, 21);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TextBox txt_Level;
        private System.Windows.Forms.ComboBox cbo_Units;
    }
}
