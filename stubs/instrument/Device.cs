// Stand-in for what both instruments' firmware does alike: the HAL text commands (?H/>H HOP
// properties, numbered by the HOP XML table the library embeds; ?V script processor status;
// ?G/>G script data pool; P… script program; F… flash), the flash image holding the unit data
// Initialize reads, the support-script processors, the device clock, capture FIFOs, and the
// generator bursts both models run (tone patterns, MF symbol strings, FSK bit streams).
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

// A signal component: frequency (Hz, < 0 for broadband noise), level (Vrms), kind, DC offset (V).
record struct Tone(double F, double L, string Kind = "tone", double Dc = 0);

abstract class Device
{
    public readonly string Serial, Model, Description, UnitId, Version;
    public double T0;                                   // Program.Seconds at timer zero
    public abstract double Period { get; }              // timer rollover, s
    public MfBurst Mf;
    public FskBurst Fsk;
    public Pattern Pat;
    public readonly int[] Proc = new int[7];            // script processor status 1..6
    protected readonly Dictionary<int, double> Pool = new();
    protected readonly Dictionary<string, List<Dictionary<string, double>>> Caps = new();
    protected static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    readonly Dictionary<int, string> names = new();     // HOP number -> "object.property"
    readonly HashSet<int> stringProps = new();
    readonly Dictionary<string, double> values = new();
    readonly Dictionary<string, string> texts = new();
    static readonly Dictionary<string, string> Indexed = new()
    {
        ["mfgen.value"] = "mfgen.index", ["echo.delay"] = "echo.index", ["echo.gain"] = "echo.index",
        ["meterpulse.freqvalue"] = "meterpulse.freqindex", ["system.subvalue"] = "system.subindex",
    };
    readonly byte[] flash = new byte[0x20000], sector = new byte[0x4000];
    readonly string[] procName = new string[7];
    string program = "";
    Stream session;
    List<byte> frame;
    readonly StringBuilder text = new();

    protected Device(string serial, string model, string description, string unitId, string version, string hopXml)
    {
        (Serial, Model, Description, UnitId, Version) = (serial, model, description, unitId, version);
        var doc = new XmlDocument();
        doc.Load(hopXml);
        foreach (XmlElement o in doc.GetElementsByTagName("Object"))
            foreach (XmlElement p in o.GetElementsByTagName("Property"))
            {
                int n = int.Parse(p.GetAttribute("Number"), Inv);
                names[n] = (o.GetAttribute("Name") + "." + p.GetAttribute("Name")).ToLowerInvariant();
                if (p.GetAttribute("Type").Equals("String", StringComparison.OrdinalIgnoreCase)) stringProps.Add(n);
            }
    }

    // ---- values ----
    string Key(string p) { p = p.ToLowerInvariant(); return Indexed.TryGetValue(p, out var ix) ? p + "#" + (int)V(ix) : p; }
    public double V(string p) => values.TryGetValue(Key(p), out var x) ? x : 0;
    public bool On(string p) => V(p) != 0;
    public void SetV(string p, double x) => values[Key(p)] = x;
    public double At(string p, int i) => values.TryGetValue(p.ToLowerInvariant() + "#" + i, out var x) ? x : 0;
    public void SetAt(string p, int i, double x) => values[p.ToLowerInvariant() + "#" + i] = x;
    protected string Text(string p) => texts.GetValueOrDefault(p.ToLowerInvariant(), "");
    protected double P(int r) => Pool.GetValueOrDefault(r);
    public double Timer(double abs) { double t = (abs - T0) % Period; return t < 0 ? t + Period : t; }
    protected string Tm(double abs) => Fmt(Timer(abs));
    protected static string Fmt(double x) => x.ToString("R", Inv);

    protected virtual double? Computed(string p, double abs) => null;
    protected virtual void Written(string p, double x, double abs) { }
    protected virtual void EndOfLine() { }
    protected virtual void ScriptStarted() { }
    protected virtual void Resume(string process) { }
    public abstract void Tick(double abs);

    double Read(string p)
    {
        var c = Computed(p, Program.Seconds);
        if (c.HasValue) return c.Value;
        var (obj, field) = (p[..p.IndexOf('.')], p[(p.IndexOf('.') + 1)..]);
        if (Caps.TryGetValue(obj, out var fifo) && field != "index")
        {
            if (field is "count" or "numdigits") return fifo.Count;
            int i = (int)V(obj + ".index");
            return i < fifo.Count && fifo[i].TryGetValue(field, out var y) ? y : -1;
        }
        return V(p);
    }

