/*
 * Shows a StatusManager's readings on a timer: SetStatus stores the manager, and each tick passes
 * its level, frequency, line voltage, loop current, line state and ringing flag to the inherited
 * update methods.
 */
using System;
using System.Windows.Forms;
using static Obtaza.cyneLin.AI5620_TE_Simulator;

namespace Obtaza.Controls
{
    public partial class AI5620Status : StatusCtrl
    {
        private StatusManager Status;

        public AI5620Status()
        {
            InitializeComponent();
        }

        public void SetStatus(StatusManager Status)
        {
            this.Status = Status;
        }


        protected override void timer_Update_Tick(object sender, EventArgs e)
        {
            try
            {
                // Until SetStatus has been called, each tick returns without drawing anything.
                if (Status == null)
                {
                    return;
                }

                UpdateBasicMeasurements(Status.FilteredLevel, Status.MeterFrequency, Status.LineVoltage, Status.LoopCurrent);
                UpdateLineState(Status.LineState, Status.IsRingingDetected);
            }
            catch
            {
            }
        }

    }
}
