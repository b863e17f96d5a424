' Base for a device's sample recorder: subclasses supply the recording controls and limits, while
' this class runs a single download into a SampleWriter. StartDownload only stores the writer and
' optional callback after its checks. Device code then pushes frames through
' ReceivedDownloadSamples, and the frame flagged Finished ends the stream, fires the callback and
' frees the slot for another download. Shutdown ends any open download before stopping the
' recording.
Namespace cyneLin

Public MustInherit Class RecordingManager
    Implements IAppSupportObject

    Private _DownloadWriter As SampleWriter = Nothing
    Private _DownloadNotification As DownloadCompleteDelegate = Nothing
    Public Delegate Sub DownloadCompleteDelegate(ByVal Writer As SampleWriter)

    Public MustOverride ReadOnly Property SupportedSampleRates() As Frequency()
    Public MustOverride ReadOnly Property SupportedFormats() As SampleFormatInfo()

    Public MustOverride ReadOnly Property SampleRate() As Frequency

    Public MustOverride Sub StartRecording()
    Public MustOverride Sub StartRecordingIndefinitely()
    Public MustOverride Sub StopRecording()
    Public MustOverride ReadOnly Property IsRecording() As Boolean
    Public MustOverride ReadOnly Property IsRecordingIndefinitely() As Boolean

    Public MustOverride ReadOnly Property RecordedSamples() As Integer
    Public MustOverride ReadOnly Property RecordedTime() As TimeInterval

    Public MustOverride Function RecordingDepth() As Integer


    Protected Overridable Sub Shutdown() Implements IAppSupportObject.Shutdown

        'Stop Writing
        If _DownloadWriter IsNot Nothing Then
            ' Ends the writer so its output is closed even though the download did not finish; the
            ' completion callback is not called on this path.
            _DownloadWriter.EndOfStream()
            _DownloadWriter = Nothing
        End If

        'Stop Recording
        StopRecording()
    End Sub

    Protected Overridable Sub Synchronize() Implements IAppSupportObject.Synchronize
    End Sub

    Protected Overridable Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
    End Sub

    Protected Overridable Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
    End Sub

    Public Overridable Sub StartDownload(ByVal Stream As SampleWriter, Optional ByVal CallWhenComplete As DownloadCompleteDelegate = Nothing)

        'Argument check
        If Stream Is Nothing Then Throw New System.NullReferenceException("Stream argument must be supplied")

        'Locking Check
        If IsDownloading Then Throw New ResourceConflictException("Multiple downloads are not possible. Wait until the download has completed before attempting a second download.")

        'Samples Check
        If RecordedSamples <= 0 Then Throw New ResourceConflictException("Cannot download samples. Nothing has been recorded")

        _DownloadNotification = CallWhenComplete
        _DownloadWriter = Stream
    End Sub

    ''' <summary>
    ''' Frames that arrive while no download is open are dropped. An empty frame is ignored even
    ''' when Finished is set, so the download stays open until a nonempty final frame arrives.
    ''' </summary>
    Friend Overridable Sub ReceivedDownloadSamples(ByVal Finished As Boolean, ByRef Frame As SampleWriterFrame)

        If _DownloadWriter Is Nothing Then Return
        If Frame.SampleCount <= 0 Then Return

        _DownloadWriter.ReceiveFrame(Frame)

        If Finished Then
            _DownloadWriter.EndOfStream()

            ' BeginInvoke queues the callback to run asynchronously rather than on this thread;
            ' the writer is handed over before the fields below are cleared.
            If _DownloadNotification IsNot Nothing Then _DownloadNotification.BeginInvoke(_DownloadWriter, Nothing, Nothing)

            _DownloadWriter = Nothing
            _DownloadNotification = Nothing

        End If
    End Sub

    ''' <summary>
    ''' True from a successful StartDownload until the final frame or Shutdown.
    ''' </summary>
    Public ReadOnly Property IsDownloading() As Boolean
        Get
            Return (_DownloadWriter IsNot Nothing)
        End Get
    End Property

End Class
End Namespace
