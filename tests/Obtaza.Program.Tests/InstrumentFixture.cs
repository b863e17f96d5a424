using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace Obtaza.Tests
{
    /// <summary>
    /// Starts the stand-in instrument (stubs/instrument) once for the tests that need a unit, and
    /// points the driver stand-in (stubs/ftd2xx) at it.
    /// </summary>
    public class InstrumentFixture : IDisposable
    {
        readonly Process _Process;

        public InstrumentFixture()
        {
            var Dir = Path.GetDirectoryName(typeof(InstrumentFixture).Assembly.Location);
            var Info = new ProcessStartInfo("dotnet", "\"" + Path.Combine(Dir, "instrument", "Instrument.dll") + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            Info.EnvironmentVariables["OBTAZA_INSTRUMENT_PORT"] = "0";
            _Process = Process.Start(Info);
            // The first line reads "listening on 127.0.0.1:<port>".
            var Line = _Process.StandardOutput.ReadLine();
            Environment.SetEnvironmentVariable("OBTAZA_INSTRUMENT_PORT", Line.Substring(Line.LastIndexOf(':') + 1));
        }

        public void Dispose()
        {
            _Process.Kill();
        }
    }

    [CollectionDefinition("Instrument")]
    public class InstrumentCollection : ICollectionFixture<InstrumentFixture>
    {
    }
}
