''' <summary>
''' Starts the stand-in instrument (stubs/instrument) once for the tests that need a unit, and
''' points the driver stand-in (stubs/ftd2xx) at it.
''' </summary>
Public Class InstrumentFixture
    Implements IDisposable

    Private ReadOnly _Process As Process

    Public Sub New()
        Dim Dir = IO.Path.GetDirectoryName(GetType(InstrumentFixture).Assembly.Location)
        Dim Info As New ProcessStartInfo("dotnet", """" & IO.Path.Combine(Dir, "instrument", "Instrument.dll") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Info.EnvironmentVariables("OBTAZA_INSTRUMENT_PORT") = "0"
        _Process = Process.Start(Info)
        ' The first line reads "listening on 127.0.0.1:<port>".
        Dim Line = _Process.StandardOutput.ReadLine()
        Environment.SetEnvironmentVariable("OBTAZA_INSTRUMENT_PORT", Line.Substring(Line.LastIndexOf(":"c) + 1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Process.Kill()
    End Sub
End Class

<CollectionDefinition("Instrument")>
Public Class InstrumentCollection
    Implements ICollectionFixture(Of InstrumentFixture)
End Class

''' <summary>
''' Waiting for the stand-in, and what a unit has detected.
''' </summary>
Public Module Instrument

    ''' <summary>Polls every 20 ms until the condition holds or the time runs out.</summary>
    Public Function Within(Seconds As Double, Condition As Func(Of Boolean)) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do
            If Condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While sw.Elapsed.TotalSeconds < Seconds
        Return Condition()
    End Function

    ''' <summary>The signals of one type a unit has detected so far, by index: enumerating fails if one comes in.</summary>
    Public Function Seen(Of T)(List As DetectedSignalList) As List(Of T)
        Return Enumerable.Range(0, List.Count).Select(Function(i) List.Item(i)).OfType(Of T).ToList()
    End Function

End Module
