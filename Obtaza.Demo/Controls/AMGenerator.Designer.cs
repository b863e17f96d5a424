namespace Obtaza.Controls
{
    partial class AMGenerator
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose( bool disposing )
        {
            if ( disposing && ( components != null ) )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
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
            this.freq_Modulation = new Obtaza.Controls.FrequencyCtrl();
            this.cbo_ModulationShape = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.txt_Depth = new System.Windows.Forms.TextBox();
            this.freq_Carrier = new Obtaza.Controls.FrequencyCtrl();
            this.level_Carrier = new Obtaza.Controls.SignalLevelCtrl();
            this.btn_Stop = new System.Windows.Forms.Button();
            this.btn_Generate = new System.Windows.Forms.Button();
            this.cbo_CarrierShape = new System.Windows.Forms.ComboBox();
            this.label9 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.timer_Update = new System.Windows.Forms.Timer( this.components );
            this.gb_Generator.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Generator
            // 
            this.gb_Generator.Controls.Add( this.freq_Modulation );
            this.gb_Generator.Controls.Add( this.cbo_ModulationShape );
            this.gb_Generator.Controls.Add( this.label1 );
            this.gb_Generator.Controls.Add( this.txt_Depth );
            this.gb_Generator.Controls.Add( this.freq_Carrier );
            this.gb_Generator.Controls.Add( this.level_Carrier );
            this.gb_Generator.Controls.Add( this.btn_Stop );
            this.gb_Generator.Controls.Add( this.btn_Generate );
            this.gb_Generator.Controls.Add( this.cbo_CarrierShape );
            this.gb_Generator.Controls.Add( this.label9 );
            this.gb_Generator.Controls.Add( this.label6 );
            this.gb_Generator.Location = new System.Drawing.Point( 3, 3 );
            this.gb_Generator.Name = "gb_Generator";
            this.gb_Generator.Size = new System.Drawing.Size( 352, 114 );
            this.gb_Generator.TabIndex = 1;
            this.gb_Generator.TabStop = false;
            this.gb_Generator.Text = "AM Modulator";
            // 
            // freq_Modulation
            // 
            this.freq_Modulation.Location = new System.Drawing.Point( 275, 46 );
            this.freq_Modulation.Name = "freq_Modulation";
            this.freq_Modulation.Size = new System.Drawing.Size( 64, 23 );
            this.freq_Modulation.TabIndex = 34;
            // 
            // cbo_ModulationShape
            // 
            this.cbo_ModulationShape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_ModulationShape.FormattingEnabled = true;
            this.cbo_ModulationShape.Location = new System.Drawing.Point( 183, 46 );
            this.cbo_ModulationShape.Name = "cbo_ModulationShape";
            this.cbo_ModulationShape.Size = new System.Drawing.Size( 86, 21 );
            this.cbo_ModulationShape.TabIndex = 33;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point( 127, 50 );
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size( 44, 13 );
            this.label1.TabIndex = 32;
            this.label1.Text = "Percent";
            // 
            // txt_Depth
            // 
            this.txt_Depth.Location = new System.Drawing.Point( 81, 46 );
            this.txt_Depth.Name = "txt_Depth";
            this.txt_Depth.Size = new System.Drawing.Size( 42, 20 );
            this.txt_Depth.TabIndex = 31;
            this.txt_Depth.Text = "50";
            this.txt_Depth.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // freq_Carrier
            // 
            this.freq_Carrier.Location = new System.Drawing.Point( 275, 19 );
            this.freq_Carrier.Name = "freq_Carrier";
            this.freq_Carrier.Size = new System.Drawing.Size( 64, 23 );
            this.freq_Carrier.TabIndex = 30;
            // 
            // level_Carrier
            // 
            this.level_Carrier.Location = new System.Drawing.Point( 81, 19 );
            this.level_Carrier.Name = "level_Carrier";
            this.level_Carrier.Size = new System.Drawing.Size( 96, 21 );
            this.level_Carrier.TabIndex = 29;
            // 
            // btn_Stop
            // 
            this.btn_Stop.Location = new System.Drawing.Point( 212, 85 );
            this.btn_Stop.Name = "btn_Stop";
            this.btn_Stop.Size = new System.Drawing.Size( 57, 21 );
            this.btn_Stop.TabIndex = 27;
            this.btn_Stop.Text = "Stop";
            this.btn_Stop.UseVisualStyleBackColor = true;
            this.btn_Stop.Click += new System.EventHandler( this.btn_Stop_Click );
            // 
            // btn_Generate
            // 
            this.btn_Generate.Location = new System.Drawing.Point( 81, 84 );
            this.btn_Generate.Name = "btn_Generate";
            this.btn_Generate.Size = new System.Drawing.Size( 57, 22 );
            this.btn_Generate.TabIndex = 26;
            this.btn_Generate.Text = "Start";
            this.btn_Generate.UseVisualStyleBackColor = true;
            this.btn_Generate.Click += new System.EventHandler( this.btn_Generate_Click );
            // 
            // cbo_CarrierShape
            // 
            this.cbo_CarrierShape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_CarrierShape.FormattingEnabled = true;
            this.cbo_CarrierShape.Location = new System.Drawing.Point( 183, 19 );
            this.cbo_CarrierShape.Name = "cbo_CarrierShape";
            this.cbo_CarrierShape.Size = new System.Drawing.Size( 86, 21 );
            this.cbo_CarrierShape.TabIndex = 25;
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point( 16, 49 );
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size( 59, 13 );
            this.label9.TabIndex = 24;
            this.label9.Text = "Modulation";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point( 38, 22 );
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size( 37, 13 );
            this.label6.TabIndex = 21;
            this.label6.Text = "Carrier";
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 500;
            this.timer_Update.Tick += new System.EventHandler( this.timer_Update_Tick );
            // 
            // AMCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add( this.gb_Generator );
            this.Name = "AMCtrl";
            this.Size = new System.Drawing.Size( 364, 124 );
            this.gb_Generator.ResumeLayout( false );
            this.gb_Generator.PerformLayout();
            this.ResumeLayout( false );
        }

        #endregion

        private System.Windows.Forms.GroupBox gb_Generator;
        private FrequencyCtrl freq_Carrier;
        private SignalLevelCtrl level_Carrier;
        private System.Windows.Forms.Button btn_Stop;
        private System.Windows.Forms.Button btn_Generate;
        private System.Windows.Forms.ComboBox cbo_CarrierShape;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.TextBox txt_Depth;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox cbo_ModulationShape;
        private FrequencyCtrl freq_Modulation;
        private System.Windows.Forms.Timer timer_Update;
    }
}
