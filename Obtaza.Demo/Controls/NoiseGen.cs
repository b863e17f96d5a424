/*
 * Lets the user start and stop a noise generator and shows whether it is running. SetGenerator
 * stores the generator that the buttons and timer share, and copies its level into the level
 * control. Start sends the control's current level, and errors from Start or Stop appear in a
 * message box. While the panel is enabled, a 500 ms timer reads IsActive and retitles the group
 * box to match.
 */
namespace Obtaza.Controls
{
    using System;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    public partial class NoiseGen : UserControl
    {
        /// <summary>
        /// Stays null until SetGenerator is called; the timer returns early while it is null.
        /// </summary>
        private NoiseGenerator Gen;

        public NoiseGen()
        {
            InitializeComponent();
            this.EnabledChanged += new EventHandler(this.NoiseGen_EnabledChanged);
        }

        private void NoiseGen_EnabledChanged(object sender, EventArgs e)
        {
            // The designer leaves the timer disabled, so status polling starts only once Enabled
            // changes to true.
            this.timer_Update.Enabled = this.Enabled;
        }

        public void SetGenerator(NoiseGenerator Gen)
        {
            this.Gen = Gen;
            try
            {
                // If reading the level throws, the empty catch keeps the level the control already
                // showed, but Gen is still stored.
                this.level_Noise.Level = Gen.Level;
            }
            catch
            {
            }
        }

        private void btn_Start_Click(object sender, EventArgs e)
        {
            try
            {
                this.Gen.Generate(this.level_Noise.Level);
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        private void btn_Stop_Click(object sender, EventArgs e)
        {
            try
            {
                this.Gen.StopGenerator();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        private void timer_Update_Tick(object sender, EventArgs e)
        {
            try
            {
                if (this.Gen == null) return;

                // An exception from IsActive is swallowed, so the title keeps its last text until
                // a later tick succeeds.
                if (Gen.IsActive)
                    this.gb_Generator.Text = "Noise Generator (Active)";
                else
                    this.gb_Generator.Text = "Noise Generator";
            }
            catch
            {
            }
        }
    }
}
