// Stand-in for the AI-7280 CO simulator's firmware and support script: Timer.Slow, the scheduler
// (each Scheduler.Action write schedules "HOP number := Parameter"), the line feed, ringing and
// metering pulses, the echo taps, the pattern, activator (FSK / MF bursts) and main processes, notifications
// (Start, On/Off, FS/FE, MS/ME, PS/PE, DTMF) as MarkI long-binary packets, FSK message packets,
// the DTMF capture FIFO, and AC / DC capture with downloads built from what was on the line.
using System.Text;

class Ai7280 : Device
{
    public Ai7280(string serial, string hopXml) : base(serial, "AI-7280", "AI-7280 CO Simulator", "0000001200000001", "4.12", hopXml)
    {
        foreach (var (p, x) in new (string, double)[]
        {
            ("TelInt.Voltage", 48), ("TelInt.Current", 26), ("TelInt.HookThreshold", 10), ("Measure.Smoothing", 0.998), ("Measure.DCSmoothing", 0.994),
            ("ACCap.Mode", 1), ("Source.Meter", 1), ("Source.Analyzer", 1), ("DTMF.FreqTol", 1.5), ("DTMF.MinLevel", 0.01), ("FSK.LevelThreshold", 0.01),
            ("Ring.Freq", 22), ("Ring.Level", 60), ("Ring.DCLevel", 48), ("MeterPulse.Freq", 12000), ("MeterPulse.Level", 0.5), ("MeterPulse.Duration", 100), ("MeterPulse.Repeat", 1000),
            ("ToneA.Freq", 1000), ("ToneB.Freq", 1000), ("ToneC.Freq", 1000), ("ToneD.Freq", 1000),
        }) SetV(p, x);
        Caps["dtmfcap"] = new();
        BuildFlash(new() { (1, UnitId), (2, Description), (3, serial), (4, "[1.0]"), (5, "none"), (129, 0) });
    }

    public override double Period => 100;
    readonly List<(double at, int hop, double value)> sched = new();
    readonly Dictionary<int, int> words = new();       // FSK data, 16 bits per index
    /// <summary>
    /// The noise generator starts from a fixed seed, so every run downloads the same noise samples,
    /// whereas noise captured from a real line differs from one run to the next.
    /// </summary>
    readonly Random noise = new(1);
    int bitCount, mpCount;
    double mpStart;
    bool lastHook;
    Dictionary<string, double> dtmf;
    Capture ac, dc;
    Download download;

    bool HookDetect => Program.Line.Current > 0 && Program.Line.Current >= V("TelInt.HookThreshold");

    int MeterPulsesLeft(double abs)
    {
        double rep = Math.Max(V("MeterPulse.Repeat"), V("MeterPulse.Duration")) / 1000;
        if (mpCount < 0) return -1;                    // a negative count repeats until stopped
        return mpCount == 0 || rep <= 0 ? 0 : Math.Max(0, mpCount - (int)Math.Floor((abs - mpStart) / rep));
    }

    public override IEnumerable<Tone> Generated(double abs)
    {
        foreach (var t in base.Generated(abs)) yield return t;
        if (On("Ring.Enable")) yield return new Tone(V("Ring.Freq"), V("Ring.Level"), "ring", V("Ring.DCLevel"));
        double rep = Math.Max(V("MeterPulse.Repeat"), V("MeterPulse.Duration")) / 1000;
        if (MeterPulsesLeft(abs) != 0 && (abs - mpStart) % rep < V("MeterPulse.Duration") / 1000)
            yield return new Tone(V("MeterPulse.Freq"), V("MeterPulse.Level"), "mp");
        // echo generator: each tap (Echo.Index 1..3) returns what the far end sent Delay ms ago, times Gain
        if (On("Echo.Enable"))
            for (int i = 1; i <= 3; i++)
                if (At("Echo.Gain", i) != 0)
                    foreach (var t in Program.Line.FarEnd(this, abs - At("Echo.Delay", i) / 1000))
                        yield return t with { L = t.L * Math.Abs(At("Echo.Gain", i)) };
    }

    protected override double? Computed(string p, double abs) => p switch
    {
        "timer.slow" => Timer(abs),
        "telint.hookdetect" => HookDetect ? 1 : 0,
        "measure.level" => Meter(V("Source.Meter"))[1],
        "measure.notchlevel" => Meter(V("Source.Meter"))[2],
        "measure.freq" => Meter(V("Source.Meter"))[3],
        "measure.linevoltage" => Program.Line.Voltage,
        "measure.loopcurrent" => Program.Line.Current,
        "meterpulse.count" => MeterPulsesLeft(abs),
        "mfgen.active" => Mf != null ? 1 : 0,
        "status.a" => (On("Noise.Enable") ? 1 : 0) | (On("ToneA.Enable") ? 2 : 0) | (On("ToneB.Enable") ? 4 : 0) | (On("ToneC.Enable") ? 8 : 0)
                      | (On("ToneD.Enable") ? 0x10 : 0) | (Fsk != null ? 0x20 : 0) | (Mf != null ? 0x40 : 0)
                      | (On("Ring.Enable") || Pat != null && (Pat.Mask & 32) != 0 ? 0x80 : 0) | (MeterPulsesLeft(abs) != 0 ? 0x200 : 0),
        "accap.index" => ac == null ? 0 : ac.Samples(abs) % ac.Loop,
        "accap.count" => ac == null ? 0 : ac.Left(abs),
        "dccap.index" => dc == null ? 0 : dc.Samples(abs) % dc.Loop,
        "dccap.count" => dc == null ? 0 : dc.Left(abs),
        _ => null,
    };

