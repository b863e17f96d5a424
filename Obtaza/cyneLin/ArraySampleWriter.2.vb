Namespace cyneLin

    ''' <summary>
    ''' Array Sample Writer
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ArraySampleWriter
        Inherits SampleWriter

        ''' <summary>
        ''' Close the write operation
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Close()
            ' Close and EndOfStream both mark the writer finished, after which IsReady is False.
            Me.Finished()
        End Sub

        ''' <summary>
        ''' End of Stream Event Handler
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overrides Sub EndOfStream()
            Me.Finished()
        End Sub

        ''' <summary>
        ''' Records interface ready state
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides ReadOnly Property IsReady() As Boolean
            Get
                Return (Me.IsFinished = False)
            End Get
        End Property

        ''' <summary>
        ''' Channel Information
        ''' </summary>
        ''' <remarks></remarks>
        Private _Channels As New SortedList(Of SampleSource, SampleChunk)

        ''' <summary>
        ''' Get said sample information
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property Channels() As List(Of SampleChunk)
            Get
                ' Returns a new list, ordered by SampleSource value: AC_Voltage, then DC_Voltage,
                ' then DC_Current.
                Return Me._Channels.Values.ToList
            End Get
        End Property

        ''' <summary>
        ''' Attach another data frame
        ''' </summary>
        ''' <param name="Frame"></param>
        ''' <remarks></remarks>
        Friend Overrides Sub ReceiveFrame(ByVal Frame As SampleWriterFrame)

            ' _Lock is taken only here.
            SyncLock _Lock

                '   Do Basic Error Checking

                If Frame Is Nothing OrElse _
                    Frame.SampleCount <= 0 Then
                    ' A Nothing frame, or one with zero or negative SampleCount, is dropped
                    ' without touching the sample rate.
                    Exit Sub
                End If

                '   Create the souce buffers

                Me._Samplerate = Frame.SampleRate

                ' The sample rate was just overwritten, so SampleRate reports the most recent
                ' frame's rate rather than the first one's.
                With Frame
                    For Each i In (.Keys)
                        ' The first frame for a source fixes that chunk's SampleFormat. Later
                        ' frames only append samples, and their format is not compared.
                        If _Channels.ContainsKey(i) Then
                            With _Channels.Item(i)
                                .Append(Frame.Channel(i).Samples)
                            End With
                        Else
                            With Frame.Channel(i)
                                _Channels.Add(i, New SampleChunk(.SampleFormat, .Samples))
                            End With
                        End If
                    Next
                End With

            End SyncLock

        End Sub

        ''' <summary>
        ''' Get said channel count
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ChannelCount() As Integer
            Get
                ' Counts the distinct sources received so far, not the frames.
                Return _Channels.Count
            End Get
        End Property

        ''' <summary>
        ''' Get said channel format
        ''' </summary>
        ''' <param name="Channel"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetChannelFormat(ByVal Channel As Integer) As SampleFormatInfo
            ' Channel is a position in SampleSource order, not a SampleSource value. If only
            ' DC_Voltage and DC_Current arrived, index 0 is DC_Voltage. An index outside 0 to
            ' ChannelCount - 1 throws ArgumentOutOfRangeException.
            Return Me._Channels.Values(Channel).SampleFormat
        End Function

        ''' <summary>
        ''' Get said samplerate
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SampleRate() As Frequency
            Get
                ' Reports 0 Hz until the first non-empty frame arrives.
                Return Me._Samplerate
            End Get
        End Property

        ''' <summary>
        ''' Get said samples
        ''' </summary>
        ''' <param name="Channel"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSamples(ByVal Channel As Integer) As Double()
            ' Uses the same positional index as GetChannelFormat.
            Return Me._Channels.Values(Channel).Samples
        End Function

        ''' <summary>
        ''' Lock
        ''' </summary>
        ''' <remarks></remarks>
        Private _Lock As New Object

        ''' <summary>
        ''' Records the current samplerate
        ''' </summary>
        ''' <remarks></remarks>
        Private _Samplerate As Frequency = Frequency.InHz(0)

    End Class

End Namespace