    protected void Write(string p, double x)
    {
        SetV(p, x);
        if (p.EndsWith(".delete") && Caps.TryGetValue(p[..p.IndexOf('.')], out var fifo) && fifo.Count > 0) fifo.RemoveAt(0);
        Written(p, x, Program.Seconds);
    }

    protected void WriteHop(int number, double x) { if (names.TryGetValue(number, out var p)) Write(p, x); }

    // ---- session and byte stream ----
    public bool Busy => session != null;
    public void Attach(Stream s)
    {   // a new connection starts from empty capture FIFOs: the host cannot tell old records from new
        session = s; frame = null; text.Clear(); Quiet();
        foreach (var fifo in Caps.Values) fifo.Clear();
    }
    public void Detach(Stream s) { if (session == s) { session = null; Quiet(); } }
    protected virtual void Quiet() => Array.Clear(Proc);   // new connection / ShutUp: no unsolicited output

    public void Send(byte[] b)
    {
        try { session?.Write(b, 0, b.Length); } catch (IOException) { } catch (ObjectDisposedException) { }
    }

    public void Receive(byte[] b, int n)
    {
        for (int i = 0; i < n; i++)
        {
            byte x = b[i];
            if (frame != null)
            {   // host binary frame after ESC: type 0 = ShutUp (3 bytes), 1 = data, 2 = flow control
                frame.Add(x);
                int need = frame[0] switch { 0 => 3, 1 => frame.Count >= 4 ? 5 + frame[2] + frame[3] * 256 : int.MaxValue, 2 => 7, _ => 1 };
                if (frame.Count >= need) { if (frame[0] == 0) Quiet(); frame = null; }
            }
            else if (x == 0x1B) frame = new List<byte>();
            else if (x == '\r') { string line = text.ToString(); text.Clear(); if (line.Length > 0) Execute(line); }
            else if (x != '\n') text.Append((char)x);
        }
    }

    void Execute(string line)
    {
        var replies = new List<string>();
        foreach (var c in Split(line))
        {
            string r;
            try { r = Command(c); } catch (Exception) { r = "Err=100"; }
            if (r != null) replies.Add(r);
        }
        EndOfLine();
        string reply = string.Join(":", replies);
        if (Program.Trace) Console.Error.WriteLine($"{Serial} {line} -> {reply}");
        if (replies.Count > 0) Send(Encoding.ASCII.GetBytes(reply + "\r"));
    }

    static List<string> Split(string s)
    {   // commands are joined by ':' outside quotes
        var r = new List<string>();
        int q = 0, last = 0;
        for (int i = 0; i < s.Length; i++)
            if (s[i] == '"') q++;
            else if (s[i] == ':' && q % 2 == 0) { r.Add(s[last..i]); last = i + 1; }
        r.Add(s[last..]);
        return r;
    }

    static string Quote(string s) => "\"" + s.Replace("\"", "\"\"") + "\"";
    static string Unquote(string s) => s.Length >= 2 && s[0] == '"' ? s[1..^1].Replace("\"\"", "\"") : s;
    static double Num(string s) => double.Parse(s, NumberStyles.Float, Inv);

    string Command(string c)
    {
        switch (c.Length >= 2 ? c[..2] : c)
        {
            case "?H":
            {
                int n = int.Parse(c[3..], Inv);
                if (c[2] == 'S' && n <= 5) return Quote(SystemString(n));
                if (!names.TryGetValue(n, out var p)) return "Err=" + (150000 + n);
                return stringProps.Contains(n) ? Quote(texts.GetValueOrDefault(p, "")) : Fmt(Read(p));
            }
            case ">H":
            {
                int eq = c.IndexOf('='), n = int.Parse(c[3..eq], Inv);
                if (n == 11) return null;                       // hard reset: no reply
                if (!names.TryGetValue(n, out var p)) return "Err=" + (100000 + n);
                if (stringProps.Contains(n)) texts[p] = Unquote(c[(eq + 1)..]); else Write(p, Num(c[(eq + 1)..]));
                return "OK";
            }
            case "?V":
            {
                int n = int.Parse(c[3..], Inv);
                return Fmt(n % 100 == 3 && n / 100 is >= 1 and <= 6 ? Proc[n / 100] : 0);
            }
            case "?G": return Fmt(P(int.Parse(c[3..], Inv)));
            case ">G": { int eq = c.IndexOf('='); Pool[int.Parse(c[3..eq], Inv)] = Num(c[(eq + 1)..]); return "OK"; }
            case "PC": program = ""; return "OK";
            case "PL": program += Unquote(c[2..]); return "OK";
            case "PS": StartScript(c[2] - '0'); return "OK";
            case "PX": { int p = int.Parse(c[2..], Inv); for (int i = 1; i <= 6; i++) if (p == 0 || p == i) Proc[i] = 0; return "OK"; }
            case "PR": { int p = int.Parse(c[2..], Inv); Proc[p] = 1; Resume(procName[p] ?? ""); return "OK"; }
            case "PH": Proc[int.Parse(c[2..], Inv)] = 2; return "OK";
            case "PT": Proc[int.Parse(c[2..], Inv)] = 3; return "OK";
        }
        if (c.StartsWith("FERASE")) { Array.Fill(flash, (byte)0xFF, Sector(c[6..]), 0x4000); return "OK"; }
        if (c.StartsWith("FL")) { Array.Copy(flash, Sector(c[2..]), sector, 0, 0x4000); return "OK"; }
        if (c.StartsWith("FS")) { Array.Copy(sector, 0, flash, Sector(c[2..]), 0x4000); return "OK"; }
        if (c.StartsWith("FR"))
        {
            var f = c[2..].Split('|');
            int off = int.Parse(f[0], Inv), n = int.Parse(f[1], Inv);
            if (off < 0 || n < 1 || n > 128 || off + n > 0x4000) return "Err=112";
            return Quote(Convert.ToHexString(sector, off, n));
        }
        if (c.StartsWith("FW"))
        {
            var f = c[2..].Split('|', 2);
            Convert.FromHexString(Unquote(f[1])).CopyTo(sector, int.Parse(f[0], Inv));
            return "OK";
        }
        return "Err=100";
    }

