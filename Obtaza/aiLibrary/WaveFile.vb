' Reads and writes uncompressed PCM wave files through a FileStream that stays open between calls.
' Open parses the RIFF header and its fmt and data chunks from offset 0. Create writes a fresh
' 44-byte header with an empty data chunk. Both wrap the result in a WaveFile that owns the stream
' until Close. Samples pass from WriteSamples or AppendSamples down to the data chunk, which
' interleaves the channels, clamps and encodes each value as 8 or 16 bit, and writes them at the
' frame offset. Each growth of the data chunk raises Changed, which makes the data header and then
' the enclosing RIFF header rewrite their lengths on disk.
Imports Microsoft.VisualBasic
Imports System
Imports System.io

Namespace aiLibrary
''' <summary>
''' Access tot he RIFF waveform audio format as described at http://technology.niagarac.on.ca/courses/ctec1631/WavFileFormat.htm
''' </summary>
Public Class WaveFile
    ''' <summary>
    ''' Root chunk that owns the fmt and data chunks. It is Nothing once Close has run, which is how
    ''' the sample properties know to return 0.
    ''' </summary>
    Private _RIFF As WaveRIFF
    ''' <summary>
    ''' The single stream that every chunk object reads and writes through, each seeking to its own
    ''' offset before each access.
    ''' </summary>
    Private f As FileStream = Nothing

    ''' <summary>
    ''' Private so that instances only come from Open or Create, which have already parsed or
    ''' written the header.
    ''' </summary>
    Private Sub New(ByVal file As FileStream, ByVal RIFF As WaveFile.WaveRIFF)
        f = file
        _RIFF = RIFF
    End Sub

    ''' <summary>
    ''' Opens an existing file for reading and writing and parses its RIFF structure from offset 0.
    ''' On any failure the stream is closed before the exception is passed on, so no handle is left
    ''' open.
    ''' </summary>
    Public Shared Function Open(ByVal FileName As String) As WaveFile
        Dim f As FileStream = Nothing
        Try
            ' Checked before opening: fewer than 12 bytes cannot hold the RIFF ID, length and
            ' format tag.
            If FileLen(FileName) < 12 Then Throw New InvalidMediaException("File " + FileName + " is too short to be a valid wave file")
            f = New FileStream(FileName, FileMode.Open, FileAccess.ReadWrite)
            Return New WaveFile(f, WaveRIFF.Parse(f, 0))
        Catch ex As Exception
            If Not f Is Nothing Then f.Close()
            f = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Creates or truncates the file and writes a header for an empty data chunk in the given
    ''' format; failure handling matches Open.
    ''' </summary>
    Public Shared Function Create(ByVal FileName As String, Optional ByVal SampleRate As Double = 44100, Optional ByVal NumChannels As Integer = 2, Optional ByVal BitsPerSample As Integer = 16) As WaveFile
        Dim f As FileStream = Nothing
        Try
            f = New FileStream(FileName, FileMode.Create, FileAccess.ReadWrite)
            Return New WaveFile(f, WaveRIFF.Create(f, NumChannels, SampleRate, BitsPerSample))
        Catch ex As Exception
            If Not f Is Nothing Then f.Close()
            f = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Releases the chunks and then the stream. The chunks close the same stream, and closing a
    ''' stream again has no further effect. Afterwards IsOpen is False and the size properties
    ''' return 0.
    ''' </summary>
    Public Sub Close()
        If Not _RIFF Is Nothing Then _RIFF.Close()
        _RIFF = Nothing
        _RIFF = Nothing

        If Not f Is Nothing Then
            f.Close()
            f = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Changes the format only while the data chunk holds no complete frame, since SampleCount and
    ''' the byte layout of stored samples depend on the format. The new values are validated and
    ''' written straight into the fmt chunk on disk.
    ''' </summary>
    Public Sub SetFormat(ByVal SampleRate As Double, ByVal NumChannels As Int32, ByVal BitsPerSample As Int32)
        If f Is Nothing Then Throw New InvalidMediaException("Cannot set format since file is not open")
        If _RIFF.Data.SampleCount > 0 Then Throw New InvalidMediaException("Cannot set format since file is not empty")
        _RIFF.Fmt.SetFormat(SampleRate, NumChannels, BitsPerSample)
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return Not (f Is Nothing)
        End Get
    End Property
    Public ReadOnly Property SampleRate() As Double
        Get
            If _RIFF Is Nothing Then Return 0
            Return _RIFF.Fmt.SamplesPerSeconds
        End Get
    End Property
    Public ReadOnly Property NumChannels() As Int32
        Get
            If _RIFF Is Nothing Then Return 0
            Return _RIFF.Fmt.NumChannels
        End Get
    End Property
    Public ReadOnly Property SampleCount() As Int64
        Get
            If _RIFF Is Nothing Then Return 0
            Return _RIFF.Data.SampleCount
        End Get
    End Property

    ''' <summary>
    ''' Copies the ParamArray into a list, one array per channel in channel order, and forwards it
    ''' to the list overload.
    ''' </summary>
    Public Sub WriteSamples(ByVal SampleOffset As Int32, ByVal Count As Int32, ByVal ParamArray Samples() As System.Array)
        Dim Channels As New List(Of Array)
        For Each Channel As System.Array In Samples
            Channels.Add(Channel)
        Next
        WriteSamples(SampleOffset, Count, Channels)
    End Sub

    ''' <summary>
    ''' Validates the call, then delegates to the data chunk, which checks the channel count and
    ''' array lengths against the format.
    ''' </summary>
    Public Sub WriteSamples(ByVal SampleOffset As Int32, ByVal Count As Int32, ByVal Samples As List(Of System.Array))
        If _RIFF Is Nothing Then Throw New System.IO.IOException("Cannot write samples.File is closed")
        If SampleOffset < 0 Then Throw New IndexOutOfRangeException("Invalid sample index " & SampleOffset)
        ' A zero or negative count is a no-op rather than an error.
        If Count <= 0 Then Return
        If Samples Is Nothing OrElse Samples.Count <= 0 Then Throw New ArgumentException("At least one channel of data must be specified in order to perform this write")

        Me._RIFF.Data.WriteSamples(SampleOffset, Count, Samples)
    End Sub

    ''' <summary>
    ''' Writes at SampleCount, the index just past the last complete frame, so the data chunk grows
    ''' by Count frames.
    ''' </summary>
    Public Sub AppendSamples(ByVal Count As Int32, ByVal ParamArray Samples() As System.Array)
        WriteSamples(SampleCount, Count, Samples)
    End Sub
    Public Sub AppendSamples(ByVal Count As Int32, ByVal Samples As List(Of System.Array))
        WriteSamples(SampleCount, Count, Samples)
    End Sub

    '''<summary>
    ''' The base class of a wave fiile chunk
    '''</summary>
    Private MustInherit Class Chunk
        Private _ChunkID As UInt32 'A tag of 4 characters describing the chunk
        Private _ChunkLength As UInt32 'The length, in bytes, of this chunk excluding the ChunkID (4 bytes) and ChunkLength (4 bytes) values for the chunk.
        ''' <summary>
        ''' When False, the ChunkLength setter throws; fmt chunks pass False, while the RIFF and
        ''' data chunks pass True.
        ''' </summary>
        Private _VariableChunkLength As Boolean = False
        Protected _File As FileStream
        Public ReadOnly FileOffset As Integer = 0 'THe location of the chunk on disk

        ''' <summary>
        ''' WaveRIFF subscribes to this on its fmt and data chunks, so a change in either rewrites
        ''' the RIFF header.
        ''' </summary>
        Public Event Changed(ByVal Sender As Object, ByVal EventArgs As EventArgs) 'Fired when something changes

        ''' <summary>
        ''' Bytes before the chunk body: 12 for the RIFF chunk and 8 for the chunks inside it.
        ''' </summary>
        Protected MustOverride ReadOnly Property HeaderLength() As Int32
        ''' <summary>
        ''' Write the header to disk
        ''' </summary>
        Friend MustOverride Sub UpdateDisk()

        Protected Sub New(ByVal f As FileStream, ByVal FileOffset As Int32, ByVal ChunkID As UInt32, ByVal ChunkLength As UInt32, ByVal VariableLength As Boolean)
            _File = f
            _ChunkID = ChunkID
            _ChunkLength = ChunkLength
            Me.FileOffset = FileOffset
            _VariableChunkLength = VariableLength
        End Sub

        ''' <summary>
        ''' Writes this chunk's header to disk first and then notifies listeners, so the child's new
        ''' length is already on disk when a parent reacts.
        ''' </summary>
        Protected Overridable Sub Change()
            UpdateDisk()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' File position of the chunk body; for example, an fmt chunk at offset 12 has its 16-byte
        ''' body at 20.
        ''' </summary>
        Protected ReadOnly Property DataOffset() As Int32
            Get
                Return FileOffset + HeaderLength
            End Get
        End Property

        ''' <summary>
        ''' Total bytes the chunk takes in the file. An fmt chunk of length 16 takes 24, which is
        ''' how Create places the data chunk at 12 + 24 = 36.
        ''' </summary>
        Public Function SizeOnDisk() As Int32
            Return CInt(_ChunkLength) + HeaderLength
        End Function

        ''' <summary>
        ''' Closes the stream shared with the other chunks, not just this chunk's view of it.
        ''' </summary>
        Friend Overridable Sub Close()
            If Not _File Is Nothing Then _File.Close()
            _File = Nothing
        End Sub

        Public Property ChunkLength() As UInt32
            Get
                Return _ChunkLength
            End Get
            Protected Set(ByVal value As UInt32)
                ' Guards fixed-length chunks. Setting an equal value returns without writing,
                ' which ends the update cycle when WaveRIFF.UpdateDisk reassigns its own length.
                If Not _VariableChunkLength Then Throw New NotSupportedException("Unable to change chunk length of " + TypeName(Me))
                If _ChunkLength = value Then Return
                _ChunkLength = value
                Change()
            End Set
        End Property
        Public ReadOnly Property ChunkID() As UInt32
            Get
                Return _ChunkID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The main wave file chunk containing the two other chunks
    ''' </summary>
    Private Class WaveRIFF
        Inherits Chunk
        Private Const RIFFChunkID As UInt32 = &H46464952 'The fixed RIFF ID that signifies this is a RIFF file
        Private Const WAVFormat As UInt32 = &H45564157

        Private _Fmt As FmtChunk = Nothing
        Private _Data As dataChunk = Nothing

        ''' <summary>
        ''' Creates an empty Waw RIFF object at the specified location in the filestream
        ''' </summary>
        Protected Sub New(ByVal f As FileStream, ByVal FileOffset As Int32)
            ' Starts with length 0; Create adds the fmt and data chunks, and then UpdateDisk
            ' computes the real length.
            MyBase.New(f, FileOffset, RIFFChunkID, 0, True)
        End Sub

        Public Property Fmt() As FmtChunk
            Get
                Return _Fmt
            End Get
            Private Set(ByVal value As FmtChunk)
                ' Set only once, from Create or the parse constructor; the handler ties fmt
                ' changes to rewrites of the RIFF header.
                If Not _Fmt Is Nothing Then Throw New Exception("You cannot set the format by assignign this property")
                _Fmt = value
                AddHandler _Fmt.Changed, AddressOf WhenChunkChanges
            End Set
        End Property

        Public Property Data() As dataChunk
            Get
                Return _Data
            End Get
            Private Set(ByVal value As dataChunk)
                If Not _Data Is Nothing Then Throw New NotSupportedException("You cannot change the data chunk this way")
                _Data = value
                AddHandler _Data.Changed, AddressOf WhenChunkChanges
            End Set
        End Property

        ''' <summary>
        ''' Constructor used by parse. 
        ''' </summary>
        Protected Sub New(ByVal f As FileStream, ByVal FileOffset As Int32, ByVal RIFFLength As UInt32, ByVal WaveChunks As List(Of WaveChunk))
            MyBase.New(f, FileOffset, RIFFChunkID, RIFFLength, True)
            ' Sorts the parsed chunks into the single fmt and data slots in whatever order they
            ' appear in the file. A second fmt or data chunk, or any other chunk type, rejects the
            ' file.
            For Each c As WaveChunk In WaveChunks
                AddHandler c.Changed, AddressOf WhenChunkChanges
                Dim FmtCandidate As FmtChunk = TryCast(c, FmtChunk)
                If Not FmtCandidate Is Nothing Then
                    If Not Me.Fmt Is Nothing Then Throw New InvalidMediaException("File " + f.Name + " contains too many fmt chunks")
                    Me.Fmt = FmtCandidate
                Else
                    Dim DataCandidate As dataChunk = TryCast(c, dataChunk)
                    If Not DataCandidate Is Nothing Then
                        If Not Me.Data Is Nothing Then Throw New InvalidMediaException("File " + f.Name + " contains too many data chunks")

                        Me.Data = DataCandidate
                    Else
                        Throw New UnsupportedMediaException("File " & f.Name & " contains features which are not supported by this software. ChunkID= " & c.ChunkID)
                    End If
                End If
            Next

            ' Both chunks are required. The data chunk is given the format so that it can count
            ' and write samples.
            If Me.Fmt Is Nothing Then Throw New InvalidMediaException("File " + f.Name + " contains no format information")
            If Me.Data Is Nothing Then Throw New InvalidMediaException("File " + f.Name + " contains no data")
            Me.Data.SetFormat(Me.Fmt)
        End Sub

        ''' <summary>
        ''' Closes the children before the base class closes the shared stream.
        ''' </summary>
        Friend Overrides Sub Close()
            If Not Me._Fmt Is Nothing Then Me._Fmt.Close()
            Me._Fmt = Nothing
            If Not Me._Data Is Nothing Then Me._Data.Close()
            Me._Data = Nothing
            MyBase.Close()
        End Sub

        ''' <summary>
        ''' Called when a child chunk changes; Change then runs UpdateDisk, which recomputes the
        ''' total length and rewrites this header.
        ''' </summary>
        Private Sub WhenChunkChanges(ByVal Sender As Object, ByVal Args As EventArgs)
            Change()
        End Sub

        ''' <summary>
        ''' ID, length and the wave format tag, 4 bytes each.
        ''' </summary>
        Protected Overrides ReadOnly Property HeaderLength() As Int32
            Get
                Return 12
            End Get
        End Property

        ''' <summary>
        ''' Builds the header of a new file in layout order: RIFF at 0, fmt right after the 12-byte
        ''' RIFF header, and data right after the fmt chunk.
        ''' </summary>
        Friend Shared Function Create(ByVal f As FileStream, Optional ByVal NumChannels As UInt16 = 2, Optional ByVal SamplesPerSecond As UInt32 = 44100, Optional ByVal BitsPerSample As UInt16 = 16) As WaveRIFF
            Dim NewRIFF As WaveRIFF = New WaveRIFF(f, 0)
            With NewRIFF
                Dim NewFmt As FmtChunk = New FmtChunk(f, .HeaderLength, FmtChunk.AudioFormats.MicrosoftPCM, NumChannels, SamplesPerSecond, BitsPerSample)
                ' Written before the data chunk is placed, because its SizeOnDisk fixes the data
                ' chunk's offset.
                NewFmt.UpdateDisk()

                Dim NewData As dataChunk = New dataChunk(f, NewFmt.FileOffset + NewFmt.SizeOnDisk, 0)
                NewData.UpdateDisk()

                ' Fmt and Data must be assigned before .UpdateDisk, which reads Data to compute
                ' the RIFF length. SetFormat lets the data chunk count frames.
                .Fmt = NewFmt
                .Data = NewData
                .Data.SetFormat(NewFmt)

                ' With 16-bit stereo at 44100 Hz the data chunk sits at 36 with length 0, so the
                ' RIFF length is 36 + 8 - 8 = 36.
                .UpdateDisk()
            End With
            Return NewRIFF
        End Function

        ''' <summary>
        ''' Reads the RIFF header at Offset, then parses chunks one after another until the RIFF end
        ''' or the file end; Offset is advanced past everything read.
        ''' </summary>
        Friend Shared Function Parse(ByVal f As FileStream, ByRef Offset As Int32) As WaveRIFF
            Dim StartOffset As Int32 = Offset
            Dim Preamble(12) As Byte

            f.Seek(Offset, SeekOrigin.Begin)
            f.Read(Preamble, 0, 12)

            Offset += 12

            ' BitConverter reads the tags in the machine's byte order, which matches the file's
            ' little-endian layout on little-endian hosts.
            If Not BitConverter.ToUInt32(Preamble, 0) = RIFFChunkID Then Throw New InvalidMediaException("File " + f.Name + " is not a valid WAV file (missing RIFF tag)")
            If Not BitConverter.ToUInt32(Preamble, 8) = WAVFormat Then Throw New InvalidMediaException("File " + f.Name + " is not a valid WAV file (missing WAV  format tag)")

            Dim RIFFLength As UInt32 = BitConverter.ToUInt32(Preamble, 4)
            ' Lengths of 12 or less are rejected here, which also keeps RIFFLength - 8 on the next
            ' line from wrapping around as an unsigned value.
            If RIFFLength <= 12 Then Throw New InvalidMediaException("File " & f.Name & " is not a valid WAV file. RIFF length " & RIFFLength & " is to short to contain valid data")
            If (RIFFLength - 8) > f.Length Then Throw New InvalidMediaException("File " & f.Name & " is not a valid WAV file. RIFF length " & RIFFLength & " is larger than the length of the file")

            Dim WaveChunks As New List(Of WaveChunk)
            ' The loop stops at whichever of the RIFF chunk's end (RIFFLength + 8, as RIFFLength
            ' leaves out its own ID and length fields) and the file length comes first. If fewer
            ' than 8 bytes are left, WaveChunk.Parse throws.
            Do While Offset < RIFFLength + 8 AndAlso Offset < f.Length
                Dim NextChunk As WaveChunk = WaveChunk.Parse(f, Offset)
                If NextChunk Is Nothing Then Exit Do
                WaveChunks.Add(NextChunk)
            Loop
            ' The RIFF object keeps StartOffset, not the advanced Offset, as its own position.
            Return New WaveRIFF(f, StartOffset, RIFFLength, WaveChunks)
        End Function

        Friend Overrides Sub UpdateDisk()
            ' The RIFF length is where the data chunk ends, minus the 8 bytes of RIFF ID and
            ' length that it excludes. After 100 frames of 16-bit stereo are written to a new
            ' file, the data chunk at 36 takes 8 + 400 bytes, giving 36 + 408 - 8 = 436.
            ChunkLength = Me.Data.FileOffset + Me.Data.SizeOnDisk - 8
            Dim Body(11) As Byte

            BitConverter.GetBytes(RIFFChunkID).CopyTo(Body, 0)
            BitConverter.GetBytes(ChunkLength).CopyTo(Body, 4)
            BitConverter.GetBytes(WAVFormat).CopyTo(Body, 8)

            ' Written at FileOffset, which is 0 for every RIFF built by Open or Create.
            _File.Seek(FileOffset, SeekOrigin.Begin)
            _File.Write(Body, 0, Body.Length)

        End Sub
    End Class

    ''' <summary>
    ''' A base class for the chunks contained within the RIFF container
    ''' </summary>
    Private Class WaveChunk
        Inherits Chunk
        Protected Const FmtTag As UInt32 = &H20746D66 'Fixed code tha specificsa Format chunk as defined at http://technology.niagarac.on.ca/courses/ctec1631/WavFileFormat.htm
        Protected Const dataTag As UInt32 = &H61746164 'Fixed tag that specifies the data chunk as defined at http://technology.niagarac.on.ca/courses/ctec1631/WavFileFormat.htm
        ''' <summary>
        ''' A generic constructor of teh base wavechunk
        ''' </summary>
        Protected Sub New(ByVal f As FileStream, ByVal FileOffset As Int32, ByVal ChunkID As UInt32, ByVal ChunkLen As UInt32, ByVal VariableLength As Boolean)
            MyBase.New(f, FileOffset, ChunkID, ChunkLen, VariableLength)
        End Sub
        ''' Overriden in derived classes to parse the contents of a chunk.
        Friend Overridable Sub ParseContents()
        End Sub

        ''' <summary>
        ''' ID and length, 4 bytes each.
        ''' </summary>
        Protected Overrides ReadOnly Property HeaderLength() As Int32
            Get
                Return 8
            End Get
        End Property

        ''' <summary>
        ''' Reads one chunk header at Offset, builds the matching fmt or data object and lets it
        ''' read its body. It then moves Offset past the chunk, so the caller's loop lands on the
        ''' next header.
        ''' </summary>
        Friend Shared Function Parse(ByVal f As FileStream, ByRef Offset As Int32) As WaveChunk
            ' Eight bytes are needed for the ID and length; fewer means the file was cut short.
            If f.Length - Offset < 8 Then Throw New InvalidMediaException("Unexpected end of file detected.")

            Dim Preamble(7) As Byte

            f.Seek(Offset, SeekOrigin.Begin)
            f.Read(Preamble, 0, Preamble.Length)

            Dim ChunkID As UInt32 = BitConverter.ToUInt32(Preamble, 0)
            Dim ChunkLen As UInt32 = BitConverter.ToUInt32(Preamble, 4)

            Dim NewChunk As WaveChunk = Nothing
            Select Case ChunkID
                Case FmtTag
                    NewChunk = New FmtChunk(f, Offset, ChunkLen)
                Case dataTag
                    NewChunk = New dataChunk(f, Offset, ChunkLen)
                Case Else
                    ' Any chunk other than fmt or data stops the parse.
                    Throw New UnsupportedMediaException("The file " & f.Name & " contains a format which is not supported by this software. ChunkID=" & ChunkID)
            End Select

            NewChunk.ParseContents()
            ' Advances by the length plus the 8-byte header; for example, a 16-byte fmt chunk at
            ' 12 moves Offset to 36.
            Offset += NewChunk.SizeOnDisk

            Return NewChunk
        End Function

        ''' <summary>
        ''' Writes only the ID and length; derived classes write their bodies after calling this.
        ''' </summary>
        Friend Overrides Sub UpdateDisk()
            Dim body(7) As Byte

            BitConverter.GetBytes(ChunkID).CopyTo(body, 0)
            BitConverter.GetBytes(ChunkLength).CopyTo(body, 4)

            _File.Seek(FileOffset, SeekOrigin.Begin)
            _File.Write(body, 0, body.Length)
            _File.Flush()
        End Sub
    End Class

    ''' <summary>
    ''' The fmt chunk containing information about the actual recording format
    ''' </summary>
    Private Class FmtChunk
        Inherits WaveChunk
        'Note references to bytelength also include the two fixed bytes of the fmt-tag, the number of bytes in the chunk, and the wFormatTag member defined below which are not explictly included in the class, but are the reason for the 8 that is added to the object type.

        Private _AudioFormat As AudioFormats 'wFormatTag   (2) - 1 indicates uncompressedMS PCM. No other values are defined, so all formats are uncompressed in this format (see http://msdn.microsoft.com/library/default.asp?url=/library/en-us/mmreg/htm/mcictlwhatsnew.asp)
        Private _NumChannels As UInt16 '   wChannels     (2) - number of channels
        Private _SamplesPerSec As UInt32 'dwSamplesPerSec (4) - sample rate
        Private _ByteRate As UInt32 'dwAvgBytesPerSec(4) - For buffer estimation
        Private _BlockAlign As UInt16 'wBlockAlign    (2) - Data block size
        Private _BitsPerSample As UInt16 '(2)Sample size

        Public Enum AudioFormats
            MicrosoftPCM = 1
        End Enum

        ''' <summary>
        ''' Parse constructor: only position and length are known here, and ParseContents fills the
        ''' format fields from disk. The length is fixed, so ChunkLength cannot be changed later.
        ''' </summary>
        Friend Sub New(ByVal f As FileStream, ByRef Offset As Int32, ByVal ChunkLen As UInt32)
            MyBase.New(f, Offset, FmtTag, ChunkLen, False)
            'Remainder filled in future by the parse constructor that reads the fmt record
        End Sub

        Friend Sub New(ByVal File As FileStream, ByVal FileOffset As Int32, ByVal Format As AudioFormats, ByVal NumChannels As UInt16, ByVal SamplesPerSecond As UInt32, ByVal BitsPerSample As UInt16)
            ' Creation constructor: the body is always 16 bytes. ByteRate and BlockAlign stay 0
            ' until UpdateDisk derives them.
            MyBase.New(File, FileOffset, FmtTag, 16, False)
            _AudioFormat = Format
            _NumChannels = NumChannels
            _SamplesPerSec = SamplesPerSecond
            _BitsPerSample = BitsPerSample
        End Sub

        Public ReadOnly Property AudioFormat() As AudioFormats
            Get
                Return _AudioFormat
            End Get
        End Property
        Public ReadOnly Property NumChannels() As Int32
            Get
                Return _NumChannels
            End Get
        End Property
        Public ReadOnly Property SamplesPerSeconds() As Int32
            Get
                Return _SamplesPerSec
            End Get
        End Property
        Public ReadOnly Property ByteRate() As Int32
            Get
                Return _ByteRate
            End Get
        End Property
        Public ReadOnly Property BlockAlign() As Int32
            Get
                Return _BlockAlign
            End Get
        End Property
        Public ReadOnly Property BitsPerSample() As Int32
            Get
                Return _BitsPerSample
            End Get
        End Property

        ''' <summary>
        ''' Validates everything before assigning, so a rejected call leaves the old format intact.
        ''' It then writes the whole fmt chunk, including the recalculated ByteRate and BlockAlign.
        ''' </summary>
        Friend Sub SetFormat(ByVal SamplesPerSec As Double, ByVal NumChannels As Int32, ByVal BitsPerSample As Int32)
            Select Case BitsPerSample
                Case 8, 16 'Supported
                Case Else
                    Throw New UnsupportedMediaException("Unsupported sample resolution specified  " & BitsPerSample & " bits/sample. This software only supports 8 and 16")
            End Select

            If NumChannels <= 0 Then Throw New UnsupportedMediaException("This software does not support " & NumChannels & " channels")
            If SamplesPerSec <= 0 Then Throw New UnsupportedMediaException("This software does not support a sample rate of  " & SamplesPerSec & " Hz")
            _SamplesPerSec = SamplesPerSec
            _NumChannels = NumChannels
            _BitsPerSample = BitsPerSample
            UpdateDisk()
        End Sub

        ''' <summary>
        ''' Reads the first 16 body bytes as format, channels, rate, byte rate, block align and bits
        ''' per sample. Any extra body bytes are left unread, since Parse skips by the full chunk
        ''' length.
        ''' </summary>
        Friend Overrides Sub ParseContents()
            If ChunkLength < 16 Then Throw New InvalidMediaException("File " + _File.Name + " has a fmt chunk which is too short.")

            Dim Body(15) As Byte 'THe fmt body is a simple stream of 16 bytes & integers.
            _File.Seek(DataOffset, SeekOrigin.Begin)
            _File.Read(Body, 0, 16)

            Dim mFormat As UInt16 = BitConverter.ToUInt16(Body, 0)
            ' Only PCM, format 1, is accepted.
            If Not mFormat = AudioFormats.MicrosoftPCM Then Throw New UnsupportedMediaException("File " & _File.Name & " contains unsupported media format " & mFormat & ". Only Microsoft PCM(1) is supported by this software.")
            _AudioFormat = AudioFormats.MicrosoftPCM
            _NumChannels = BitConverter.ToUInt16(Body, 2)
            _SamplesPerSec = BitConverter.ToUInt32(Body, 4)
            _ByteRate = BitConverter.ToUInt32(Body, 8)
            _BlockAlign = BitConverter.ToUInt16(Body, 12)
            _BitsPerSample = BitConverter.ToUInt16(Body, 14)

            ' The fields are unsigned, so these tests reject exactly zero.
            If _NumChannels <= 0 Then Throw New InvalidMediaException("File " + _File.Name + " contains an invalid number of channels = " + CType(_NumChannels, UInt32).ToString)
            If _BitsPerSample <= 0 Then Throw New InvalidMediaException("File " + _File.Name + " contains an invalid resolution of " + CType(_BitsPerSample, UInt32).ToString + " bits per sample")

            Select Case _BitsPerSample
                Case 8, 16 'Supported so don't throw an exception
                Case Else
                    Throw New UnsupportedMediaException("File " + _File.Name + " contains an unsupported sample resolution of  " + CType(_BitsPerSample, UInt32).ToString + " bits/sample. This software only supports 8 and 16")
            End Select
        End Sub

        ''' <summary>
        ''' Writes the 8-byte header, then recomputes the derived fields and writes the 16-byte body
        ''' at DataOffset.
        ''' </summary>
        Friend Overrides Sub UpdateDisk()
            MyBase.UpdateDisk()

            Dim Body(15) As Byte 'The fmt chunk has 16 bytes of data
            'Initialize the calulated fields (byteRate and BlockAlign)
            _BlockAlign = _NumChannels * Math.Floor(_BitsPerSample / 8)
            ' BlockAlign is channels times whole bytes per sample. For 16-bit stereo at 44100 Hz
            ' that gives 2 * 2 = 4, and ByteRate is 44100 * 4 = 176400.
            _ByteRate = _SamplesPerSec * _BlockAlign

            'Write the fields to disk
            BitConverter.GetBytes(_AudioFormat).CopyTo(Body, 0)
            BitConverter.GetBytes(_NumChannels).CopyTo(Body, 2)
            BitConverter.GetBytes(_SamplesPerSec).CopyTo(Body, 4)
            BitConverter.GetBytes(_ByteRate).CopyTo(Body, 8)
            BitConverter.GetBytes(_BlockAlign).CopyTo(Body, 12)
            BitConverter.GetBytes(_BitsPerSample).CopyTo(Body, 14)

            _File.Seek(DataOffset, SeekOrigin.Begin)
            _File.Write(Body, 0, Body.Length)
            _File.Flush()
        End Sub
    End Class
    ''' <summary>
    ''' The code that contains the actual sample data.
    ''' </summary>
    Private Class dataChunk
        Inherits WaveChunk
        ''' <summary>
        ''' Supplied by WaveRIFF after parsing or creation; until then sample counts are 0 and
        ''' writes throw.
        ''' </summary>
        Private _Format As FmtChunk = Nothing

        '''<summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="ChunkLen">THe byte length of the data chunk</param>
        Friend Sub New(ByVal f As FileStream, ByVal Fileoffset As Int32, ByVal ChunkLen As UInt32)
            MyBase.New(f, Fileoffset, dataTag, ChunkLen, True)
        End Sub

        Private Sub CheckFormat()
            If _Format Is Nothing Then Throw New NotSupportedException("Cannot write sample data. Format information not specified.")
        End Sub

        Friend Sub SetFormat(ByVal Format As FmtChunk)
            _Format = Format
        End Sub

        ''' <summary>
        ''' Whole bytes per channel sample: 8 bits gives 1 and 16 gives 2.
        ''' </summary>
        Private Function BytesPerSample() As Int32
            If _Format Is Nothing Then Return 0
            Return CInt(Math.Ceiling(_Format.BitsPerSample / 8))
        End Function

        Private Function BytesPerFrame() As Int32
            If _Format Is Nothing Then Return 0
            Return BytesPerSample() * _Format.NumChannels
        End Function

        ''' <summary>
        ''' Upper limit of the signed range: 127 for 8 bits and 32767 for 16.
        ''' </summary>
        Private Function MaximumSampleValue() As Double
            If _Format Is Nothing Then Return 0
            Return (2 ^ (_Format.BitsPerSample - 1)) - 1
        End Function
        ''' <summary>
        ''' Lower limit of the signed range: -128 for 8 bits and -32768 for 16.
        ''' </summary>
        Private Function MinimumSampleValue() As Double
            If _Format Is Nothing Then Return 0
            Return -(2 ^ (_Format.BitsPerSample - 1))
        End Function

        ''' <summary>
        ''' Counts complete frames in the chunk; a 402-byte chunk of 16-bit stereo holds floor(402 /
        ''' 4) = 100.
        ''' </summary>
        Friend ReadOnly Property SampleCount() As Int64
            Get
                Dim bpf As Int32 = BytesPerFrame()
                If bpf = 0 Then Return 0
                Return CInt(Math.Floor(Me.ChunkLength / bpf))
            End Get
        End Property

        ''' <summary>
        ''' Encodes SampleCount frames taken from index 0 of each channel array and writes them as
        ''' one block starting at frame SampleOffset.
        ''' </summary>
        Friend Sub WriteSamples(ByVal SampleOffset As Int32, ByVal SampleCount As Int32, ByVal Samples As List(Of Array))
            CheckFormat()
            If SampleOffset < 0 Then Throw New IndexOutOfRangeException("Invalid sample index " & SampleOffset)
            If SampleCount <= 0 Then Return
            If Samples Is Nothing OrElse Samples.Count <= 0 Then Throw New ArgumentException("At least one channel of data must be specified in order to perform this write")
            ' Exactly one array per channel is required.
            If Samples.Count <> _Format.NumChannels Then Throw New System.IO.InvalidDataException("Unable to write " & Samples.Count & " channels of data to the file which has " & _Format.NumChannels & " channels")

            For I As Int32 = 0 To Samples.Count - 1
                If Samples(I).Length < SampleCount Then Throw New ArgumentException("Channel " & I & " in the samples parameter list has too few samples to copy. (" & Samples(I).Length & " instead of the required " & SampleCount & ")")
            Next

            'Calculate teh number of bytes required for all channels for all new samples
            Dim BytesPerFrame As Int32 = Me.BytesPerFrame
            Dim BytesPerSample As Int32 = Me.BytesPerSample 'Calculate the number of bytes required to store each byte
            ' Frames are interleaved: each frame holds one sample per channel, in channel order.
            Dim ChunkLen As Int32 = BytesPerFrame * SampleCount
            Dim ChunkBody(ChunkLen - 1) As Byte
            Dim TargetOffset As Int32 = 0

            Dim MaxSample = MaximumSampleValue()
            Dim MinSample = MinimumSampleValue()

            For I As Int32 = 0 To SampleCount - 1
                For C As Int32 = 0 To _Format.NumChannels - 1
                    Dim SampleVal As Double = 0
                    Try
                        ' Any element convertible to Double is accepted; a failed conversion is
                        ' reported with its channel and index.
                        SampleVal = Samples(C).GetValue(I)
                    Catch ex As Exception
                        Throw New ArgumentException("Unable to convert channel " & C & " sample " & I & " of type into the native channel format:" & ex.Message, ex)
                    End Try

                    ' Out-of-range values are clamped rather than wrapped; for example, 40000
                    ' becomes 32767 at 16 bits.
                    If SampleVal > MaxSample Then SampleVal = MaxSample
                    If SampleVal < MinSample Then SampleVal = MinSample

                    Select Case _Format.BitsPerSample
                        Case 16
                            ' Converting to Int16 rounds the clamped value to an integer, and
                            ' BitConverter writes it in machine byte order.
                            BitConverter.GetBytes(CType(SampleVal, Int16)).CopyTo(ChunkBody, TargetOffset)
                        Case 8
                            ' 8-bit PCM is unsigned, so the signed value is shifted by 128: -128
                            ' becomes 0, 0 becomes 128 and 127 becomes 255.
                            ChunkBody(TargetOffset) = CByte(SampleVal + 128)
                    End Select
                    TargetOffset += BytesPerSample
                Next
            Next

            ' Byte offset of frame SampleOffset from the start of the body; frame 10 of 16-bit
            ' stereo is 40 bytes in.
            Dim ByteSampleOffset As Int32 = SampleOffset * Me.BytesPerFrame 'Offset from start of data
            Dim WriteOffset As Int32 = DataOffset + ByteSampleOffset

            _File.Seek(WriteOffset, SeekOrigin.Begin)
            _File.Write(ChunkBody, 0, ChunkLen)
            ' The length only grows. Overwriting frames inside the existing data leaves it alone,
            ' while writing past the end raises it through the setter, whose Change rewrites the
            ' data header and, through Changed, the RIFF header.
            If (ByteSampleOffset + ChunkLen) > ChunkLength Then
                ChunkLength = (ByteSampleOffset + ChunkLen)
            End If
        End Sub

    End Class
End Class
End Namespace
