''' <summary>
''' Wave files as the AC/DC recording download writes them: create, append, reopen and read back.
''' </summary>
Public Class WaveFileTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named temporary directory, and Dispose deletes it
    ''' recursively, so the tests never share files.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "wavefile" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub CreatedFileKeepsItsFormatAndGrowsWithAppends()
        Dim P = IO.Path.Combine(Dir, "a.wav")
        Dim W = aiLibrary.WaveFile.Create(P, 8000, 1, 16)
        W.AppendSamples(3, New Double() {0, 1000, -40000})
        W.Close()
        Dim Bytes = IO.File.ReadAllBytes(P)
        ' The file is a 44-byte header plus three mono 16-bit samples at 2 bytes each, giving 50
        ' bytes.
        Assert.Equal(44 + 3 * 2, Bytes.Length)
        ' The sample rate is read as a little-endian Int32 at byte offset 24 of the header.
        Assert.Equal(8000, BitConverter.ToInt32(Bytes, 24))
        ' 1000 is stored as E8 03, and -40000 lies below the Int16 range, so it is written as 00
        ' 80, which is -32768.
        Assert.Equal(New Byte() {0, 0, &HE8, 3, 0, &H80}, Bytes.Skip(44).ToArray())
        W = aiLibrary.WaveFile.Open(P)
        Assert.Equal(8000.0, W.SampleRate)
        Assert.Equal(1, W.NumChannels)
        Assert.Equal(3L, W.SampleCount)
        W.AppendSamples(2, New Double() {1, 2})
        W.Close()
        W = aiLibrary.WaveFile.Open(P)
        Assert.Equal(5L, W.SampleCount)
        ' The RIFF size at offset 4 is the file length minus 8: the original 50 bytes plus 4
        ' appended bytes gives 54, so 46.
        Assert.Equal(CLng(Bytes.Length + 4 - 8), BitConverter.ToUInt32(IO.File.ReadAllBytes(P), 4))
        W.Close()
    End Sub

    <Fact>
    Public Sub BadFilesAndMismatchedWritesAreRefused()
        Dim Short_ = IO.Path.Combine(Dir, "short.wav")
        IO.File.WriteAllBytes(Short_, New Byte() {1, 2, 3, 4, 5})
        Assert.Throws(Of aiLibrary.InvalidMediaException)(Function() aiLibrary.WaveFile.Open(Short_))
        Dim NotWave = IO.Path.Combine(Dir, "text.wav")
        IO.File.WriteAllText(NotWave, "This is not a RIFF file at all")
        Assert.Throws(Of aiLibrary.InvalidMediaException)(Function() aiLibrary.WaveFile.Open(NotWave))
        Dim W = aiLibrary.WaveFile.Create(IO.Path.Combine(Dir, "b.wav"), 8000, 1, 16)
        ' A mono file refuses a second channel array.
        Assert.Throws(Of IO.InvalidDataException)(Sub() W.AppendSamples(1, New Double() {0}, New Double() {0}))
        W.AppendSamples(1, New Double() {0})
        ' Once samples exist, changing the format is refused.
        Assert.Throws(Of aiLibrary.InvalidMediaException)(Sub() W.SetFormat(44100, 2, 16))
        W.Close()
    End Sub

    <Fact>
    Public Sub WaveSampleWriterLeavesAnEmptyStereoFileUntilSamplesArrive()
        Dim P = IO.Path.Combine(Dir, "rec.wav")
        Dim Writer = New WaveSampleWriter(P)
        Assert.False(Writer.IsFinished)
        Writer.Close()
        Assert.True(Writer.IsFinished)
        ' Reopening shows the 44100 Hz stereo header that Close left, even though no samples were
        ' written.
        Dim W = aiLibrary.WaveFile.Open(P)
        Assert.Equal(44100.0, W.SampleRate)
        Assert.Equal(2, W.NumChannels)
        Assert.Equal(0L, W.SampleCount)
        W.Close()
    End Sub

End Class
