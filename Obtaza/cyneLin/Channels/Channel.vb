Option Explicit On
Option Strict On

Imports System.Threading

Namespace cyneLin.Channels

    ''' <summary>
    ''' Handler through which a channel reports errors found on its own threads.
    ''' </summary>
    Friend Delegate Sub ChannelExceptionDelegate(ByVal Ex As System.Exception)

    ''' <summary>
    ''' Text commands and their responses over a CommunicationMedium. A receive thread feeds the
    ''' decoder chain, which always ends in a CommandCodec; a transmit thread sends the command
    ''' queue first, then whatever the scheduler offers. Responses are paired in order with the
    ''' commands that expect one.
    ''' </summary>
    Friend Class Channel
        Implements IChannel

        ''' <summary>
        ''' Receives the errors passed to OnException: those caught on the receive and transmit
        ''' threads, and responses that pair with no command. When it is Nothing, errors are
        ''' dropped.
        ''' </summary>
        Private _ExceptionHandler As ChannelExceptionDelegate = Nothing
        Private _Medium As CommunicationMedium = Nothing
        ' The first decoder is at index 0; the CommandCodec is always last.
        Private _Decoders As New List(Of Codec)
        ''' <summary>
        ''' Source of scheduled transmissions. GetNextTransmitEllement consults it only when the
        ''' command queue is empty, so queued items always go out first.
        ''' </summary>
        Protected _TXSheduler As IScheduler = New RoundRobinDeadlineScheduler

        ''' <summary>
        ''' Guards the queue, the pending list, the reply table, the unsolicited list and the
        ''' reference counter. SendCommand waits on this object, and the other methods wake it with
        ''' PulseAll.
        ''' </summary>
        Private _Lock As New Object
        ' Held while bytes are decoded, so FlushReceiver never resets a decoder in mid-frame.
        Private _RXLock As New Object
        ''' <summary>
        ''' Items waiting for the transmit thread. DeActivateChannel clears it.
        ''' </summary>
        Private _TXQueue As New Queue(Of Communication)
        ' Sent commands still waiting for their response, oldest first.
        Private _Pending As New List(Of Command)
        ''' <summary>
        ''' Receive fills it under _Lock, keyed by the Command instance itself. SendCommand removes
        ''' its own entry once it finds it.
        ''' </summary>
        Private _Replies As New Dictionary(Of Command, Response)
        ''' <summary>
        ''' Holds responses that matched no pending command while AllowUnsolicitedResponses was set.
        ''' GetResponse drains it and FlushReceiver clears it.
        ''' </summary>
        Private _Unsolicited As New List(Of Response)
        ''' <summary>
        ''' SendCommand increments it under _Lock, so each command created there gets the next
        ''' number: 1, 2, 3 and so on.
        ''' </summary>
        Private _RefNum As Integer = 0

        Private _RXThread As Thread = Nothing
        Private _TXThread As Thread = Nothing
        ''' <summary>
        ''' _IsOpen decides whether the two threads keep looping. _IsActive only decides whether
        ''' they read and send, so an inactive channel keeps its threads alive but idle.
        ''' </summary>
        Private _IsOpen As Boolean = False
        Private _IsActive As Boolean = False

        Private _Trace As New CommunicationTrace
        Private _Statistics As MutableChannelStats
        ''' <summary>
        ''' Total time SendCommand waits for a reply, counted from when the command is queued, not
        ''' from when it reaches the wire.
        ''' </summary>
        Private _CommandTimeoutMs As Integer = 1000
        Private _PacketTimeoutMs As Integer = 500

        ''' <summary>Responses that pair with no command are kept for GetResponse instead of being reported.</summary>
        Public AllowUnsolicitedResponses As Boolean = False
        ''' <summary>Errors are not passed to the exception handler while set.</summary>
        Public SupressCommunicationErrors As Boolean = False
        ''' <summary>Receives every packet that reaches the base Receive.</summary>
        Friend PacketHandler As ReceivedPacketHandler = Nothing

        ''' <summary>
        ''' CommandCodec is added first, so it stays last in the chain however many decoders are
        ''' added later.
        ''' </summary>
        Friend Sub New(ByVal ExceptionHandler As ChannelExceptionDelegate)
            _ExceptionHandler = ExceptionHandler
            _Statistics = New MutableChannelStats(Me)
            AddDecoder(New CommandCodec)
        End Sub

        ''' <summary>
        ''' The new decoder goes in front and forwards the bytes it does not frame to the previous
        ''' first decoder.
        ''' </summary>
        Protected Sub AddDecoder(ByVal Decoder As Codec)
            ' For example, after the constructor the chain is [CommandCodec]. Adding codec X links
            ' X to CommandCodec and gives [X, CommandCodec], so received bytes enter X first.
            ' Link(Me) alone is used only for the very first decoder.
            If _Decoders.Count > 0 Then Decoder.Link(Me, _Decoders(0)) Else Decoder.Link(Me)
            _Decoders.Insert(0, Decoder)
        End Sub

        Public Shared Function GetAvailableSources() As List(Of CommunicationMediumDescriptor)
            Return CommunicationMedium.AvailableMediums()
        End Function

#Region " Open and close "

        ''' <summary>
        ''' Decoders are reset before the threads start, so no partial frame from an earlier session
        ''' carries over. Both flags are set before Start, so neither loop exits at once.
        ''' </summary>
        Public Sub Open(ByVal Medium As CommunicationMedium)
            _Medium = Medium
            For Each D As Codec In _Decoders
                D.Reset()
            Next
            _IsActive = True
            _IsOpen = True
            ' Both are background threads, so they do not keep the process alive if Close is never
            ' called.
            _RXThread = New Thread(AddressOf ReceiveLoop)
            _RXThread.IsBackground = True : _RXThread.Name = "Channel receive"
            _TXThread = New Thread(AddressOf TransmitLoop)
            _TXThread.IsBackground = True : _TXThread.Name = "Channel transmit"
            _RXThread.Start()
            _TXThread.Start()
        End Sub

        ''' <summary>
        ''' The threads are stopped and joined before the medium is closed, so the receive loop is
        ''' no longer reading from it.
        ''' </summary>
        Public Sub Close()
            StopThreads()
            If _Medium IsNot Nothing Then _Medium.Close()
        End Sub

        ''' <summary>
        ''' Stops the channel and hands back its medium still open. The channel keeps no medium.
        ''' </summary>
        Public Function CloseAndExtractMedium() As CommunicationMedium
            StopThreads()
            Dim M As CommunicationMedium = _Medium
            _Medium = Nothing
            Return M
        End Function

        Private Sub StopThreads()
            ' Clearing _IsOpen under the lock and pulsing wakes both a SendCommand waiter, which
            ' then throws ChannelClosedException, and the transmit thread's short wait, so each
            ' sees the flag promptly.
            SyncLock _Lock
                _IsOpen = False
                Monitor.PulseAll(_Lock)
            End SyncLock
            For Each T As Thread In {_RXThread, _TXThread}
                ' Skipping the current thread lets StopThreads run from one of the channel's own
                ' threads, for example inside the exception handler, without joining itself, which
                ' would never return.
                If T IsNot Nothing AndAlso T IsNot Thread.CurrentThread Then T.Join()
            Next
        End Sub

        ''' <summary>
        ''' Unlike Close, this leaves the threads running. Queued and pending commands are dropped,
        ''' and a waiting SendCommand wakes and throws ChannelClosedException. A reply that arrives
        ''' later finds no pending command and goes down the unsolicited path.
        ''' </summary>
        Public Sub DeActivateChannel(ByVal Reason As String)
            SyncLock _Lock
                _IsActive = False
                _TXQueue.Clear()
                _Pending.Clear()
                Monitor.PulseAll(_Lock)
            End SyncLock
            _Trace.Add("Channel deactivated: " & Reason)
        End Sub

        Public Sub FlushReceiver() Implements IChannel.FlushReceiver
            SyncLock _RXLock
                If _Medium IsNot Nothing Then _Medium.Flush(False, True)
                For Each D As Codec In _Decoders
                    D.Reset()
                Next
            End SyncLock
            ' The unsolicited list is cleared under _Lock only after _RXLock is released, so this
            ' method never holds both locks at once.
            SyncLock _Lock
                _Unsolicited.Clear()
            End SyncLock
        End Sub

        Public Sub ChangeBaudRate(ByVal NewBaud As Integer)
            ' The baud rate changes only when the medium is a ComPort. For any other medium, or
            ' none, the call does nothing.
            Dim Port As ComPort = TryCast(_Medium, ComPort)
            If Port IsNot Nothing Then Port.ChangeBaudRate(NewBaud)
        End Sub

#End Region

#Region " State "

        Public ReadOnly Property IsOpen() As Boolean Implements IChannel.IsOpen
            Get
                ' After CloseAndExtractMedium this is False even though the returned medium may
                ' still be open.
                Return _IsOpen AndAlso _Medium IsNot Nothing AndAlso _Medium.IsOpen
            End Get
        End Property

        Public ReadOnly Property IsActive() As Boolean Implements IChannel.IsActive
            Get
                Return _IsActive
            End Get
        End Property

        Public ReadOnly Property IsDataPendingToTransmit() As Boolean
            Get
                ' The queue is checked under the lock, and the scheduler is asked only after the
                ' lock is released.
                SyncLock _Lock
                    If _TXQueue.Count > 0 Then Return True
                End SyncLock
                Return _TXSheduler.IsAnyDataReady()
            End Get
        End Property

        Public ReadOnly Property Medium() As CommunicationMediumDescriptor
            Get
                If _Medium Is Nothing Then Return Nothing
                Return _Medium.Descriptor
            End Get
        End Property

        Public ReadOnly Property MediumStats() As CommunicationMedium.IStatistics
            Get
                If _Medium Is Nothing Then Return Nothing
                Return _Medium.Statistics
            End Get
        End Property

        Public ReadOnly Property Trace() As CommunicationTrace
            Get
                Return _Trace
            End Get
        End Property

        Public ReadOnly Property Statistics() As ChannelStats Implements IChannel.Statistics
            Get
                Return _Statistics
            End Get
        End Property

        ''' <summary>
        ''' SendCommand reads the field on each pass of its wait loop, so a change also affects
        ''' waits already in progress.
        ''' </summary>
        Public Property CommandTimeoutMs() As Integer Implements IChannel.CommandTimeoutMs
            Get
                Return _CommandTimeoutMs
            End Get
            Set(ByVal value As Integer)
                _CommandTimeoutMs = value
            End Set
        End Property

        Public Property PacketTimeoutMs() As Integer Implements IChannel.PacketTimeoutMs
            Get
                Return _PacketTimeoutMs
            End Get
            Set(ByVal value As Integer)
                _PacketTimeoutMs = value
            End Set
        End Property

        Public Function CreateDebugControl() As Control
            Dim C As New ChannelDebugControl
            C.Link(Me)
            Return C
        End Function

#End Region

#Region " Transmit "

        ''' <summary>
        ''' Queues a command. When a response is expected, waits up to CommandTimeoutMs for it and
        ''' returns its text; otherwise returns "" at once.
        ''' </summary>
        Public Function SendCommand(ByVal CommandText As String, ByVal ExpectResponse As Boolean, ByVal TraceName As String, ByVal Attributes As Communication.AttributeFlags) As String
            ' The whole method runs under _Lock. Monitor.Wait releases the lock while waiting, so
            ' the transmit and receive threads can take it meanwhile.
            SyncLock _Lock
                If Not _IsActive OrElse Not IsOpen Then Throw New ChannelClosedException
                _RefNum += 1
                Dim C As Command = Command.Create(_RefNum, CommandText, ExpectResponse, TraceName)
                C.Attributes = Attributes
                _TXQueue.Enqueue(C)
                Monitor.PulseAll(_Lock)
                ' The transmit loop never adds such a command to _Pending, so no response is ever
                ' paired with it.
                If Not ExpectResponse Then Return ""

                Dim Waited As Stopwatch = Stopwatch.StartNew
                Dim R As Response = Nothing
                ' Monitor.Wait also returns on unrelated pulses, so the remaining time is
                ' recomputed on each pass. For example, with a 1000 ms timeout, a wake after 300
                ' ms for another reply leads to a further wait of 700 ms.
                Do Until _Replies.TryGetValue(C, R)
                    If Not _IsActive OrElse Not IsOpen Then
                        ' Taking C out of _Pending keeps a later response from being paired with
                        ' this abandoned command.
                        _Pending.Remove(C)
                        Throw New ChannelClosedException
                    End If
                    Dim Remaining As Long = _CommandTimeoutMs - Waited.ElapsedMilliseconds
                    If Remaining <= 0 Then
                        _Pending.Remove(C)
                        _Statistics.CommandResponseTimedOut()
                        Throw New cyneLin.TimeoutException("Timeout waiting for response to " & C.TraceName)
                    End If
                    Monitor.Wait(_Lock, CInt(Remaining))
                Loop
                ' Removing the entry keeps the reply table from growing with answered commands.
                _Replies.Remove(C)
                Return R.ResponseText
            End SyncLock
        End Function

        ''' <summary>Queues any communication for transmission. False when the channel is inactive.</summary>
        Public Overridable Function Send(ByVal C As Communication) As Boolean
            ' Unlike SendCommand, this checks only _IsActive, not IsOpen.
            SyncLock _Lock
                If Not _IsActive Then Return False
                _TXQueue.Enqueue(C)
                Monitor.PulseAll(_Lock)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' The queue is checked under _Lock, but the scheduler is asked outside it.
        ''' </summary>
        Protected Overridable Function GetNextTransmitEllement() As Communication
            SyncLock _Lock
                If _TXQueue.Count > 0 Then Return _TXQueue.Dequeue()
            End SyncLock
            Return _TXSheduler.GetNextScheduled()
        End Function

        ''' <summary>
        ''' Bypasses the queue and the decoders. Bytes go straight to the medium from the calling
        ''' thread and are traced as a sent block.
        ''' </summary>
        Public Sub Write(ByVal data As Byte()) Implements IChannel.Write
            If _Medium Is Nothing Then Throw New ChannelClosedException
            _Medium.Write(data, 0, data.Length)
            _Trace.Add(New DataBlock(data, 0, data.Length, Communication.TransmissionDirection.Sent))
        End Sub

        Private Sub TransmitLoop()
            Do While _IsOpen
                Try
                    Dim C As Communication = Nothing
                    ' While inactive, nothing is taken from the queue or the scheduler, so queued
                    ' items stay where they are.
                    If _IsActive Then C = GetNextTransmitEllement()
                    If C Is Nothing Then
                        SyncLock _Lock
                            ' Scheduled items produce no pulse, so the 5 ms timeout makes the loop
                            ' poll the scheduler again. The queue check avoids waiting when
                            ' something was queued in the meantime.
                            If _IsOpen AndAlso _TXQueue.Count = 0 Then Monitor.Wait(_Lock, 5)
                        End SyncLock
                    Else
                        ' Under the lock, so a reply cannot be decoded before its command is pending.
                        SyncLock _Lock
                            ' Decoders are tried from front to last, and the first one returning a
                            ' positive byte count owns the item. If none encodes it, the item is
                            ' neither traced nor counted.
                            For Each D As Codec In _Decoders
                                Dim N As Integer = D.Encode(C)
                                If N > 0 Then
                                    C.MarkTransmission(Communication.TransmissionDirection.Sent, N)
                                    Dim Cmd As Command = TryCast(C, Command)
                                    ' Only commands expecting a response enter _Pending, in send
                                    ' order, which is the order Receive later pairs replies in.
                                    If Cmd IsNot Nothing AndAlso Cmd.ExpectResponse Then _Pending.Add(Cmd)
                                    _Statistics.Sent(C)
                                    _Trace.Add(C)
                                    Exit For
                                End If
                            Next
                        End SyncLock
                    End If
                Catch ex As Exception
                    ' The error is reported and the loop carries on, so one failing item does not
                    ' stop transmission.
                    OnException(ex)
                End Try
            Loop
        End Sub

#End Region

#Region " Receive "

        Private Sub ReceiveLoop()
            Dim Buffer() As Byte = {}
            Do While _IsOpen
                Dim N As Integer = 0
                Try
                    SyncLock _RXLock
                        ' While inactive nothing is read, but every decoder still checks its
                        ' timeouts on each pass.
                        If _IsActive Then N = _Medium.Read(Buffer)
                        If N > 0 Then
                            _Trace.Add(New DataBlock(Buffer, 0, N, Communication.TransmissionDirection.Received))
                            ' Only the first decoder is fed. Complete items come back through
                            ' Received, still on this thread and under _RXLock.
                            _Decoders(0).Decode(Buffer, 0, N)
                        End If
                        For Each D As Codec In _Decoders
                            D.CheckTimeouts()
                        Next
                    End SyncLock
                Catch ex As Exception
                    OnException(ex)
                End Try
                ' The 1 ms sleep happens only when nothing was read, which keeps the loop from
                ' spinning; after a successful read it loops straight back.
                If N <= 0 Then Thread.Sleep(1)
            Loop
        End Sub

        ''' <summary>Called by the decoders for every complete item.</summary>
        Public Sub Received(ByVal X As Communication) Implements IChannel.Received
            ' The length comes from the first decoder that reports a positive encoded length; if
            ' none does, 0 is recorded.
            Dim Length As Integer = 0
            For Each D As Codec In _Decoders
                Length = D.EncodedLength(X)
                If Length > 0 Then Exit For
            Next
            X.MarkTransmission(Communication.TransmissionDirection.Received, Length)
            _Statistics.Received(X)
            _Trace.Add(X)
            Receive(X)
        End Sub

        ''' <summary>
        ''' A response goes to the oldest command waiting for one, else to the unsolicited list
        ''' when allowed, else it is reported. Packets go to PacketHandler.
        ''' </summary>
        Protected Friend Overridable Sub Receive(ByVal RX As Communication)
            ' Anything that is neither a response nor a packet, and any packet when no handler is
            ' set, is dropped after being counted and traced.
            Dim R As Response = TryCast(RX, Response)
            If R Is Nothing Then
                Dim P As Packet = TryCast(RX, Packet)
                If P IsNot Nothing AndAlso PacketHandler IsNot Nothing Then PacketHandler(P)
                Return
            End If
            SyncLock _Lock
                ' Pairing is by order alone, with no check of the reference number. Round-trip
                ' time is the gap between the two TimeOnWire stamps; for example, stamps 35 ms
                ' apart record 35.
                If _Pending.Count > 0 Then
                    Dim C As Command = _Pending(0)
                    _Pending.RemoveAt(0)
                    R.InResponseToCommand = C
                    R.Attributes = C.Attributes
                    _Statistics.UpdateRoundTripTime(CInt((R.TimeOnWire - C.TimeOnWire).TotalMilliseconds))
                    _Replies(C) = R
                    Monitor.PulseAll(_Lock)
                    Return
                End If
                If AllowUnsolicitedResponses Then
                    _Unsolicited.Add(R)
                    Return
                End If
            End SyncLock
            ' Reported after _Lock is released, so the handler runs without the channel's lock
            ' held.
            OnException(New UnsolicitedResponseException(R.ResponseText))
        End Sub

        Public ReadOnly Property ResponseCount() As Integer
            Get
                SyncLock _Lock
                    Return _Unsolicited.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Removes and returns an unsolicited response; Nothing when Index is out of range.</summary>
        Public Function GetResponse(ByVal Index As Integer) As Response
            ' Removal shifts later entries down, so calling GetResponse(0) repeatedly drains
            ' responses in arrival order.
            SyncLock _Lock
                If Index < 0 OrElse Index >= _Unsolicited.Count Then Return Nothing
                Dim R As Response = _Unsolicited(Index)
                _Unsolicited.RemoveAt(Index)
                Return R
            End SyncLock
        End Function

#End Region

#Region " Errors "

        Public Sub OnException(ByVal E As System.Exception) Implements IChannel.OnException
            ' While suppression is set, errors are discarded, not kept for later.
            If SupressCommunicationErrors Then Return
            If _ExceptionHandler IsNot Nothing Then _ExceptionHandler(E)
        End Sub

        Public Sub OnPacketTimeout() Implements IChannel.OnPacketTimeout
            ' Only counted in the statistics; no exception is raised.
            _Statistics.PacketTimedOut()
        End Sub

        Public Sub OnChecksumFailure() Implements IChannel.OnChecksumFailure
            ' Only counted in the statistics; the channel takes no other action here.
            _Statistics.BadPacketChecksum()
        End Sub

#End Region

    End Class

End Namespace
