' One block of samples from several channels that share a rate, with one SampleChunk per source.
Namespace cyneLin
Friend Class SampleWriterFrame

    Private _SampleRate As Frequency

    ''' <summary>
    ''' Sorted by source, so channel indexes follow SampleSource order rather than the order
    ''' channels were added, and Keys(i) matches Channel(i).
    ''' </summary>
    Private _Channels As New SortedList(Of SampleSource, SampleChunk)

    Friend Sub New(ByVal SampleRate As Frequency)
        _SampleRate = SampleRate
    End Sub

    Friend Sub AddChannel(ByVal ChannelFormat As SampleFormatInfo)
        ' Adding a second channel for the same source throws ArgumentException.
        _Channels.Add(ChannelFormat.Source, New SampleChunk(ChannelFormat))
    End Sub

    Public Property SampleRate() As Frequency
        Get
            Return _SampleRate
        End Get
        Friend Set(value As Frequency)
            _SampleRate = value
        End Set
    End Property

    Public ReadOnly Property SampleCount() As Integer
        Get
            ' The first channel's length stands for the whole frame, so all channels are expected
            ' to hold the same count.
            If _Channels.Count <= 0 Then Return 0
            Return _Channels.Values(0).Count
        End Get
    End Property

    Public ReadOnly Property Keys() As SampleSource()
        Get
            Return _Channels.Keys.ToArray
        End Get
    End Property

    Public Function Channel(ByVal Source As SampleSource) As SampleChunk
        ' An unknown source gives Nothing here, while an out-of-range index in the overload below
        ' throws.
        If Not _Channels.ContainsKey(Source) Then Return Nothing
        Return _Channels.Item(Source)
    End Function

    Public Function Channel(ByVal Index As Integer) As SampleChunk
        Return _Channels.Values(Index)
    End Function


    Public ReadOnly Property ChannelCount() As Integer
        Get
            Return _Channels.Count
        End Get
    End Property

End Class
End Namespace
