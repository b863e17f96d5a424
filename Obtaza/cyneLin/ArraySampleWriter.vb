Imports Obtaza.cyneLin

Namespace cyneLin

''' <summary>
''' A SampleWriter that writes to arrays of doubles
''' </summary>
Public Class ArraySampleWriter : Inherits SampleWriter
#Region "Dispose and Close"
    ''' <summary>
    ''' Closes the SampleWriter
    ''' </summary>
    Public Overrides Sub Close()
        Me.Finished()
    End Sub
    ''' <summary>
    ''' Called by the SampleWriterThread when it receives an end-of-stream message
    ''' </summary>
    Friend Overrides Sub EndOfStream()
        'Once read has told us that we've hit the end, then it won't be called again, 
        'and the channels won't be changed anymore, so there is no need to sync and copy them
        Me.Finished()
    End Sub
    ''' <summary>
    ''' Tests whether the SampleWriter is ready
    ''' </summary>
    Friend Overrides ReadOnly Property IsReady() As Boolean
        Get
            Return Not (Me.IsFinished)
        End Get
    End Property
#End Region

    'Channel array access functions
    Friend ReadOnly Property Channels() As List(Of SampleChunk)
        Get
            ' ToList returns a new list, so later additions to _Channels do not appear in a list
            ' already returned.
            Return _Channels.Values.ToList
        End Get
    End Property


    ''' <summary>
    ''' The function used by the SampleWriterThread to write frames into the SampleWriter object
    ''' </summary>
    ''' <param name="Frame">The sampleFrame to read</param>
    Friend Overrides Sub ReceiveFrame(ByVal Frame As SampleWriterFrame)
        SyncLock _Lock
            'Protect against empty frames
            If (Frame Is Nothing) OrElse (Frame.SampleCount <= 0) Then Exit Sub
            'Get current frame info
            _Samplerate = Frame.SampleRate
            'Now place all the samples into the appropriate channels
            With Frame
                For Each Source As SampleSource In .Keys
                    ' A channel's format is fixed by the first frame that carries its source;
                    ' later frames only add their samples to it.
                    If _Channels.ContainsKey(Source) Then
                        'Get the channel, and add these samples to it
                        With _Channels(Source)
                            ' Frame is named explicitly because this inner With block makes
                            ' _Channels(Source) the implied object.
                            .Append(Frame.Channel(Source).Samples)
                        End With
                    Else
                        'Create a new channel stream, and assign these samples to it
                        With Frame.Channel(Source)
                            _Channels.Add(Source, New SampleChunk(.SampleFormat, .Samples))
                        End With
                    End If
                Next
            End With
        End SyncLock
    End Sub

    'Channels itself
    'Note that the samples are SampleChunk classes, and do not store a SampleSource
    'This is because the channel number is effectively the key, and it helps prevent 
    'read/write errors from being able to add a SampleSource to the chunk.
    Private _Channels As New SortedList(Of SampleSource, SampleChunk)
    Private _Lock As New Object
    ''' <summary>
    ''' Returns the number of channels in the currently recieved SamepleWriterFrames
    ''' </summary>
    Public ReadOnly Property ChannelCount() As Integer
        Get
            ' Counts distinct sources received so far; this class never removes one.
            Return _Channels.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns the format of a specific channel
    ''' </summary>
    ''' <param name="Channel">The array Index of the requested channel</param>
    Public Function GetChannelFormat(ByVal Channel As Integer) As SampleFormatInfo
        ' Channel is a position in the list sorted by SampleSource, not the order in which sources
        ' arrived, so a source first seen later can shift the indices of others; an index outside
        ' 0 to ChannelCount - 1 throws.
        Return _Channels.Values(Channel).SampleFormat
    End Function
    ''' <summary>
    ''' The SampleRate of the samples currently being received from the source
    ''' </summary>
    Private _Samplerate As Frequency = Frequency.InHz(0)

    ''' <summary>
    ''' The SampleRate of the samples currently being received from the source
    ''' </summary>
    Public ReadOnly Property SampleRate() As Frequency
        Get
            ' This is 0 Hz until the first non-empty frame, then holds the rate of the latest such
            ' frame.
            Return _Samplerate
        End Get
    End Property
    ''' <summary>
    ''' Gets the requested samples from the specific channel
    ''' </summary>
    ''' <param name="Channel">The array index of the requested channel</param>
    ''' <returns>An array containing _all_ the samples for the requested channel</returns>
    Public Function GetSamples(ByVal Channel As Integer) As Double()
        'Get the samples
        Return _Channels.Values(Channel).Samples
    End Function
End Class
End Namespace
