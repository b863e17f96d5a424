namespace Obtaza
{
    partial class DemoForm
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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DemoForm));
            this.tab7280 = new System.Windows.Forms.TabPage();
            this.demoAI72801 = new Obtaza.DemoAI7280();
            this.tab5620 = new System.Windows.Forms.TabPage();
            this.demoAI56201 = new Obtaza.DemoAI5620();
            this.tabMain = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.label1 = new System.Windows.Forms.Label();
            this.btn_StartSimulation = new System.Windows.Forms.Button();
            this.tab7280.SuspendLayout();
            this.tab5620.SuspendLayout();
            this.tabMain.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.SuspendLayout();
            // 
            // tab7280
            // 
            this.tab7280.Controls.Add(this.demoAI72801);
            this.tab7280.Location = new System.Drawing.Point(4, 22);
            this.tab7280.Name = "tab7280";
            this.tab7280.Padding = new System.Windows.Forms.Padding(3);
            this.tab7280.Size = new System.Drawing.Size(788, 485);
            this.tab7280.TabIndex = 2;
            this.tab7280.Text = "AI-7280 CO Simulator";
            this.tab7280.UseVisualStyleBackColor = true;
            // 
            // demoAI72801
            // 
            this.demoAI72801.Location = new System.Drawing.Point(0, 0);
            this.demoAI72801.Name = "demoAI72801";
            this.demoAI72801.Size = new System.Drawing.Size(786, 479);
            this.demoAI72801.TabIndex = 0;
            // 
            // tab5620
            // 
            this.tab5620.Controls.Add(this.demoAI56201);
            this.tab5620.Location = new System.Drawing.Point(4, 22);
            this.tab5620.Name = "tab5620";
            this.tab5620.Padding = new System.Windows.Forms.Padding(3);
            this.tab5620.Size = new System.Drawing.Size(788, 485);
            this.tab5620.TabIndex = 1;
            this.tab5620.Text = "AI-5620 TE Simulator";
            this.tab5620.UseVisualStyleBackColor = true;
            // 
            // demoAI56201
            // 
            this.demoAI56201.Location = new System.Drawing.Point(0, 0);
            this.demoAI56201.Name = "demoAI56201";
            this.demoAI56201.Size = new System.Drawing.Size(782, 483);
            this.demoAI56201.TabIndex = 0;
            // 
            // tabMain
            // 
            this.tabMain.Controls.Add(this.tab5620);
            this.tabMain.Controls.Add(this.tab7280);
            this.tabMain.Controls.Add(this.tabPage1);
            this.tabMain.Location = new System.Drawing.Point(2, 2);
            this.tabMain.Name = "tabMain";
            this.tabMain.SelectedIndex = 0;
            this.tabMain.Size = new System.Drawing.Size(796, 511);
            this.tabMain.TabIndex = 0;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.label1);
            this.tabPage1.Controls.Add(this.btn_StartSimulation);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(788, 485);
            this.tabPage1.TabIndex = 3;
            this.tabPage1.Text = "CO Simulation Example";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(36, 40);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(304, 66);
            this.label1.TabIndex = 1;
            this.label1.Text = resources.GetString("label1.Text");
            // 
            // btn_StartSimulation
            // 
            this.btn_StartSimulation.Location = new System.Drawing.Point(39, 122);
            this.btn_StartSimulation.Name = "btn_StartSimulation";
            this.btn_StartSimulation.Size = new System.Drawing.Size(136, 31);
            this.btn_StartSimulation.TabIndex = 0;
            this.btn_StartSimulation.Text = "Start CO Simulation";
            this.btn_StartSimulation.UseVisualStyleBackColor = true;
            this.btn_StartSimulation.Click += new System.EventHandler(this.btn_StartSimulation_Click);
            // 
            // DemoForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(796, 511);
            this.Controls.Add(this.tabMain);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "DemoForm";
            this.Text = "cyneLin Framwork C# Demonstration Project";
            this.tab7280.ResumeLayout(false);
            this.tab5620.ResumeLayout(false);
            this.tabMain.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TabPage tab7280;
        private DemoAI7280 demoAI72801;
        private System.Windows.Forms.TabPage tab5620;
        private System.Windows.Forms.TabControl tabMain;
        private DemoAI5620 demoAI56201;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.Button btn_StartSimulation;
        private System.Windows.Forms.Label label1;
    }
}
