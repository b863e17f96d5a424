' Writes downloaded sample frames to a 16-bit wave file. The file is created at construction with
' a placeholder format. The first frame that arrives while the file holds no samples sets the real
' rate and channel count and fixes a scale factor for each channel from its value limits. Every
' frame is then scaled and appended, and EndOfStream closes the file and marks the writer
' finished. One lock serializes frame writing, closing and the ready check.
Imports Obtaza.aiLibrary

Namespace cyneLin
Public Class WaveSampleWriter
    Inherits SampleWriter

    Private _Dest As aiLibrary.WaveFile = Nothing
    Private _Lock As Object = New Object
    Private _FileName As String = ""

    Private _ChannelAssignments As New SortedList(Of SampleSource, WaveChannelInfo)
    Private _ScaleFactors As Double() = {}

    Public Sub New(ByVal FileName As String)
        ' 44100 Hz, 2 channels and 16 bits hold only until the first frame rewrites the format.
        _Dest = WaveFile.Create(FileName, 44100, 2, 16)
        _FileName = FileName
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

    Friend Overrides ReadOnly Property IsReady() As Boolean
        Get
            SyncLock _Lock
                Return (_Dest IsNot Nothing AndAlso _Dest.IsOpen)
            End SyncLock
        End Get
    End Property

    Friend Overrides Sub ReceiveFrame(ByVal Frame As SampleWriterFrame)

        SyncLock _Lock
            If Frame.SampleCount <= 0 Then Return

            ' Setup happens only while the file is empty, and scale factors are looked up by
            ' index, so later frames must keep the first frame's channel count and order.
            If _Dest.SampleCount <= 0 Then
                With Frame

                    'Update Destination format
                    _Dest.SetFormat(.SampleRate, .ChannelCount, 16)
                    ReDim _ScaleFactors(.ChannelCount - 1)
                    _ChannelAssignments.Clear()

                    For i = 0 To .ChannelCount - 1
                        Dim chk As SampleChunk = .Channel(i)
                        With chk.SampleFormat
                            ' Maps the larger of the two range limits onto 32767 steps. Example: a
                            ' range of +10 to -10 gives 32767 / 10 = 3276.7 per unit.
                            _ScaleFactors(i) = 32767.0 / Math.Max(Math.Abs(.MaximumPossibleValue), Math.Abs(.MinimumPossibleValue))
                            ' The stored factor is the inverse, which turns written values back
                            ' into source units.
                            _ChannelAssignments.Add(chk.SampleFormat.Source, New WaveChannelInfo(chk.SampleFormat, Frame.SampleRate, i, 1 / _ScaleFactors(i)))
                        End With
                    Next
                End With
            End If

            'Update file for each channel 
            With Frame
                Dim Samples As Integer = .SampleCount
                Dim out As New List(Of Array)
                For i As Integer = 0 To .ChannelCount - 1
                    Dim s As SampleChunk = .Channel(i)
                    Dim scaleFactor As Double = _ScaleFactors(i)
                    ' Each output array is sized from the frame's sample count, which comes from
                    ' the first channel; a longer channel makes CopyTo throw.
                    Dim chanout(Samples - 1) As Double
                    s.Samples.CopyTo(chanout, 0)
                    For x = 0 To Samples - 1
                        ' With the factor of 3276.7 from a range of 10, a sample of 2.5 becomes
                        ' 8191.75.
                        chanout(x) *= scaleFactor
                    Next

                    out.Add(chanout)
                Next

                _Dest.AppendSamples(Frame.SampleCount, out)

            End With


        End SyncLock

    End Sub

    Friend Overrides Sub EndOfStream()
        SyncLock _Lock
            If _Dest Is Nothing Then Return
            _Dest.Close()
            Finished()
        End SyncLock
    End Sub

    Public Overrides Sub Close()
        ' Close and EndOfStream do the same work.
        EndOfStream()
    End Sub

    ''' <summary>
    ''' Records, for one source, its format, the wave channel it was written to and the factor that
    ''' turns stored values back into source units.
    ''' </summary>
    Friend Class WaveChannelInfo
        Inherits SampleStreamInfo

        Private _WavChannelNumber As Integer
        Private _ScaleFactor As Double = 0


        Friend Sub New(ByVal Format As SampleFormatInfo,
                       ByVal SampleRate As Frequency,
                       ByVal WaveChannelNumber As Integer,
                       ByVal ScaleFactor As Double)


            MyBase.New(Format, SampleRate)
            _WavChannelNumber = WaveChannelNumber
            _ScaleFactor = ScaleFactor

        End Sub

        Public ReadOnly Property WavFileChannelNumber() As Integer
            Get
                Return _WavChannelNumber
            End Get
        End Property

        Public ReadOnly Property SampleScaleFactor() As Double
            Get
                Return _ScaleFactor
            End Get
        End Property

    End Class

End Class
End Namespace