    protected override void Written(string p, double x, double abs)
    {
        switch (p)
        {
            case "scheduler.action": sched.Add((T0 + V("Scheduler.AtCount") * Period + V("Scheduler.AtTimer"), (int)x, V("Scheduler.Parameter"))); break;
            case "system.flagset":
                if (((int)x & 1024) != 0) StopPattern(P(2011) != 0, abs);
                if (((int)x & 512) != 0) MainProcessNotified(abs);
                break;
            case "system.subfunction": if (x == 6) words[(int)At("System.SubValue", 1)] = (int)At("System.SubValue", 0); break;
            case "data.clear": words.Clear(); break;
            case "data.addspace": bitCount = (int)x; break;
            case "mfgen.active": if (x == 0) StopMf(abs); break;
            case "meterpulse.count": mpStart = abs; mpCount = (int)x; break;
            case "accap.count": ac = Capture.Set(ac, x, V("ACCap.Mode") == 0 ? 39062.5 : 19531.25, V("ACCap.RecLoopEnd") + 1, abs); break;
            case "dccap.count": dc = Capture.Set(dc, x, 1000, 16385, abs); break;
        }
    }

    void Notify(string text) => SendLong([1, .. Encoding.ASCII.GetBytes(text)]);

    void SendLong(byte[] payload)
    {   // MarkI long binary packet; only while the support script's main process runs
        if (Proc[1] != 1) return;
        Send([0x1B, 0xFF, (byte)payload.Length, (byte)(payload.Length >> 8), .. payload]);
    }

    protected override void ScriptStarted()
    {
        T0 = Program.Seconds;
        lastHook = HookDetect;
        Notify($"Start:{(lastHook ? 1 : 0)}:{Fmt(Period)}");
    }

    protected override void PatternEvent(bool started, double abs, bool final) => Notify(started ? "PS:" + Tm(abs) : $"PE:{Tm(abs)}:{(final ? 1 : 0)}");
    protected override void MfEvent(bool started, double abs) => Notify((started ? "MS:" : "ME:") + Tm(abs));
    protected override void FskEvent(bool started, double abs) => Notify((started ? "FS:" : "FE:") + Tm(abs));

    double When(int countRef, int timerRef) => Math.Max(T0 + P(countRef) * Period + P(timerRef), Program.Seconds);

    protected override void Resume(string process)
    {
        if (process == "PatternGenerator") Pat = PatternFromPool(2003, When(2001, 2002));
        if (process != "Activator") return;
        if (P(3001) != 0)
        {
            Pool[3001] = 0;
            Fsk = new FskBurst
            {
                Start = When(3002, 3003), LMark = P(3004), LSpace = P(3005), FMark = P(3006), FSpace = P(3007), TMark = P(3008), TSpace = P(3009),
                Bits = Enumerable.Range(0, bitCount).Select(i => (words.GetValueOrDefault(i / 16) >> (i % 16) & 1) != 0).ToArray(),
            };
        }
        if (P(3012) != 0) { Pool[3012] = 0; Mf = NewMf(When(3013, 3014)); }
    }

    void MainProcessNotified(double abs)
    {
        int respawn = (int)P(1002), source = (int)P(1007);
        if (respawn is >= 1 and <= 6) { Proc[respawn] = 1; Pool[1002] = 0; }
        if (source is not (1 or 2)) return;
        Pool[1007] = 0;
        var c = source == 1 ? ac : dc;
        int length = (int)P(1006);
        // the first packet waits: the host registers its sample writer after this command returns
        download = new Download(c, source, (c?.Samples(abs) ?? 0) - length, length, Math.Max((int)P(1008), 1), Math.Max(P(1009), 0.001), abs + 0.1);
    }

