namespace Obtaza.Controls
{
    partial class General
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
            this.gb_Device = new System.Windows.Forms.GroupBox();
            this.lbl_ConnectedVia = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.lbl_UnitID = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.lbl_Model = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.btn_Debug = new System.Windows.Forms.Button();
            this.btn_ResetToDefaults = new System.Windows.Forms.Button();
            this.gb_Device.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Device
            // 
            this.gb_Device.Controls.Add(this.lbl_ConnectedVia);
            this.gb_Device.Controls.Add(this.label3);
            this.gb_Device.Controls.Add(this.lbl_UnitID);
            this.gb_Device.Controls.Add(this.label2);
            this.gb_Device.Controls.Add(this.lbl_Model);
            this.gb_Device.Controls.Add(this.label1);
            this.gb_Device.Controls.Add(this.btn_Debug);
            this.gb_Device.Controls.Add(this.btn_ResetToDefaults);
            this.gb_Device.Location = new System.Drawing.Point(7, 3);
            this.gb_Device.Name = "gb_Device";
            this.gb_Device.Size = new System.Drawing.Size(636, 170);
            this.gb_Device.TabIndex = 0;
            this.gb_Device.TabStop = false;
            this.gb_Device.Text = "Device";
            // 
            // lbl_ConnectedVia
            // 
            this.lbl_ConnectedVia.AutoSize = true;
            this.lbl_ConnectedVia.ForeColor = System.Drawing.Color.Blue;
            this.lbl_ConnectedVia.Location = new System.Drawing.Point(100, 68);
            this.lbl_ConnectedVia.Name = "lbl_ConnectedVia";
            this.lbl_ConnectedVia.Size = new System.Drawing.Size(67, 13);
            this.lbl_ConnectedVia.TabIndex = 5;
            this.lbl_ConnectedVia.Text = "(unavailable)";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(14, 68);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(80, 13);
            this.label3.TabIndex = 4;
            this.label3.Text = "Connected via:";
            // 
            // lbl_UnitID
            // 
            this.lbl_UnitID.AutoSize = true;
            this.lbl_UnitID.ForeColor = System.Drawing.Color.Blue;
            this.lbl_UnitID.Location = new System.Drawing.Point(100, 45);
            this.lbl_UnitID.Name = "lbl_UnitID";
            this.lbl_UnitID.Size = new System.Drawing.Size(67, 13);
            this.lbl_UnitID.TabIndex = 3;
            this.lbl_UnitID.Text = "(unavailable)";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(49, 45);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(45, 13);
            this.label2.TabIndex = 2;
            this.label2.Text = "Unit ID:";
            // 
            // lbl_Model
            // 
            this.lbl_Model.AutoSize = true;
            this.lbl_Model.ForeColor = System.Drawing.Color.Blue;
            this.lbl_Model.Location = new System.Drawing.Point(100, 22);
            this.lbl_Model.Name = "lbl_Model";
            this.lbl_Model.Size = new System.Drawing.Size(67, 13);
            this.lbl_Model.TabIndex = 1;
            this.lbl_Model.Text = "(unavailable)";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(55, 22);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(39, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Model:";
            // 
            // btn_Debug
            // 
            this.btn_Debug.Enabled = false;
            this.btn_Debug.Location = new System.Drawing.Point(176, 98);
            this.btn_Debug.Name = "btn_Debug";
            this.btn_Debug.Size = new System.Drawing.Size(145, 30);
            this.btn_Debug.TabIndex = 7;
            this.btn_Debug.Text = "Debug Window";
            this.btn_Debug.UseVisualStyleBackColor = true;
            this.btn_Debug.Click += new System.EventHandler(this.btn_Debug_Click);
            // 
            // btn_ResetToDefaults
            // 
            this.btn_ResetToDefaults.Enabled = false;
            this.btn_ResetToDefaults.Location = new System.Drawing.Point(17, 98);
            this.btn_ResetToDefaults.Name = "btn_ResetToDefaults";
            this.btn_ResetToDefaults.Size = new System.Drawing.Size(145, 30);
            this.btn_ResetToDefaults.TabIndex = 6;
            this.btn_ResetToDefaults.Text = "Reset to Default Settings";
            this.btn_ResetToDefaults.UseVisualStyleBackColor = true;
            this.btn_ResetToDefaults.Click += new System.EventHandler(this.btn_ResetToDefaults_Click);
            // 
            // General
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_Device);
            this.Name = "General";
            this.Size = new System.Drawing.Size(682, 179);
            this.gb_Device.ResumeLayout(false);
            this.gb_Device.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox gb_Device;
        private System.Windows.Forms.Label lbl_ConnectedVia;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label lbl_UnitID;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label lbl_Model;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button btn_Debug;
        private System.Windows.Forms.Button btn_ResetToDefaults;
    }
}
