Option Explicit On
Option Strict On

Imports Obtaza.aiLibrary

Namespace cyneLin.Channels
    ''' <summary>
    ''' Holds per-channel traffic totals behind read-only properties. The Protected fields are
    ''' written by the MutableChannelStats subclass below. The byte-count and data-rate properties
    ''' instead forward to the statistics of the channel's medium.
    ''' </summary>
    <DebugTraceNoRecursion()> _
    Friend Class ChannelStats

        Protected Const cDataRateUpdateInterval As Integer = 1000 ' every second update the data rate

        Protected _Commands_Sent As New MutableSaturatingUpCounter("")
        Protected _Responses_Received As New MutableSaturatingUpCounter("")

        Protected _ASCII_Bytes_Sent As New MutableSaturatingUpCounter("bytes")

        Protected _ASCII_Bytes_Received As New MutableSaturatingUpCounter("bytes")

        Protected _Packets_Received As New MutableSaturatingUpCounter("")
        Protected _Packets_Sent As New MutableSaturatingUpCounter("")
        Protected _Packets_Dropped As New MutableSaturatingUpCounter("")


        Protected _Command_Timeouts As New MutableSaturatingUpCounter("")
        Protected _Packet_Timeouts As New MutableSaturatingUpCounter("")


        Protected _Bad_Checksums As New MutableSaturatingUpCounter("")

        ''' <summary>
        ''' Each rate monitor is built on the byte counter declared above it, so every Add made in
        ''' Sent or Received feeds the matching rate. The counter must be declared before this line,
        ''' because field initializers run in declaration order and a later counter would still be
        ''' Nothing here.
        ''' </summary>
        Protected _Transmit_ASCII_Data_Rate As New MutableRateMonitor(_ASCII_Bytes_Sent, 1.0)
        Protected _Receive_ASCII_Data_Rate As New MutableRateMonitor(_ASCII_Bytes_Received, 1.0)

        ''' <summary>
        ''' Stays Nothing if the constructor is given Nothing. The four medium-level properties
        ''' check for that and return Nothing.
        ''' </summary>
        Private _Channel As Channel = Nothing

        ''' <summary>
        ''' Filled by UpdateRoundTripTime, which passes each sample straight to Update.
        ''' </summary>
        Protected _Round_Trip_Time As New MutableRunningStatistics

        Friend Sub New(ByVal _ForChannel As Channel)
            _Channel = _ForChannel
        End Sub

        ''' <summary>
        ''' These medium-level figures return Nothing when there is no channel or the medium exposes
        ''' no statistics.
        ''' </summary>
        Public ReadOnly Property Bytes_Sent() As Counter
            Get
                If _Channel Is Nothing Then Return Nothing
                ' Read fresh on every access rather than cached, so the result follows whatever
                ' MediumStats the channel holds at that moment.
                Dim S As CommunicationMedium.IStatistics = _Channel.MediumStats
                If S Is Nothing Then Return Nothing
                Return S.Bytes_Sent
            End Get
        End Property

        Public ReadOnly Property Bytes_Received() As Counter
            Get
                If _Channel Is Nothing Then Return Nothing
                Dim S As CommunicationMedium.IStatistics = _Channel.MediumStats
                If S Is Nothing Then Return Nothing
                Return S.Bytes_Received
            End Get
        End Property

        Public ReadOnly Property Transmit_Data_Rate() As RateMonitor
            Get
                If _Channel Is Nothing Then Return Nothing
                Dim S As CommunicationMedium.IStatistics = _Channel.MediumStats
                If S Is Nothing Then Return Nothing
                Return S.Transmit_Data_Rate
            End Get
        End Property

        Public ReadOnly Property Receive_Data_Rate() As RateMonitor
            Get
                If _Channel Is Nothing Then Return Nothing
                Dim S As CommunicationMedium.IStatistics = _Channel.MediumStats
                If S Is Nothing Then Return Nothing
                Return S.Receive_Data_Rate
            End Get
        End Property

        ''' <summary>
        ''' Returns the same mutable counter object on each call, typed as the read-only Counter, so
        ''' a reader who keeps the reference sees later increments without reading the property
        ''' again.
        ''' </summary>
        Public ReadOnly Property Commands_Sent() As Counter
            Get
                Return _Commands_Sent
            End Get
        End Property

        ''' <summary>
        ''' Counts only the encoded bytes of Commands, not all bytes on the medium.
        ''' </summary>
        Public ReadOnly Property Command_Transmit_Rate() As RateMonitor
            Get
                Return _Transmit_ASCII_Data_Rate
            End Get
        End Property

        ''' <summary>
        ''' Counts only the encoded bytes of Responses.
        ''' </summary>
        Public ReadOnly Property Command_Receive_Rate() As RateMonitor
            Get
                Return _Receive_ASCII_Data_Rate
            End Get
        End Property

        Public ReadOnly Property Responses_Received() As Counter
            Get
                Return _Responses_Received
            End Get
        End Property

        Public ReadOnly Property Packets_Sent() As Counter
            Get
                Return _Packets_Sent
            End Get
        End Property

        Public ReadOnly Property Packets_Received() As Counter
            Get
                Return _Packets_Received
            End Get
        End Property

        Public ReadOnly Property Packets_Dropped() As Counter
            Get
                Return _Packets_Dropped
            End Get
        End Property

        Public ReadOnly Property Bad_Check_Sums() As Counter
            Get
                Return _Bad_Checksums
            End Get
        End Property

        Public ReadOnly Property Command_Timeouts() As Counter
            Get
                Return _Command_Timeouts
            End Get
        End Property

        Public ReadOnly Property Packet_Timeouts() As Counter
            Get
                Return _Packet_Timeouts
            End Get
        End Property


        Public ReadOnly Property Round_Trip_Time() As RunningStatistics
            Get
                Return _Round_Trip_Time
            End Get
        End Property


    End Class

    ''' <summary>
    ''' The writable side. Readers use the Counter and RateMonitor views from the base class.
    ''' </summary>
    Friend Class MutableChannelStats
        Inherits ChannelStats

        ''' <summary>
        ''' Only passes the channel up. All counters start from the base class field initializers.
        ''' </summary>
        Friend Sub New(ByVal ForChannel As Channel)
            MyBase.New(ForChannel)
        End Sub


        Friend Sub UpdateRoundTripTime(ByVal RTT As Integer)
            _Round_Trip_Time.Update(RTT)
        End Sub


        Friend Sub Sent(ByVal X As Communication)
            ' Commands count both messages and bytes. Packets count messages only. Any other
            ' Communication type is not counted.
            If TypeOf X Is Command Then
                ' The Command test comes first, so a type that is both a Command and a Packet is
                ' counted only as a Command. For example, a Command whose EncodedLength is 12 adds
                ' 1 to Commands_Sent and 12 to the byte counter behind Command_Transmit_Rate.
                _Commands_Sent.Increment()
                _ASCII_Bytes_Sent.Add(X.EncodedLength)
            ElseIf TypeOf X Is Packet Then
                _Packets_Sent.Increment()
            End If
        End Sub

        Friend Sub Received(ByVal X As Communication)
            ' This is where we encapsulate the stats
            If TypeOf X Is Response Then
                ' Mirrors Sent but tests for Response rather than Command. A received Command is
                ' therefore not counted unless it is also a Packet.
                _Responses_Received.Increment()
                _ASCII_Bytes_Received.Add(X.EncodedLength)
            ElseIf TypeOf X Is Packet Then
                _Packets_Received.Increment()
            End If
        End Sub

        Friend Sub DroppedPacket()
            ' Moves only Packets_Dropped and leaves Bad_Check_Sums untouched.
            _Packets_Dropped.Increment()
        End Sub

        Friend Sub PacketTimedOut()
            ' Packet timeouts and command-response timeouts are counted separately, and neither
            ' changes the dropped count.
            _Packet_Timeouts.Increment()
        End Sub

        Friend Sub CommandResponseTimedOut()
            _Command_Timeouts.Increment()
        End Sub

        Friend Sub BadPacketChecksum()
            ' Both counters move together, so Bad_Check_Sums is always a subset of
            ' Packets_Dropped. For example, 3 bad checksums plus 2 other drops reported through
            ' DroppedPacket give Packets_Dropped = 5.
            _Bad_Checksums.Increment()
            ' A bad checksum also counts as dropped. Calling DroppedPacket for the same packet
            ' would count it twice.
            _Packets_Dropped.Increment()
        End Sub

    End Class


End Namespace