    static int Sector(string s) { int k = int.Parse(s, Inv); return k is >= 0 and <= 7 ? k * 0x4000 : throw new ArgumentException(); }

    string SystemString(int n) => n switch
    {
        1 => UnitId,
        2 => $"{Model} Software Version [{Version}] (1)",
        _ => "[1.0]",                                      // HAL, file system and VTP versions
    };

    // The support script names its processes ("process <n> <name>"); running it starts them all.
    void StartScript(int p)
    {
        Proc[p] = 1;
        foreach (Match m in Regex.Matches(program, @"process\s+(\d)\s+(\w+)", RegexOptions.IgnoreCase))
        {
            int k = m.Groups[1].Value[0] - '0';
            if (k is >= 1 and <= 6) { Proc[k] = 1; procName[k] = m.Groups[2].Value; }
        }
        ScriptStarted();
    }

    // ---- flash: directory at 0x4000, files from 0x4800; UPD = 0x20000, FlashVersion = 0x20001 ----
    protected void BuildFlash(List<(int num, object v)> upd)
    {
        Array.Fill(flash, (byte)0xFF);
        var files = new[] { (0x20000, upd), (0x20001, new List<(int, object)> { (2, "2020-01-01"), (3, 1), (4, "SI"), (5, "stand-in") }) };
        int at = 0x4800;
        Put(0x4000, files.Length);
        for (int f = 0; f < files.Length; f++)
        {
            var ms = new MemoryStream();
            var w = new BinaryWriter(ms);
            w.Write(files[f].Item2.Count);
            foreach (var (num, v) in files[f].Item2)
            {
                byte[] d = v switch
                {
                    int i => BitConverter.GetBytes(i),
                    double x => Encoding.ASCII.GetBytes(Fmt(x) + "\0"),
                    _ => Encoding.UTF8.GetBytes(v + "\0"),
                };
                w.Write(num); w.Write(v is int ? 1 : v is double ? 2 : 3); w.Write(d.Length); w.Write(d);
            }
            var bytes = ms.ToArray();
            bytes.CopyTo(flash, at);
            Put(0x4004 + 16 * f, files[f].Item1); Put(0x4008 + 16 * f, at); Put(0x400C + 16 * f, bytes.Length); Put(0x4010 + 16 * f, 0);
            at += (bytes.Length + 255) / 256 * 256;
        }
    }

    void Put(int at, int x) => BitConverter.GetBytes(x).CopyTo(flash, at);

    // ---- signals this instrument puts out ----
    public virtual bool OnLine => true;                 // its generators reach the line

    public virtual IEnumerable<Tone> Generated(double abs)
    {
        foreach (var t in "ABCD")
            if (On($"Tone{t}.Enable")) yield return new Tone(V($"Tone{t}.Freq"), V($"Tone{t}.Level"));
        if (On("Noise.Enable")) yield return new Tone(-1, V("Noise.Level"), "noise");
        if (Mf != null && Mf.Started) foreach (var t in Mf.At(abs)) yield return t;
        if (Fsk != null && Fsk.Started && Fsk.At(abs) is Tone f) yield return f;
    }

