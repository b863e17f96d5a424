Option Explicit On
Option Strict On
Imports Extensions = Obtaza.aiLibrary.Extensions
Namespace cyneLin.Channels

    ''' <summary>
    ''' A logical channel with its own transmit queue, scheduled by priority through IScheduleable.
    ''' </summary>
    Friend MustInherit Class SubChannel
        Implements IScheduleable
        'Data
        Protected _Priority As Integer = 0
        Public ReadOnly Name As String = ""
        'The data itself
        Protected _TXQ As New aiLibrary.Collections.FIFO(Of Packet)(10, aiLibrary.Collections.FIFO(Of Packet).OverflowBehaviour.DropNewest)
        Protected _RXHandler As ReceivedPacketHandler = Nothing
        'Constructor
        Friend Sub New(Name As String, Priority As Integer, RXHandler As ReceivedPacketHandler)
            Me.Name = Name
            _Priority = Priority
            _RXHandler = RXHandler
        End Sub

        Public ReadOnly Property Priority As Integer Implements IScheduleable.Priority
            Get
                Return _Priority
            End Get
        End Property
        Public ReadOnly Property TXSpaceAvailable As Integer
            Get
                Return _TXQ.SpaceAvailable
            End Get
        End Property
        Public ReadOnly Property TXQueueLength As Integer
            Get
                Return _TXQ.Length
            End Get
        End Property
        Friend MustOverride Function WillAcceptPacket(P As Packet) As Boolean
        Friend MustOverride Function WillSendPacket(P As Packet) As Boolean
        'Incoming data handling
        Friend Function Send(P As Packet) As Boolean
            'Test if the outgoing packet is send for this channel, and add it the the buffer if so
            If Not WillSendPacket(P) Then Return False Else Return _TXQ.Enqueue(P)
        End Function
        Friend Overridable Function ReceivePacket(P As Packet) As Boolean
            'Test if the incoming packet is received by this channel
            If Not WillAcceptPacket(P) Then Return False
            'Pass the message to the RX buffer
            If (_RXHandler IsNot Nothing) Then _RXHandler(P)
            Return True
        End Function
        'Scheduling
        Friend Function GetNext() As Communication Implements IScheduleable.GetNext
            Dim P = _TXQ.DeQueue
            ' An empty queue yields Nothing, which the schedulers read as no data.
            If P Is Nothing Then Return Nothing
            Return P
        End Function
        Friend ReadOnly Property HasDataToSend As Boolean Implements IScheduleable.HasDataToSend
            Get
                Return _TXQ.Length > 0
            End Get
        End Property
        ''' <summary>
        ''' Always False, so the schedulers treat subchannels purely in round-robin order.
        ''' </summary>
        Friend ReadOnly Property HasTimeDeadline As Boolean Implements IScheduleable.HasTimeDeadline
            Get
                Return False
            End Get
        End Property
        Friend ReadOnly Property MillisecondsToDeadline As Integer Implements IScheduleable.MillisecondsToDeadline
            Get
                Return 0
            End Get
        End Property
    End Class
    Friend Class SubChannelMarkII
        Inherits SubChannel

        Public ReadOnly Port As Integer = 0
        Private UseFlow As Boolean
        Private FlowOn As Boolean
        Private TxInterval As Double
        Private TxTimer As New Stopwatch

        Friend Sub New(Port As Integer, Priority As Integer, RXhandler As ReceivedPacketHandler, Optional Description As String = "")
            MyBase.New(Description, Priority, RXhandler)
            Me.Port = Port
        End Sub

        ''' <summary>
        ''' The base match check runs first, so only packets for this port get here.
        ''' </summary>
        Friend Overrides Function ReceivePacket(P As Packet) As Boolean
            If Not MyBase.ReceivePacket(P) Then Return False
            'Watch for any of our flow control packets to the parent port and handle and enable/disable the flow
            'Note - the parent may handle them separately as well.
            If TypeOf P Is PacketFlowControlMarkII Then
                If DirectCast(P, PacketFlowControlMarkII).Port <> Port Then Return False
                ' FlowOn follows the flag of this port's flow control packets only while UseFlow
                ' is False.
                If Not UseFlow Then FlowOn = DirectCast(P, PacketFlowControlMarkII).FlowOn
            End If
            Return True
        End Function
        Friend Overrides Function WillAcceptPacket(P As Packet) As Boolean
            'Tests to see that the packet matches this channels port
            If TypeOf P Is PacketDataMarkII Then
                If DirectCast(P, PacketDataMarkII).Port <> Port Then Return False
                Return True
            End If
            If TypeOf P Is PacketFlowControlMarkII Then
                If DirectCast(P, PacketFlowControlMarkII).Port <> Port Then Return False
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Only data packets for this port are queued. Flow control packets are never sent through
        ''' a subchannel.
        ''' </summary>
        Friend Overrides Function WillSendPacket(P As Packet) As Boolean
            'Reject if not marked for this port, otherwise for the transmitted buffer
            If Not (TypeOf P Is PacketDataMarkII) Then Return False
            If DirectCast(P, PacketDataMarkII).Port <> Port Then Return False
            Return True
        End Function
    End Class

End Namespace
