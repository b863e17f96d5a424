// Stand-in for the AI-5620 TE simulator's firmware and support script: TimerA, the scheduler
// (actions commit at the end of each command line), hook / disconnect / pulse dialling on the
// line, FSK, MF, noise and pattern generators with their E: script messages, echo taps, status packets on
// port 3, script messages on port 4, FSK message data on port 7 (MarkII frames), line-state and
// reversal events, DTMF / CAS / ringing / metering-pulse capture FIFOs with S: messages, FSK
// decoding, and power protection.
using System.Text;

class Ai5620 : Device
{
    public Ai5620(string serial, string hopXml) : base(serial, "AI-5620", "AI-5620 TE Simulator", "0000001400000001", "1.40", hopXml)
    {
        foreach (var (p, x) in new (string, double)[]
        {
            ("TimerA.Rollover", 524288), ("Status.Interval", 0.25), ("Measure.Smoothing", 0.998), ("Measure.DCSmoothing", 0.994),
            ("TelInt.OffHkDCRes", 150), ("TelInt.ACResistance", 600), ("TelInt.BalanceRes", 600),
            ("LineState.VDisconnect", 2), ("LineState.VInUse", 19), ("LineState.VOnHook", 21), ("LineState.IDisconnect", 0.5), ("LineState.IOffHook", 10), ("LineState.IOnHook", 1),
            ("Signal.MeterSource", 1), ("Signal.DetectorSource", 1), ("Signal.TelIntSource", 1),
            ("DTMF.FreqTol", 1.5), ("DTMF.MinLevel", 0.01), ("FSK.LevelThreshold", 0.01), ("MeterPulse.FreqTol", 1), ("MeterPulse.MinLevel", 0.01),
            ("ToneA.Freq", 1000), ("ToneB.Freq", 1000), ("ToneC.Freq", 1000), ("ToneD.Freq", 1000), ("Data.PatternLength", 16),
        }) SetV(p, x);
        SetAt("MeterPulse.FreqValue", 0, 12000);
        SetAt("MeterPulse.FreqValue", 1, 16000);
        foreach (var c in new[] { "dtmfcap", "ringcap", "cascap", "mpcap" }) Caps[c] = new();
        BuildFlash(new()
        {
            (1, UnitId), (2, Description), (3, serial), (4, "[1.0]"), (5, "none"),
            (31, 150e-9), (32, 750.0), (33, 270.0), (40, "TBR-21"),           // complex impedance 1: C, R1 parallel, R2 series
            (34, 115e-9), (35, 820.0), (36, 220.0), (41, "German-ZR"),        // complex impedance 2
        });
    }

    public override double Period => V("TimerA.Rollover") / 5000;
    readonly List<(double at, double queued, int action, double par)> sched = new();
    readonly List<bool> fskBits = new();
    bool actionWritten, pulseBreak;
    int lastState = -1, lastPolarity = 1, pulseLeft, fskRef;
    double nextStatus, pulseNext, pulseStart = -1, lastTimer;
    Dictionary<string, double> dtmf, cas, ring, mp;

    public override bool OnLine => (int)V("Signal.TelIntSource") is 1 or 3;   // generators, or generators + audio in
    public bool HookClosed => On("TelInt.OffHook") && !pulseBreak && !On("TelInt.Disconnect");

    bool echoing;

    public override IEnumerable<Tone> Generated(double abs)
    {   // echo generator: each tap (Echo.Index 1..3) returns what the far end sent Delay ms ago, times Gain
        foreach (var t in base.Generated(abs)) yield return t;
        if (!On("Echo.Enable") || echoing) yield break;
        echoing = true;                                 // an echo of this unit's own echo is not sent back again
        var back = Enumerable.Range(1, 3).Where(i => At("Echo.Gain", i) != 0).SelectMany(i => Program.Line.FarEnd(this, abs - At("Echo.Delay", i) / 1000)
                                         .Select(t => t with { L = t.L * Math.Abs(At("Echo.Gain", i)) })).ToList();
        echoing = false;
        foreach (var t in back) yield return t;
    }

