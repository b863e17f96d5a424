/*
 * Shows a DigitalIOManager's three output states and Input A mode in drop-down lists, and polls
 * its two digital inputs into labels. The constructor fills each list from its enum and selects
 * the first item while no manager is set. SetDigitalIO later stores the manager and pulls its
 * current values into the lists. Each list's change handler writes the chosen value to the
 * manager, reports any exception in a message box, then reloads all four lists from the manager,
 * so the lists track the device rather than the last click. A 500 ms timer reads the inputs while
 * the control is enabled.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using static Obtaza.cyneLin.AI5620_TE_Simulator;

namespace Obtaza.Controls
{
    /// <summary>
    /// Shows the simulator's digital inputs and sets its outputs and Input A mode. Until
    /// SetDigitalIO supplies a DigitalIOManager, every selection handler returns without effect.
    /// </summary>
    public class AI5620DigitalIO : UserControl
    {
        /// <summary>
        /// Shared by every handler and by RefreshControls; all of them except the reset button
        /// check it for null before use.
        /// </summary>
        private cyneLin.AI5620_TE_Simulator.DigitalIOManager DIO;
        
        /// <summary>
        /// Only the designer container, which holds the update timer, is disposed here; the base
        /// class disposes the child controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The timer is created stopped with a 500 ms interval, and its Tick event is wired to
        /// timer_Update_Tick_1.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.btn_ResetToDefaults = new System.Windows.Forms.Button();
            this.cbo_InputAMode = new System.Windows.Forms.ComboBox();
            this.cbo_OutputC = new System.Windows.Forms.ComboBox();
            this.cbo_OutputB = new System.Windows.Forms.ComboBox();
            this.cbo_OutputA = new System.Windows.Forms.ComboBox();
            this.lbl_InputB = new System.Windows.Forms.Label();
            this.lbl_InputA = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.timer_Update = new System.Windows.Forms.Timer(this.components);
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.btn_ResetToDefaults);
            this.groupBox1.Controls.Add(this.cbo_InputAMode);
            this.groupBox1.Controls.Add(this.cbo_OutputC);
            this.groupBox1.Controls.Add(this.cbo_OutputB);
            this.groupBox1.Controls.Add(this.cbo_OutputA);
            this.groupBox1.Controls.Add(this.lbl_InputB);
            this.groupBox1.Controls.Add(this.lbl_InputA);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Location = new System.Drawing.Point(3, 3);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(282, 193);
            this.groupBox1.TabIndex = 6;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Digital I/O";
            // 
            // btn_ResetToDefaults
            // 
            this.btn_ResetToDefaults.Location = new System.Drawing.Point(77, 154);
            this.btn_ResetToDefaults.Name = "btn_ResetToDefaults";
            this.btn_ResetToDefaults.Size = new System.Drawing.Size(114, 30);
            this.btn_ResetToDefaults.TabIndex = 11;
            this.btn_ResetToDefaults.Text = "Reset to Defaults";
            this.btn_ResetToDefaults.UseVisualStyleBackColor = true;
            this.btn_ResetToDefaults.Click += new System.EventHandler(this.btn_ResetToDefaults_Click);
            // 
            // cbo_InputAMode
            // 
            this.cbo_InputAMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_InputAMode.FormattingEnabled = true;
            this.cbo_InputAMode.Location = new System.Drawing.Point(121, 24);
            this.cbo_InputAMode.Name = "cbo_InputAMode";
            this.cbo_InputAMode.Size = new System.Drawing.Size(141, 21);
            this.cbo_InputAMode.TabIndex = 10;
            this.cbo_InputAMode.SelectedIndexChanged += new System.EventHandler(this.cbo_InputAMode_SelectedIndexChanged);
            // 
            // cbo_OutputC
            // 
            this.cbo_OutputC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_OutputC.FormattingEnabled = true;
            this.cbo_OutputC.Location = new System.Drawing.Point(77, 127);
            this.cbo_OutputC.Name = "cbo_OutputC";
            this.cbo_OutputC.Size = new System.Drawing.Size(185, 21);
            this.cbo_OutputC.TabIndex = 9;
            this.cbo_OutputC.SelectedIndexChanged += new System.EventHandler(this.cbo_OutputC_SelectedIndexChanged);
            // 
            // cbo_OutputB
            // 
            this.cbo_OutputB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_OutputB.FormattingEnabled = true;
            this.cbo_OutputB.Location = new System.Drawing.Point(77, 102);
            this.cbo_OutputB.Name = "cbo_OutputB";
            this.cbo_OutputB.Size = new System.Drawing.Size(185, 21);
            this.cbo_OutputB.TabIndex = 8;
            this.cbo_OutputB.SelectedIndexChanged += new System.EventHandler(this.cbo_OutputB_SelectedIndexChanged);
            // 
            // cbo_OutputA
            // 
            this.cbo_OutputA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_OutputA.FormattingEnabled = true;
            this.cbo_OutputA.Location = new System.Drawing.Point(77, 76);
            this.cbo_OutputA.Name = "cbo_OutputA";
            this.cbo_OutputA.Size = new System.Drawing.Size(185, 21);
            this.cbo_OutputA.TabIndex = 7;
            this.cbo_OutputA.SelectedIndexChanged += new System.EventHandler(this.cbo_OutputA_SelectedIndexChanged);
            // 
            // lbl_InputB
            // 
            this.lbl_InputB.AutoSize = true;
            this.lbl_InputB.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbl_InputB.ForeColor = System.Drawing.Color.Blue;
            this.lbl_InputB.Location = new System.Drawing.Point(74, 50);
            this.lbl_InputB.Name = "lbl_InputB";
            this.lbl_InputB.Size = new System.Drawing.Size(32, 13);
            this.lbl_InputB.TabIndex = 6;
            this.lbl_InputB.Text = "False";
            // 
            // lbl_InputA
            // 
            this.lbl_InputA.AutoSize = true;
            this.lbl_InputA.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbl_InputA.ForeColor = System.Drawing.Color.Blue;
            this.lbl_InputA.Location = new System.Drawing.Point(74, 27);
            this.lbl_InputA.Name = "lbl_InputA";
            this.lbl_InputA.Size = new System.Drawing.Size(32, 13);
            this.lbl_InputA.TabIndex = 5;
            this.lbl_InputA.Text = "False";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(27, 27);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(41, 13);
            this.label4.TabIndex = 3;
            this.label4.Text = "Input A";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(27, 50);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(41, 13);
            this.label5.TabIndex = 4;
            this.label5.Text = "Input B";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(19, 79);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(49, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Output A";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(19, 105);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(49, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "Output B";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(19, 130);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(49, 13);
            this.label3.TabIndex = 2;
            this.label3.Text = "Output C";
            // 
            // timer_Update
            // 
            this.timer_Update.Interval = 500;
            this.timer_Update.Tick += new System.EventHandler(this.timer_Update_Tick_1);
            // 
            // AI5620DigitalIOCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.groupBox1);
            this.Name = "AI5620DigitalIOCtrl";
            this.Size = new System.Drawing.Size(304, 247);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }
        #region Component Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private GroupBox groupBox1;
        private ComboBox cbo_OutputC;
        private ComboBox cbo_OutputB;
        private ComboBox cbo_OutputA;
        private Label lbl_InputB;
        private Label lbl_InputA;
        private Label label4;
        private Label label5;
        private Label label1;
        private Label label2;
        private Label label3;
        private Timer timer_Update;
        private ComboBox cbo_InputAMode;
        private Button btn_ResetToDefaults;

        #endregion


        public AI5620DigitalIO()
        {
            InitializeComponent();
            cbo_OutputA.Items.Clear();
            cbo_OutputB.Items.Clear();
            cbo_OutputC.Items.Clear();
            cbo_InputAMode.Items.Clear();
            // The items are the boxed enum values themselves, so the handlers can cast
            // SelectedItem straight back to the enum, and RefreshControls can select an item by
            // comparing it with the manager's value.
            foreach (DigitalIOManager.OutputAState State in Enum.GetValues(typeof(DigitalIOManager.OutputAState)))
            {
                cbo_OutputA.Items.Add(State);
            }
            foreach (DigitalIOManager.OutputBState State in Enum.GetValues(typeof(DigitalIOManager.OutputBState)))
            {
                cbo_OutputB.Items.Add(State);
            }
            foreach (DigitalIOManager.OutputCState State in Enum.GetValues(typeof(DigitalIOManager.OutputCState)))
            {
                cbo_OutputC.Items.Add(State);
            }
            foreach (DigitalIOManager.InputAFunction State in Enum.GetValues(typeof(DigitalIOManager.InputAFunction)))
            {
                cbo_InputAMode.Items.Add(State);
            }

            // Each assignment fires SelectedIndexChanged; DIO is still null here, so nothing is
            // written to the device.
            cbo_OutputA.SelectedIndex = 0;
            cbo_OutputB.SelectedIndex = 0;
            cbo_OutputC.SelectedIndex = 0;
            cbo_InputAMode.SelectedIndex = 0;
            // This ties polling to the Enabled state; nothing else in this class starts or stops
            // the timer.
            this.EnabledChanged += new EventHandler(AI5620DigitalIOCtrl_EnabledChanged);
        }

        private void AI5620DigitalIOCtrl_EnabledChanged(object sender, EventArgs e)
        {
            // Inputs are polled every 500 ms, only while the control is enabled.
            timer_Update.Enabled = this.Enabled;
        }

        /// <summary>
        /// Can be called again to switch managers. With null, later selections change nothing and
        /// the lists keep their current items selected.
        /// </summary>
        public void SetDigitalIO(DigitalIOManager DIO)
        {
            this.DIO = DIO;
            // Setting SelectedItem in RefreshControls fires the change handlers, which write the
            // same values back to DIO.
            RefreshControls();
        }

        private void RefreshControls()
        {
            // Returns before touching the lists, so with no manager they keep whatever the user or
            // the constructor selected.
            if (this.DIO == null)
            {
                return;
            }

            // Makes the lists mirror the device's current values, not the user's last choice.
            cbo_OutputA.SelectedItem = DIO.OutputA;
            cbo_OutputB.SelectedItem = DIO.OutputB;
            cbo_OutputC.SelectedItem = DIO.OutputC;
            cbo_InputAMode.SelectedItem = DIO.InputAMode;
        }

        private void timer_Update_Tick(object sender, EventArgs e)
        {
            try
            {
                if (DIO == null)
                {
                    return;
                }
                bool[] Inputs = DIO.GetDigitalInputs();
                lbl_InputA.Text = Inputs[0].ToString();
                lbl_InputB.Text = Inputs[1].ToString();
            }
            catch
            {
            }
        }

        private void cbo_OutputA_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (DIO == null)
                {
                    return;
                }
                // A list with no selection gives a null SelectedItem, and the cast then throws;
                // the message is shown and RefreshControls runs as for any failed write.
                DIO.OutputA = (DigitalIOManager.OutputAState)cbo_OutputA.SelectedItem;

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);

            }
            finally
            {
                // Runs even when the write throws, so the list falls back to the value the device
                // actually holds.
                RefreshControls();
            }

        }

        private void cbo_OutputB_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (DIO == null)
                {
                    return;
                }
                DIO.OutputB = (DigitalIOManager.OutputBState)cbo_OutputB.SelectedItem;

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);

            }
            finally
            {
                RefreshControls();
            }
        }

        private void cbo_OutputC_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (DIO == null)
                {
                    return;
                }
                DIO.OutputC = (DigitalIOManager.OutputCState)cbo_OutputC.SelectedItem;

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);

            }
            finally
            {
                RefreshControls();
            }
        }

        /// <summary>
        /// Runs on the UI thread, so the labels can be set directly. While DIO is null the labels
        /// keep their designer text "False".
        /// </summary>
        private void timer_Update_Tick_1(object sender, EventArgs e)
        {
            try
            {
                if (DIO == null)
                {
                    return;
                }
                // Index 0 is Input A and index 1 Input B. Any failure, including a shorter array,
                // is swallowed and the labels keep their last text until the next tick.
                bool[] Inputs = DIO.GetDigitalInputs();
                lbl_InputA.Text = Inputs[0].ToString();
                lbl_InputB.Text = Inputs[1].ToString();
            }
            catch
            {
            }
        }

        private void cbo_InputAMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (DIO == null)
                {
                    return;
                }

                // Changing the Input A mode goes through the same write-then-reload path; the
                // input labels show any effect only on the next timer tick.
                DIO.InputAMode = (DigitalIOManager.InputAFunction)cbo_InputAMode.SelectedItem;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            finally
            {
                RefreshControls();
            }
        }

        private void btn_ResetToDefaults_Click(object sender, EventArgs e)
        {
            try
            {
                // Unlike the list handlers, this has no null check on DIO, so a click before
                // SetDigitalIO raises an exception whose message is shown in the box.
                DIO.ResetToDefaults();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            finally
            {
                // Brings the lists in line with the defaults now held by the device, or with its
                // unchanged values if the reset failed.
                RefreshControls();
            }
        }       

        
    }
}
