' Base for sinks that receive sample frames. The recording side feeds frames through ReceiveFrame
' and closes with EndOfStream, and subclasses call Finished once their output is closed so that
' IsFinished turns True.
Namespace cyneLin
Public MustInherit Class SampleWriter
    Implements ISampleWriter

    Private _Finished As Boolean = False

    Public MustOverride Sub Close()

    Friend MustOverride ReadOnly Property IsReady() As Boolean
    Friend MustOverride Sub ReceiveFrame(ByVal Frame As SampleWriterFrame)
    Friend MustOverride Sub EndOfStream()

    Protected Sub Finished()
        _Finished = True
    End Sub

    Public ReadOnly Property IsFinished() As Boolean Implements ISampleWriter.IsFinished
        Get
            Return _Finished
        End Get
    End Property
End Class
End Namespace
