using System;
using Obtaza.cyneLin;
using System.Threading;

namespace Obtaza
{
    class Sweeps
    {
        /// <summary>
        /// Frequency sweep between 2 points with a certain number of points and a linger at each point
        /// </summary>
        public static void LinearFrequencySweep(ToneGenerator Gen, SignalLevel Level, ISignalMeter Meter, Frequency Start, Frequency Stop, int Points, TimeInterval Linger)
        {
            if (Gen.IsReserved)
                throw new Exception("Tone Generator is reserved");
            //Calculate step size
            Frequency step = Frequency.InHz(1);
            // With one point or fewer, step stays 1 Hz and the loop never applies it.
            if (Points > 1)
                step = (Stop - Start) / (Points - 1);

            Gen.Generate(new Tone(Level, Start), Phase.InDegrees(0));
            for (int i = 0; i < Points; i++)
            {
                // Linger is cut to whole milliseconds; each meter reading comes after this wait at
                // the current frequency.
                Thread.Sleep((int)Linger.ValueInMilliseconds);
                SignalLevel level = Meter.Level;
                // Leaving here keeps the frequency at Stop instead of stepping past it.
                if (i == Points - 1)
                    break;
                Gen.Frequency += step;
            }
            Gen.StopGenerator();
        }
    }
}