    int LineState()
    {
        double v = Math.Abs(Program.Line.Voltage), i = Math.Abs(Program.Line.Current);
        if (On("TelInt.Disconnect")) return 0;
        if (HookClosed) return i > 0 && i >= V("LineState.IDisconnect") ? 2 : 0;
        return v >= V("LineState.VOnHook") ? 3 : v >= V("LineState.VDisconnect") ? 1 : 0;
    }

    protected override double? Computed(string p, double abs) => p switch
    {
        "timera.value" => Timer(abs),
        "timera.rollcount" => Math.Floor((abs - T0) / Period),
        "linestate.state" => LineState(),
        "measure.level" => Meter(V("Signal.MeterSource"))[0],
        "measure.filteredlevel" => Meter(V("Signal.MeterSource"))[1],
        "measure.notchlevel" => Meter(V("Signal.MeterSource"))[2],
        "measure.freq" => Meter(V("Signal.MeterSource"))[3],
        "measure.linevoltage" or "measure.linevoltagefast" => Program.Line.Voltage,
        "measure.loopcurrent" => Program.Line.Current,
        "pulse.count" => pulseLeft,
        "mfgen.active" => Mf != null ? 1 : 0,
        _ => null,
    };

    protected override void Written(string p, double x, double abs)
    {
        switch (p)
        {
            case "timera.value": T0 = abs - x; break;
            case "status.enable": nextStatus = abs; break;
            case "scheduler.action": actionWritten = true; break;
            case "scheduler.reset": sched.Clear(); break;
            case "pulse.count": if (x > 0) StartPulse((int)x, abs); break;
            case "mfgen.active": if (x == 0) StopMf(abs); break;
            case "protection.reset": SetV("Protection.Status", 0); break;
            case "system.flagset": if (((int)x & 8) != 0) StopPattern(P(2009) != 0, abs); break;
            case "data.clear": fskBits.Clear(); break;
            case "data.addpattern": for (int i = 0; i < (int)V("Data.PatternLength"); i++) fskBits.Add((((int)x >> i) & 1) != 0); break;
        }
    }

    protected override void EndOfLine()
    {
        if (!actionWritten) return;
        actionWritten = false;
        double now = Program.Seconds;
        sched.Add((T0 + V("Scheduler.AtCount") * Period + V("Scheduler.AtTimer"), now, (int)V("Scheduler.Action"), V("Scheduler.Parameter")));
    }

    protected override void Quiet() { base.Quiet(); SetV("Status.Enable", 0); }

    protected override void ScriptStarted()
    {
        lastState = LineState();
        lastPolarity = Program.Line.Reversed ? -1 : 1;
        Script("Startup:" + lastState);
    }

    void Script(string message) => SendPort(4, Encoding.ASCII.GetBytes(message));
    void Event(int type, double abs, double value) => Script($"E:{type}:{Tm(abs)}:{Fmt(value)}");

    void SendPort(int port, byte[] payload)
    {   // MarkII data frame; script output only while the support script runs
        if (port != 3 && Proc[1] != 1) return;
        var f = new byte[payload.Length + 6];
        f[0] = 0x1B; f[1] = 1; f[2] = (byte)port; f[3] = (byte)payload.Length; f[4] = (byte)(payload.Length >> 8);
        payload.CopyTo(f, 5);
        int sum = 0;
        for (int i = 1; i < f.Length - 1; i++) sum += f[i];
        f[^1] = (byte)(-sum);
        Send(f);
    }

    protected override void PatternEvent(bool started, double abs, bool final) => Event(started ? 500 : 501, abs, final ? 1 : 0);
    protected override void MfEvent(bool started, double abs) => Event(started ? 206 : 207, abs, 0);
    protected override void FskEvent(bool started, double abs) => Event(started ? 208 : 209, abs, 0);

    void StartPulse(int transitions, double abs)
    {   // the started event follows on the next tick, after the reply to the command that started it
        pulseLeft = transitions;
        pulseNext = pulseStart = abs;
    }