    public override void Tick(double abs)
    {
        foreach (var e in sched.Where(e => e.at <= abs).OrderBy(e => e.at).ToList())
        {
            sched.Remove(e);
            WriteHop(e.hop, e.value);
        }
        TickBursts(abs);
        if (mpCount > 0 && MeterPulsesLeft(abs) == 0) mpCount = 0;

        bool hook = HookDetect;
        if (hook != lastHook) { lastHook = hook; Notify((hook ? "Off:" : "On:") + Tm(abs)); }

        var seen = Program.Line.Signals(this, 1).ToList();
        if (Track("dtmfcap", ref dtmf, On("DTMF.Enable") ? DualTone(seen, Rows, Cols, V("DTMF.FreqTol"), V("DTMF.MinLevel")) : null, abs, "starttime", "stoptime"))
            Notify("DTMF");

        ac?.Record(abs, seen, 0, 0);
        dc?.Record(abs, Array.Empty<Tone>(), Program.Line.Voltage, Program.Line.Current);
        if (download != null && abs >= download.Next)
        {
            var (d, n) = (download, Math.Min(download.Block, download.Left));
            var p = new List<byte> { 3, (byte)d.Source, (byte)(n == d.Left ? 1 : 0) };
            for (int k = 0; k < n; k++)
            {
                var (t, s, v, i) = d.Capture == null ? (0.0, Array.Empty<Tone>(), 0.0, 0.0) : d.Capture.At(d.First + k);
                if (d.Source == 1)
                {
                    // Each sample is computed from the recorded tone list rather than digitized
                    // from a line: each tone adds its DC offset plus a sine with peak L times the
                    // square root of two, and broadband components add Gaussian noise scaled by L;
                    // plus or minus 10 V then maps onto plus or minus 32767.
                    double x = s.Sum(c => c.F > 0 ? c.Dc + c.L * Math.Sqrt(2) * Math.Sin(2 * Math.PI * c.F * t) : c.L * Gauss());
                    p.AddRange(BitConverter.GetBytes((short)Math.Clamp(Math.Round(x * 32767 / 10), -32767, 32767)));
                }
                else
                {
                    int v12 = (int)Math.Clamp(Math.Round(v * 10), -2047, 2047) & 0xFFF, i12 = (int)Math.Clamp(Math.Round(i * 10), -2047, 2047) & 0xFFF;
                    p.AddRange([(byte)v12, (byte)(v12 >> 8 | (i12 & 0xF) << 4), (byte)(i12 >> 4)]);
                }
            }
            SendLong(p.ToArray());
            (d.First, d.Left, d.Next) = (d.First + n, d.Left - n, d.Next + d.Interval);
            if (d.Left <= 0) download = null;
        }
    }

    double Gauss() => Math.Sqrt(-2 * Math.Log(1 - noise.NextDouble())) * Math.Cos(2 * Math.PI * noise.NextDouble());

    public override void FskHeard(Device from, FskBurst b, byte[] message)
    {
        if (!Line.Sees(this, from, 1) || !On("FSK.Enable") || message.Length == 0 || Math.Min(b.LMark, b.LSpace) < V("FSK.LevelThreshold")) return;
        SendLong([4, .. Encoding.ASCII.GetBytes($"{Tm(b.Start)}:0:{Tm(b.End)}:{Fmt(b.LMark)}\r"), .. message]);
    }

    // A recording: sample n is what was on the line at Start + n / Rate (kept as changes).
    class Capture(double start, double rate, double loop, double target)
    {
        public readonly double Loop = Math.Max(loop, 1);
        double stop = -1;
        readonly List<(double t, Tone[] s, double v, double i)> history = new();

        public static Capture Set(Capture c, double count, double rate, double loop, double abs)
        {
            if (count != 0) return new Capture(abs, rate, loop, count);
            if (c != null && c.stop < 0) c.stop = abs;
            return c;
        }

        public double Samples(double abs)
        {
            double n = Math.Floor(((stop >= 0 ? stop : abs) - start) * rate);
            return target > 0 ? Math.Min(n, target) : n;
        }

        public double Left(double abs) => stop >= 0 ? 0 : target < 0 ? -1 : target - Samples(abs);

        public void Record(double abs, Tone[] s, double v, double i)
        {
            if (stop >= 0) return;
            if (target > 0 && Samples(abs) >= target) { stop = start + target / rate; return; }
            var last = history.Count > 0 ? history[^1] : default;
            if (history.Count == 0 || !last.s.SequenceEqual(s) || last.v != v || last.i != i) history.Add((abs, s, v, i));
        }

        public void Record(double abs, List<Tone> s, double v, double i) => Record(abs, s.ToArray(), v, i);

        public (double t, Tone[] s, double v, double i) At(double n)
        {
            double t = start + n / rate;
            var h = history.LastOrDefault(x => x.t <= t);
            if (h.s == null && history.Count > 0) h = history[0];
            return (t, h.s ?? [], h.v, h.i);
        }
    }

    class Download(Capture capture, int source, double first, int left, int block, double interval, double next)
    {
        public readonly Capture Capture = capture;
        public readonly int Source = source, Block = block;
        public readonly double Interval = interval;
        public double First = first, Next = next;
        public int Left = left;
    }
}
