namespace Obtaza.Controls
{
    partial class PulseDialing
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
            this.gb_PulseDial = new System.Windows.Forms.GroupBox();
            this.btn_Dial = new System.Windows.Forms.Button();
            this.txt_Digit = new System.Windows.Forms.TextBox();
            this.txt_Break = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.txt_Make = new System.Windows.Forms.TextBox();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.gb_PulseDial.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_PulseDial
            // 
            this.gb_PulseDial.Controls.Add(this.label2);
            this.gb_PulseDial.Controls.Add(this.txt_Make);
            this.gb_PulseDial.Controls.Add(this.label1);
            this.gb_PulseDial.Controls.Add(this.txt_Break);
            this.gb_PulseDial.Controls.Add(this.txt_Digit);
            this.gb_PulseDial.Controls.Add(this.btn_Dial);
            this.gb_PulseDial.Location = new System.Drawing.Point(13, 3);
            this.gb_PulseDial.Name = "gb_PulseDial";
            this.gb_PulseDial.Size = new System.Drawing.Size(369, 92);
            this.gb_PulseDial.TabIndex = 0;
            this.gb_PulseDial.TabStop = false;
            this.gb_PulseDial.Text = "Pulse Dialing";
            // 
            // btn_Dial
            // 
            this.btn_Dial.Location = new System.Drawing.Point(20, 19);
            this.btn_Dial.Name = "btn_Dial";
            this.btn_Dial.Size = new System.Drawing.Size(90, 25);
            this.btn_Dial.TabIndex = 0;
            this.btn_Dial.Text = "Dial";
            this.btn_Dial.UseVisualStyleBackColor = true;
            this.btn_Dial.Click += new System.EventHandler(this.btn_Dial_Click);
            // 
            // txt_Digit
            // 
            this.txt_Digit.Location = new System.Drawing.Point(116, 22);
            this.txt_Digit.MaxLength = 1;
            this.txt_Digit.Name = "txt_Digit";
            this.txt_Digit.Size = new System.Drawing.Size(37, 20);
            this.txt_Digit.TabIndex = 1;
            this.txt_Digit.Text = "1";
            this.txt_Digit.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // txt_Break
            // 
            this.txt_Break.Location = new System.Drawing.Point(242, 22);
            this.txt_Break.Name = "txt_Break";
            this.txt_Break.Size = new System.Drawing.Size(37, 20);
            this.txt_Break.TabIndex = 2;
            this.txt_Break.Text = "65";
            this.txt_Break.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(179, 25);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(57, 13);
            this.label1.TabIndex = 3;
            this.label1.Text = "Break (ms)";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(179, 51);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(56, 13);
            this.label2.TabIndex = 5;
            this.label2.Text = "Make (ms)";
            // 
            // txt_Make
            // 
            this.txt_Make.Location = new System.Drawing.Point(242, 48);
            this.txt_Make.Name = "txt_Make";
            this.txt_Make.Size = new System.Drawing.Size(37, 20);
            this.txt_Make.TabIndex = 4;
            this.txt_Make.Text = "35";
            this.txt_Make.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 250;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick);
            // 
            // PulseDialing
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gb_PulseDial);
            this.Name = "PulseDialing";
            this.Size = new System.Drawing.Size(427, 130);
            this.gb_PulseDial.ResumeLayout(false);
            this.gb_PulseDial.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox gb_PulseDial;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txt_Make;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox txt_Break;
        private System.Windows.Forms.TextBox txt_Digit;
        private System.Windows.Forms.Button btn_Dial;
        private System.Windows.Forms.Timer timer_Update;
    }
}