    void Do(int action, double par, double t)
    {
        switch (action)
        {
            case 0: case 1: SetV("TelInt.OffHook", 1 - action); Event(201, t, 1 - action); break;
            case 2: case 3: SetV("TelInt.Disconnect", action - 2); Event(200, t, action - 2); break;
            case 4: SetV("Noise.Level", par); SetV("Noise.Enable", 1); Event(202, t, 0); break;
            case 5: SetV("Noise.Enable", 0); Event(203, t, 0); break;
            case 6: StartPulse((int)par, t); break;
            case 7: Mf = NewMf(t); break;
            case 8:
                Fsk = new FskBurst
                {
                    Start = t, Bits = fskBits.ToArray(), FSpace = V("ToneA.Freq"), FMark = V("ToneA.FreqMark"), LSpace = V("ToneA.Level"),
                    LMark = V("ToneA.LevelMark"), TMark = V("ToneA.BitTimeMark"), TSpace = V("ToneA.BitTimeSpace"),
                };
                break;
            case 9:
                if (((int)par & 8) != 0) StopPattern(P(2009) != 0, t);
                if (((int)par & 4) != 0) Pat = PatternFromPool(2001, t);
                break;
        }
    }

    public override void Tick(double abs)
    {
        foreach (var e in sched.Where(e => e.at <= abs).OrderBy(e => e.at).ToList())
        {
            sched.Remove(e);
            Do(e.action, e.par, Math.Max(e.at, e.queued));
        }
        if (pulseStart >= 0) { Event(204, pulseStart, 0); pulseStart = -1; }
        while (pulseLeft > 0 && abs >= pulseNext)
        {   // break and make alternate; done after the last transition
            pulseBreak = !pulseBreak;
            pulseLeft--;
            if (pulseLeft == 0) { pulseBreak = false; Event(205, pulseNext, 0); }
            pulseNext += pulseBreak ? V("Pulse.Break") : V("Pulse.Make");
        }
        TickBursts(abs);

        if (HookClosed && Math.Pow(Program.Line.Current / 1000, 2) * V("TelInt.OffHkDCRes") > 1.0)
        {   // more than 1 W in the off-hook DC load: disconnect until Protection.Reset
            SetV("Protection.Status", 2);
            SetV("TelInt.Disconnect", 1);
            Event(103, abs, 0);
        }
        int state = LineState(), polarity = Program.Line.Reversed ? -1 : 1;
        if (state != lastState) { lastState = state; Event(state, abs, 0); }
        if (polarity != lastPolarity) { lastPolarity = polarity; Event(4, abs, polarity); }

        var seen = Program.Line.Signals(this, V("Signal.DetectorSource")).ToList();
        var d = On("DTMF.Enable") ? DualTone(seen, Rows, Cols, V("DTMF.FreqTol"), V("DTMF.MinLevel")) : null;
        if (d != null && dtmf == null) { SetV("DTMF.LowFreq", d["lowfreq"]); SetV("DTMF.HighFreq", d["highfreq"]); SetV("DTMF.LowLevel", d["lowlevel"]); SetV("DTMF.HighLevel", d["highlevel"]); }
        if (Track("dtmfcap", ref dtmf, d, abs, "starttime", "stoptime")) Script("S:D");
        if (Track("cascap", ref cas, DualTone(seen, [2130], [2750], 1.5, 0.01), abs, "starttime", "stoptime")) Script("S:C");
        var r = seen.FirstOrDefault(t => t.Kind == "ring");
        var ringFound = r.Kind == null ? null : new Dictionary<string, double>
        {
            ["key"] = 0, ["level"] = r.L, ["freq"] = r.F, ["dc"] = r.Dc, ["voltmax"] = r.Dc + r.L * Math.Sqrt(2), ["voltmin"] = r.Dc - r.L * Math.Sqrt(2),
        };
        if (Track("ringcap", ref ring, ringFound, abs, "start", "end")) Script("S:R");
        var m = seen.FirstOrDefault(t => t.Kind == "mp" && On("MeterPulse.Enable") && t.L >= V("MeterPulse.MinLevel")
                                         && Enumerable.Range(0, 8).Any(i => At("MeterPulse.FreqValue", i) > 0 && Math.Abs(t.F - At("MeterPulse.FreqValue", i)) <= At("MeterPulse.FreqValue", i) * V("MeterPulse.FreqTol") / 100));
        var mpFound = m.Kind == null ? null : new Dictionary<string, double> { ["key"] = 0, ["freq"] = m.F, ["level"] = m.L };
        if (Track("mpcap", ref mp, mpFound, abs, "start", "end")) Script("S:M");

        if (On("Status.Enable") && abs >= nextStatus)
        {
            nextStatus = abs + Math.Max(V("Status.Interval"), 0.01);
            SendStatus(abs, state, seen);
        }
    }

