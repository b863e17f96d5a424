using System;
using System.Threading;
using Obtaza.cyneLin;

namespace Obtaza
{
    /// <summary>
    /// The plainest central office: on an AI-7280 of its own it connects the line, and while it
    /// runs it gives dial tone when the line goes off hook and stops it at the first DTMF digit or
    /// on hook.
    /// </summary>
    class COSimulation
    {
        AI7280_CO_Simulator _7280 = null;
        Thread Worker = null;
        volatile bool Running = false;

        public void StartSimulation()
        {
            _7280 = AI7280_CO_Simulator.Connect();
            // The AI-7280 tab may hold the only unit.
            if (_7280 == null)
                throw new Exception("No AI-7280 found (disconnect it on the AI-7280 CO Simulator tab first)");

            _7280.TelInt.Connect();
            _7280.DetectedSignals.Enable = true;

            Running = true;
            Worker = new Thread(Simulate);
            Worker.IsBackground = true;
            Worker.Start();
        }

        /// <summary>
        /// Safe after a start that failed: whatever was not set up is skipped.
        /// </summary>
        public void EndSimulation()
        {
            Running = false;
            if (Worker != null)
                Worker.Join(2000);
            Worker = null;

            if (_7280 == null)
                return;
            try
            {
                StopDialTone();
            }
            finally
            {
                _7280.Close();
                _7280 = null;
            }
        }

        void Simulate()
        {
            try
            {
                while (Running)
                {
                    // Idle until the line goes off hook.
                    if (!_7280.TelInt.IsOffHook)
                    {
                        Thread.Sleep(100);
                        continue;
                    }

                    // Dial tone until the first digit or on hook. Digits dialled before the
                    // dial tone do not count.
                    _7280.DetectedSignals.Clear();
                    _7280.ToneA.Generate(new Tone(SignalLevel.IndBm(-13), Frequency.InHz(350)));
                    _7280.ToneB.Generate(new Tone(SignalLevel.IndBm(-13), Frequency.InHz(440)));
                    while (Running && _7280.TelInt.IsOffHook && _7280.DetectedSignals.First(typeof(DetectedDTMFDigit)) == null)
                        Thread.Sleep(50);
                    StopDialTone();

                    // No new dial tone until the line has gone on hook again.
                    while (Running && _7280.TelInt.IsOffHook)
                        Thread.Sleep(100);
                }
            }
            catch
            {
                // A lost device ends the simulation; EndSimulation still tidies up.
            }
        }

        void StopDialTone()
        {
            _7280.ToneA.StopGenerator();
            _7280.ToneB.StopGenerator();
        }
    }
}