    // Meter readings of what the given source sees: level, filtered level, notched level, frequency.
    protected double[] Meter(double source)
    {
        var all = Program.Line.Signals(this, source).ToList();
        var filtered = all.Where(t => MainPass(t.F)).ToList();
        var notched = filtered.Where(t => NotchPass(t.F)).ToList();
        var top = filtered.Where(t => t.F > 0).OrderByDescending(t => t.L).FirstOrDefault();
        // These readings are root-sum-squares of the listed tone levels, and the frequency is that
        // of the strongest filtered tone, rather than values measured from a waveform as a real
        // meter does.
        return [Rms(all), Rms(filtered), Rms(notched), top.F];
    }

    static double Rms(List<Tone> s) => Math.Sqrt(s.Sum(t => t.L * t.L));

    bool MainPass(double f)
    {   // ideal filters; weighting filters pass everything
        double lo = V("Filter.LoFreq"), hi = V("Filter.HiFreq");
        if (f < 0) return true;
        return (int)V("Filter.Type") switch
        {
            1 => f <= lo,
            2 => f >= hi,
            3 => f >= hi && f <= lo,
            4 => Math.Abs(f - lo) <= lo * 0.1,
            5 => Math.Abs(f - lo) > lo * 0.05,
            6 => Math.Abs(f - lo) > lo * 0.05 && Math.Abs(f - hi) > hi * 0.05,
            _ => true,
        };
    }

    bool NotchPass(double f)
    {
        int n = (int)V("Filter.NumNotch");
        double n1 = V("Filter.N1Freq"), n2 = V("Filter.N2Freq");
        return f < 0 || !(n >= 1 && Math.Abs(f - n1) <= n1 * 0.05 || n >= 2 && Math.Abs(f - n2) <= n2 * 0.05);
    }

    // ---- detection: a record opens when a signal appears and is filed in its FIFO when it ends ----
    protected bool Track(string fifo, ref Dictionary<string, double> open, Dictionary<string, double> found, double abs, string start, string stop)
    {
        bool ended = false;
        if (open != null && (found == null || found["key"] != open["key"]))
        {
            open[stop] = Timer(abs);
            Caps[fifo].Add(open);
            open = null;
            ended = true;
        }
        if (open == null && found != null) { open = found; open[start] = Timer(abs); }
        return ended;
    }

    protected static readonly double[] Rows = [697, 770, 852, 941], Cols = [1209, 1336, 1477, 1633];

    protected static Dictionary<string, double> DualTone(List<Tone> s, double[] lows, double[] highs, double tolPercent, double minLevel)
    {
        double tol = tolPercent > 0 ? tolPercent / 100 : 0.015;
        int li = -1, hi = -1;
        Tone lo = default, hg = default;
        foreach (var t in s.Where(t => t.Kind == "tone" && t.L >= minLevel && t.L > 0))
        {
            int i = Array.FindIndex(lows, f => Math.Abs(t.F - f) <= f * tol), j = Array.FindIndex(highs, f => Math.Abs(t.F - f) <= f * tol);
            if (i >= 0 && t.L > lo.L) { lo = t; li = i; }
            if (j >= 0 && t.L > hg.L) { hg = t; hi = j; }
        }
        if (li < 0 || hi < 0) return null;
        return new() { ["key"] = li * 4 + hi, ["digit"] = li * 4 + hi + 1, ["lowfreq"] = lo.F, ["lowlevel"] = lo.L, ["highfreq"] = hg.F, ["highlevel"] = hg.L };
    }

    // ---- generator bursts ----
    protected void Gate(int mask, bool on)
    {
        string[] g = ["ToneA.Enable", "ToneB.Enable", "ToneC.Enable", "ToneD.Enable", "Noise.Enable", "Ring.Enable"];
        for (int b = 0; b < g.Length; b++) if ((mask & (1 << b)) != 0) SetV(g[b], on ? 1 : 0);
    }

    protected abstract void PatternEvent(bool started, double abs, bool final);
    protected abstract void MfEvent(bool started, double abs);
    protected abstract void FskEvent(bool started, double abs);

    // Pattern locals from the data pool, starting at the cycle count: cycles, intervals, 3 on/off
    // pairs (ms), final state, signal mask.
    protected Pattern PatternFromPool(int first, double start) => new()
    {
        Start = start, Cycles = (int)P(first), Intervals = Math.Min((int)P(first + 1), 3),
        Times = Enumerable.Range(first + 2, 6).Select(r => P(r) / 1000).ToArray(), Final = P(first + 8) != 0, Mask = (int)P(first + 9),
    };

