// Stand-in for the telephone line between the two instruments: the AI-7280 feeds it (voltage,
// current limit, open-circuit interval, reversal), the AI-5620's hook closes the loop through its
// off-hook DC resistance, and every signal either instrument generates is on it. Signals are
// values (frequency, level), not waveforms.
class Line(Ai5620 te, Ai7280 co)
{
    readonly Device[] all = [te, co];

    public bool FeedOn => !co.On("TelInt.OSI");
    public bool Closed => FeedOn && te.HookClosed;
    public bool Reversed => co.On("TelInt.Reverse");
    double Load => Math.Max(te.V("TelInt.OffHkDCRes"), 1);

    public double Current   // mA; a negative TelInt.Current means constant-voltage feed (400 ohm bridge)
    {
        get
        {
            if (!Closed) return 0;
            double v = co.V("TelInt.Voltage"), limit = co.V("TelInt.Current");
            return limit > 0 ? Math.Min(limit, v / Load * 1000) : v / (Load + 400) * 1000;
        }
    }

    public double Voltage => (!FeedOn ? 0 : Closed ? Current / 1000 * Load : co.V("TelInt.Voltage")) * (Reversed ? -1 : 1);

    // What a meter or detector sees: nothing (0 off, 3 audio input), the instrument's own
    // generators (4 generator, 5 transmit), otherwise everything either instrument puts on the line.
    public static bool Sees(Device viewer, Device from, double source) => (int)source switch
    {
        0 or 3 => false,
        4 or 5 => from == viewer,
        _ => from.OnLine,
    };

    public IEnumerable<Tone> Signals(Device viewer, double source)
    {
        double now = Program.Seconds;
        return all.Where(d => Sees(viewer, d, source)).SelectMany(d => d.Generated(now));
    }

    // What the other instrument puts on the line, as it was at the given time.
    public IEnumerable<Tone> FarEnd(Device viewer, double abs) => all.Where(d => d != viewer && d.OnLine).SelectMany(d => d.Generated(abs));

    public void DeliverFsk(Device from, FskBurst b)
    {
        var message = b.Decode();
        foreach (var d in all) d.FskHeard(from, b, message);
    }
}
