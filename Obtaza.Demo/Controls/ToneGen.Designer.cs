namespace Obtaza.Controls
{
    partial class ToneGen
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
            this.freq_Carrier = new Obtaza.Controls.FrequencyCtrl();
            this.level_Carrier = new Obtaza.Controls.SignalLevelCtrl();
            this.btn_Stop = new System.Windows.Forms.Button();
            this.btn_Generate = new System.Windows.Forms.Button();
            this.cbo_Shape = new System.Windows.Forms.ComboBox();
            this.label9 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.timer_Update = new System.Windows.Forms.Timer( this.components );
            this.gb_Generator.SuspendLayout();
            this.SuspendLayout();
            // 
            // gb_Generator
            // 
            this.gb_Generator.Controls.Add( this.freq_Carrier );
            this.gb_Generator.Controls.Add( this.level_Carrier );
            this.gb_Generator.Controls.Add( this.btn_Stop );
            this.gb_Generator.Controls.Add( this.btn_Generate );
            this.gb_Generator.Controls.Add( this.cbo_Shape );
            this.gb_Generator.Controls.Add( this.label9 );
            this.gb_Generator.Controls.Add( this.label7 );
            this.gb_Generator.Controls.Add( this.label6 );
            this.gb_Generator.Location = new System.Drawing.Point( 3, 3 );
            this.gb_Generator.Name = "gb_Generator";
            this.gb_Generator.Size = new System.Drawing.Size( 212, 96 );
            this.gb_Generator.TabIndex = 0;
            this.gb_Generator.TabStop = false;
            this.gb_Generator.Text = "Tone Generator";
            // 
            // freq_Carrier
            // 
            this.freq_Carrier.Location = new System.Drawing.Point( 67, 42 );
            this.freq_Carrier.Name = "freq_Carrier";
            this.freq_Carrier.Size = new System.Drawing.Size( 73, 20 );
            this.freq_Carrier.TabIndex = 30;
            // 
            // level_Carrier
            // 
            this.level_Carrier.Location = new System.Drawing.Point( 67, 19 );
            this.level_Carrier.Name = "level_Carrier";
            this.level_Carrier.Size = new System.Drawing.Size( 136, 21 );
            this.level_Carrier.TabIndex = 29;
            // 
            // btn_Stop
            // 
            this.btn_Stop.Location = new System.Drawing.Point( 146, 70 );
            this.btn_Stop.Name = "btn_Stop";
            this.btn_Stop.Size = new System.Drawing.Size( 57, 21 );
            this.btn_Stop.TabIndex = 27;
            this.btn_Stop.Text = "Stop";
            this.btn_Stop.UseVisualStyleBackColor = true;
            this.btn_Stop.Click += new System.EventHandler( this.btn_Stop_Click );
            // 
            // btn_Generate
            // 
            this.btn_Generate.Location = new System.Drawing.Point( 146, 46 );
            this.btn_Generate.Name = "btn_Generate";
            this.btn_Generate.Size = new System.Drawing.Size( 57, 22 );
            this.btn_Generate.TabIndex = 26;
            this.btn_Generate.Text = "Start";
            this.btn_Generate.UseVisualStyleBackColor = true;
            this.btn_Generate.Click += new System.EventHandler( this.btn_Generate_Click );
            // 
            // cbo_Shape
            // 
            this.cbo_Shape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_Shape.FormattingEnabled = true;
            this.cbo_Shape.Location = new System.Drawing.Point( 67, 67 );
            this.cbo_Shape.Name = "cbo_Shape";
            this.cbo_Shape.Size = new System.Drawing.Size( 73, 21 );
            this.cbo_Shape.TabIndex = 25;
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point( 24, 70 );
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size( 38, 13 );
            this.label9.TabIndex = 24;
            this.label9.Text = "Shape";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point( 4, 46 );
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size( 57, 13 );
            this.label7.TabIndex = 23;
            this.label7.Text = "Frequency";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point( 24, 22 );
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size( 33, 13 );
            this.label6.TabIndex = 21;
            this.label6.Text = "Level";
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 500;
            this.timer_Update.Tick += new System.EventHandler( this.timer_Update_Tick );
            // 
            // ToneGeneratorCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add( this.gb_Generator );
            this.Name = "ToneGeneratorCtrl";
            this.Size = new System.Drawing.Size( 225, 107 );
            this.gb_Generator.ResumeLayout( false );
            this.gb_Generator.PerformLayout();
            this.ResumeLayout( false );
        }

        #endregion

        private System.Windows.Forms.GroupBox gb_Generator;
        private System.Windows.Forms.Button btn_Generate;
        private System.Windows.Forms.ComboBox cbo_Shape;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Button btn_Stop;
        private System.Windows.Forms.Timer timer_Update;
        private SignalLevelCtrl level_Carrier;
        private FrequencyCtrl freq_Carrier;
    }
}