    protected void StopPattern(bool final, double abs)
    {
        if (Pat == null) return;
        Gate(Pat.Mask, final);
        PatternEvent(false, abs, final);
        Pat = null;
    }

    protected MfBurst NewMf(double start)
    {
        var steps = new List<(double, double, Tone[])>();
        foreach (char ch in Text("MFGen.String"))
        {
            int k = "1234567890*#ABCDEFGH".IndexOf(char.ToUpperInvariant(ch));
            if (k < 0) continue;
            var tones = new[] { new Tone(At("MFGen.Value", 5 * k + 1), At("MFGen.Value", 5 * k + 3)), new Tone(At("MFGen.Value", 5 * k + 2), At("MFGen.Value", 5 * k + 4)) };
            steps.Add((At("MFGen.Value", 5 * k + 5) / 1000, At("MFGen.Value", 1001 + k) / 1000, tones.Where(t => t.L > 0).ToArray()));
        }
        return new MfBurst { Start = start, Steps = steps };
    }

    protected void StopMf(double abs)
    {
        if (Mf == null) return;
        MfEvent(false, abs);
        Mf = null;
    }

    protected void TickBursts(double abs)
    {
        if (Pat != null && abs >= Pat.Start)
        {
            if (!Pat.Started) { Pat.Started = true; PatternEvent(true, Pat.Start, false); }
            bool? g = Pat.Gate(abs);
            if (g == null) StopPattern(Pat.Final, Pat.End);
            else Gate(Pat.Mask, g.Value);
        }
        if (Mf != null && abs >= Mf.Start)
        {
            if (!Mf.Started) { Mf.Started = true; MfEvent(true, Mf.Start); }
            if (abs >= Mf.End) StopMf(Mf.End);
        }
        if (Fsk != null && abs >= Fsk.Start)
        {
            if (!Fsk.Started) { Fsk.Started = true; FskEvent(true, Fsk.Start); }
            if (abs >= Fsk.End)
            {
                var b = Fsk;
                Fsk = null;
                FskEvent(false, b.End);
                Program.Line.DeliverFsk(this, b);
            }
        }
    }

    // An FSK burst on the line reaches this instrument's FSK detector.
    public virtual void FskHeard(Device from, FskBurst b, byte[] message) { }
}

class Pattern
{
    public double Start;
    public int Cycles, Intervals, Mask;      // Cycles < 0: forever; 0: steady, final state at once
    public double[] Times;                   // on1, off1, on2, off2, on3, off3 (s)
    public bool Final, Started;
    double CycleTime => Times.Take(2 * Intervals).Sum();
    public double End => Cycles <= 0 || CycleTime <= 0 ? (Cycles < 0 ? double.MaxValue : Start) : Start + Cycles * CycleTime;

    public bool? Gate(double abs)             // on/off now, or null when finished
    {
        if (abs >= End) return null;
        if (CycleTime <= 0) return Final;
        double e = (abs - Start) % CycleTime;
        for (int i = 0; i < 2 * Intervals; i++) { if (e < Times[i]) return i % 2 == 0; e -= Times[i]; }
        return false;
    }
}

class MfBurst
{
    public double Start;
    public bool Started;
    public List<(double on, double off, Tone[] tones)> Steps;
    public double End => Start + Steps.Sum(s => s.on + s.off);

    public Tone[] At(double abs)
    {
        double e = abs - Start;
        foreach (var (on, off, tones) in Steps) { if (e < on) return tones; e -= on + off; if (e < 0) return []; }
        return [];
    }
}

class FskBurst
{
    public double Start, FMark, FSpace, LMark, LSpace, TMark, TSpace;
    public bool[] Bits;
    public bool Started;
    public double End => Start + Bits.Sum(b => b ? TMark : TSpace);

    public Tone? At(double abs)
    {
        double e = abs - Start;
        foreach (var b in Bits) { e -= b ? TMark : TSpace; if (e < 0) return b ? new Tone(FMark, LMark, "fsk") : new Tone(FSpace, LSpace, "fsk"); }
        return null;
    }

    // UART decode: after the first run of >= 10 mark bits, bytes framed start 0, 8 bits LSB first, stop 1.
    public byte[] Decode()
    {
        var r = new List<byte>();
        int i = 0, run = 0;
        for (; i < Bits.Length && run < 10; i++) run = Bits[i] ? run + 1 : 0;
        while (true)
        {
            while (i < Bits.Length && Bits[i]) i++;
            if (i + 8 >= Bits.Length) break;
            int v = 0;
            for (int k = 0; k < 8; k++) if (Bits[i + 1 + k]) v |= 1 << k;
            r.Add((byte)v);
            i += 10;
        }
        return r.ToArray();
    }
}