    void SendStatus(double abs, int state, List<Tone> seen)
    {
        var m = Meter(V("Signal.MeterSource"));
        double v = Math.Abs(Program.Line.Voltage), i = Math.Abs(Program.Line.Current), t = Timer(abs);
        int a = (HookClosed ? 2 : 0) | (Program.Line.Reversed ? 4 : 0) | (state & 1) << 3 | (state >> 1 & 1) << 4
                | (ring != null ? 0x40 : 0) | (dtmf != null ? 0x80 : 0) | (seen.Any(x => x.Kind == "fsk") ? 0x100 : 0);
        int b = (On("Noise.Enable") ? 1 : 0) | (On("ToneA.Enable") ? 2 : 0) | (On("ToneB.Enable") ? 4 : 0) | (On("ToneC.Enable") ? 8 : 0)
                | (On("ToneD.Enable") ? 0x10 : 0) | (Fsk != null ? 0x20 : 0) | (pulseLeft > 0 ? 0x80 : 0);
        // Timer_A, B, C; level, filtered, notch (squared); freq; line V, loop I, CM V; RMS squared x5;
        // last Timer_A; then max/min pairs of level, filtered, notch, freq, V, I, CM V.
        double[] c = [t, 0, 0, m[0] * m[0], m[1] * m[1], m[2] * m[2], m[3], v, i, 0, v * v, i * i, 0, v * v, 0, lastTimer,
                      m[0] * m[0], m[0] * m[0], m[1] * m[1], m[1] * m[1], m[2] * m[2], m[2] * m[2], m[3], m[3], v, v, i, i, 0, 0];
        lastTimer = t;
        var p = new byte[148];
        BitConverter.GetBytes(a).CopyTo(p, 0);
        BitConverter.GetBytes(b).CopyTo(p, 4);
        for (int k = 0; k < c.Length; k++) BitConverter.GetBytes(C31(c[k])).CopyTo(p, 8 + 4 * k);
        SendPort(3, p);
    }

    static int C31(double x)
    {   // TI C31 float of |x|: exponent in bits 31-24, fraction in bits 22-0; zero is 0x80000000
        // Because only the magnitude is encoded, bit 23 is always 0 here and a negative value is
        // sent as its positive counterpart, whereas the TMS320C3x float format uses bit 23 as the
        // sign and holds a negative mantissa in two's complement; likewise any magnitude below
        // 1e-30 becomes the zero code, though the format can hold values down to 2^-127.
        x = Math.Abs(x);
        if (x < 1e-30) return unchecked((int)0x80000000);
        int e = (int)Math.Floor(Math.Log2(x)), f = (int)Math.Round((x / Math.Pow(2, e) - 1) * (1 << 23));
        if (f >= 1 << 23) { e++; f = 0; }
        return (e & 0xFF) << 24 | f;
    }

    public override void FskHeard(Device from, FskBurst b, byte[] message)
    {
        if (!Line.Sees(this, from, V("Signal.DetectorSource")) || !On("FSK.Enable") || message.Length == 0
            || Math.Min(b.LMark, b.LSpace) < V("FSK.LevelThreshold")) return;
        int refNum = ++fskRef;
        Script($"FSK:{refNum}:{Tm(b.Start)}:0:{Tm(b.End)}:{message.Length}");
        var p = new byte[8 + 2 * message.Length];
        BitConverter.GetBytes(refNum).CopyTo(p, 4);
        for (int k = 0; k < message.Length; k++) p[8 + 2 * k] = message[k];
        SendPort(7, p);
    }
}
