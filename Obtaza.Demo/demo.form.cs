/*
 * Hosts the demo tabs and toggles a COSimulation from one button: the first click creates and
 * starts it, and the next click ends it and clears the field.
 */
using System;
using System.Windows.Forms;
using Obtaza.Controls;

namespace Obtaza
{
    public partial class DemoForm : Form
    {
        COSimulation Sim = null;

        public DemoForm()
        {
            InitializeComponent();
        }

        private void btn_StartSimulation_Click(object sender, EventArgs e)
        {
            try
            {
                // A null Sim is the only test for "not running"; the button text changes only
                // after the start or end call returns.
                if (Sim == null)
                {
                    Sim = new COSimulation();
                    Sim.StartSimulation();
                    btn_StartSimulation.Text = "Stop CO Simulation";
                }
                else
                {
                    Sim.EndSimulation();
                    Sim = null;
                    btn_StartSimulation.Text = "Start CO Simulation";
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }
    }
}
