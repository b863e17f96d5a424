// Stand-in for the two telephony test instruments the library drives over USB: an AI-5620 TE
// simulator (SN140001) and an AI-7280 CO simulator (SN120001) sharing one telephone line.
// It sits behind the FTDI driver stand-in (stubs/ftd2xx), which connects here over TCP:
// "LIST" lists the instruments, "OPEN <serial>" turns the connection into that instrument's
// byte stream (protocol: stubs/ftd2xx/ftd2xx.c top comment).
// Usage: OBTAZA_INSTRUMENT_PORT=<port> dotnet Instrument.dll [resource dir] [--trace]
// (port 0 picks a free port; the port is printed as "listening on 127.0.0.1:<port>").
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text;

static class Program
{
    public static readonly object Sync = new();   // one lock for all instrument state
    static readonly Stopwatch Clock = Stopwatch.StartNew();
    public static double Seconds => Clock.Elapsed.TotalSeconds;
    public static bool Trace;
    public static Line Line;
    static Device[] devices;

    static int Main(string[] args)
    {
        Trace = args.Contains("--trace");
        // The HOP tables are the ones the library embeds: Obtaza/My/Resources.
        string dir = args.FirstOrDefault(a => !a.StartsWith("--"))
                     ?? Path.GetFullPath(Path.Combine(SourceDir(), "../../Obtaza/My/Resources"));
        if (!int.TryParse(Environment.GetEnvironmentVariable("OBTAZA_INSTRUMENT_PORT"), out int port))
        {
            Console.Error.WriteLine("set OBTAZA_INSTRUMENT_PORT to the TCP port to listen on");
            return 2;
        }
        var te = new Ai5620("SN140001", Path.Combine(dir, "AI_5620.xml"));
        var co = new Ai7280("SN120001", Path.Combine(dir, "AI_7280.xml"));
        Line = new Line(te, co);
        devices = [te, co];
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("listening on 127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
        new Thread(Ticker) { IsBackground = true }.Start();
        while (true)
        {
            var c = listener.AcceptTcpClient();
            new Thread(() => Serve(c)) { IsBackground = true }.Start();
        }
    }

    static string SourceDir([CallerFilePath] string path = "") => Path.GetDirectoryName(path);

    static void Ticker()
    {
        while (true)
        {
            Thread.Sleep(5);
            try { lock (Sync) foreach (var d in devices) d.Tick(Seconds); }
            catch (Exception e) { Console.Error.WriteLine(e); }
        }
    }

    static void Serve(TcpClient c)
    {
        c.NoDelay = true;
        var s = c.GetStream();
        Device d = null;
        try
        {
            c.ReceiveTimeout = 2000;
            string hello = ReadLine(s);
            c.ReceiveTimeout = 0;
            lock (Sync)
            {
                if (hello == "LIST")
                    Write(s, string.Concat(devices.Select(x => x.Serial + "\t" + x.Description + "\n")) + "\n");
                else if (hello.StartsWith("OPEN "))
                {
                    d = devices.FirstOrDefault(x => x.Serial == hello[5..].Trim() && !x.Busy);
                    Write(s, d == null ? "ERR\n" : "OK\n");
                    d?.Attach(s);
                }
            }
            if (d == null) return;
            var buf = new byte[4096];
            int n;
            while ((n = s.Read(buf, 0, buf.Length)) > 0)
                lock (Sync) d.Receive(buf, n);
        }
        catch (IOException) { }
        finally
        {
            if (d != null) lock (Sync) d.Detach(s);
            c.Close();
        }
    }

    static string ReadLine(Stream s)
    {
        var sb = new StringBuilder();
        int b;
        while ((b = s.ReadByte()) >= 0 && b != '\n') if (b != '\r') sb.Append((char)b);
        return sb.ToString();
    }

    static void Write(Stream s, string text) { var b = Encoding.ASCII.GetBytes(text); s.Write(b, 0, b.Length); }
}
