/*
 * Scripts caller-ID test scenarios on a central-office simulator. Each public method builds an FSK
 * caller-ID message, wraps it in a transmission with physical settings, and starts the simulator's
 * generators. The timed scenarios take a start time of clock now plus a delay. Each later signal
 * starts after the earlier signal's Duration plus a gap. ElongateStopBits is passed as a callback
 * that rebuilds a transmission's bit pattern.
 */
using Obtaza.cyneLin;

namespace Obtaza
{
    class COExamples
    {
        public static void SendCallerIDAfterRing(AI7280_CO_Simulator _7280)
        {
            //Ringout stuff
            RingingBurst r = new RingingBurst(SignalLevel.InVrms(60), Frequency.InHz(22), DCVoltage.InVolts(48), TimeInterval.InSeconds(1));
            FSKCallerIDData d = TIA.CallSetupMessage(new CallerIDDateTime(12, 15, 09, 0), "Example Caller", "5550100123");
            FSKPhysicalSettings p = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.IndBV(-8), UnitlessQuantity.IndB(-2));
            FSKCallerIDTransmission t = new FSKCallerIDTransmission(d, 100, 140, 1, 3, p);
            //NOW Generate the whole shebang
            TimeStamp generateAt = _7280.Time.Now() + TimeInterval.InMilliseconds(500);
            _7280.RingGenerator.Generate(r, generateAt);
            // The FSK burst starts after the ring ends plus a 200 ms gap. If the ring lasts 1 s,
            // the FSK starts 1.7 s after now.
            _7280.FSKGenerator.Generate(t, generateAt + r.Duration + TimeInterval.InMilliseconds(200));
            // Blocks for up to 5 s until the FSK generator reports it has finished, so the method
            // does not return mid-transmission.
            _7280.Wait.Until(ActionType.FSK_Generator_Finished, TimeInterval.InSeconds(5));
        }

        public static void Send_CAS_CallerID(AI7280_CO_Simulator _7280)
        {
            CAS cas = new CAS(SignalLevel.IndBm(-5), TimeInterval.InMilliseconds(80));
            FSKPhysicalSettings p = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.IndBV(-8), UnitlessQuantity.IndB(-2));
            FSKData d = ETSI.CallSetupMessage(CallerIDDateTime.Now(), "John Doe", "5551234");
            FSKCallerIDTransmission t = new FSKCallerIDTransmission(d, 100, 140, 1, 3, p);
            // The transmission is loaded here, so the Generate call below only needs a start time.
            _7280.FSKGenerator.Configure(t);
            TimeStamp when = _7280.Time.Now() + TimeInterval.InMilliseconds(500);
            _7280.MFGenerator.Generate(cas, when);
            // The FSK starts 50 ms after the CAS tone ends.
            _7280.FSKGenerator.Generate(when + cas.Duration + TimeInterval.InMilliseconds(50));
        }

        public static void Send_CallerID_With_Bad_Checksum(AI7280_CO_Simulator _7280)
        {
            FSKPhysicalSettings p = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.IndBV(-8), UnitlessQuantity.IndB(-2));
            FSKData d = TIA.CallSetupMessage(CallerIDDateTime.Now(), TIA.ReasonForAbsence.Out_Of_Area, "5551234");
            //Munge the checksum - check every device rigidly enforces the checksum
            byte b = d.GetByte(d.ByteCount - 1);
            // Subtracts one from the final byte and wraps within a byte. For example, 0 becomes
            // -1, and -1 & 255 gives 255.
            b = (byte)((b - 1) & 255);
            d.SetByte(d.ByteCount - 1, b);
            FSKCallerIDTransmission TX = new FSKCallerIDTransmission(d, 0, 140, 2, 3, p);
            _7280.FSKGenerator.Generate(TX);            
        }

        public static void Send_CallerID_With_Stopbit_Stuffing(AI7280_CO_Simulator _7280)
        {
            FSKData d = TIA.CallSetupMessage(CallerIDDateTime.Now(), TIA.ReasonForAbsence.Out_Of_Area, "5551234");
            FSKCallerIDTransmission TX = new FSKCallerIDTransmission(d, 0, 100, 1, 2, FSKPhysicalSettings.GetDefaults(), ElongateStopBits);
            _7280.FSKGenerator.Generate(TX);            
        }

        /// <summary>
        /// Rebuilds the bits: 100 alternating bits, then the mark bits, then each byte framed as a
        /// cleared start bit, 8 data bits LSB first and one set stop bit. Every eighth byte,
        /// starting with byte 0, gets 10 extra set bits, so byte 0 carries 11 stop bits. The
        /// pattern ends with the mark-out bits.
        /// </summary>
        static void ElongateStopBits(FSKCallerIDTransmission TX)
        {            
            BitPattern b = TX.BitPattern;
            b.Clear();
            b.AddAlternatingBits(100, false);
            b.AddSetBits(TX.MarkBits);
            for(int i=0; i<TX.Message.ByteCount; i++)
            {
                b.AddClearedBits(1);
                b.AddByte_LSBFirst(TX.Message.GetByte(i));
                b.AddSetBits(1);
                if((i% 8) == 0)
                    b.AddSetBits(10);
            }
            b.AddSetBits(TX.MarkOutBits);
            
        }

        public static void Send_CallerID_With_Noise(AI7280_CO_Simulator _7280)
        {
            //Make a messed up set of FSK Parameters
            FSKPhysicalSettings p = new FSKPhysicalSettings(Frequency.InHz(1204), Frequency.InHz(2104), 
                SignalLevel.IndBm(-6), UnitlessQuantity.IndB(2), Frequency.InHz(1200));
            FSKCallerIDData d = TIA.MDMF_VMWI_Message(true); 
            FSKCallerIDTransmission t = new FSKCallerIDTransmission(d, 0, 100, 1, 4, p);
            TimeStamp when = _7280.Time.Now() + TimeInterval.InSeconds(1);
            _7280.FSKGenerator.Generate(t, when);
            // The noise starts 100 ms before the FSK and stops 100 ms after the FSK's Duration, so
            // it brackets the whole transmission.
            _7280.NoiseGenerator.Generate(SignalLevel.IndBm(-30), when - TimeInterval.InMilliseconds(100));
            _7280.NoiseGenerator.StopGenerator(when + t.Duration + TimeInterval.InMilliseconds(100));            
        }
    }
}
