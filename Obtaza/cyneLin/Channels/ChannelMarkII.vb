' Extends Channel with port-keyed subchannels and a one-shot shut-up packet. CreateSubChannel
' either returns the subchannel already registered for a port or adds a new one to both the list
' and the PriorityGroupScheduler used for transmission. Outgoing packets go to the first
' subchannel willing to send them, or else to the base channel. Incoming packets are offered to
' every interested subchannel, and flow-control packets stop there. ShutUp only sets a flag, and
' the PacketShutUp goes out at the next transmit request while the channel is active.
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports Obtaza.aiLibrary

Namespace cyneLin.Channels


    Friend Class ChannelMarkII
        Inherits Channel

        Private _SubChannels As New List(Of SubChannelMarkII)
        ''' <summary>
        ''' Read-only view over _SubChannels, so subchannels created later also appear in it.
        ''' </summary>
        Public ReadOnly SubChannels As ReadOnlyCollection(Of SubChannelMarkII)
        Friend Sub New(ByVal ExceptionHandler As ChannelExceptionDelegate)
            MyBase.New(ExceptionHandler)

            MyBase.AddDecoder(New PacketCodecMarkII)
            _TXSheduler = New PriorityGroupScheduler
            SubChannels = New ReadOnlyCollection(Of SubChannelMarkII)(_SubChannels)

        End Sub

        ''' <summary>
        ''' Port is the identity key: for a port that already exists, the Priority, Description and
        ''' RXHandler passed here are ignored and the existing subchannel is returned unchanged.
        ''' </summary>
        Public Overloads Function CreateSubChannel(ByVal Port As Integer, Optional ByVal Priority As Integer = 0, Optional ByVal Description As String = "", Optional ByVal RXHandler As ReceivedPacketHandler = Nothing) As SubChannelMarkII
            ' Dont duplicate channels
            With _SubChannels
                For i As Integer = 0 To .Count - 1
                    Dim Existing As SubChannelMarkII = .Item(i)
                    If Existing IsNot Nothing AndAlso Existing.Port = Port Then Return Existing
                Next
            End With

            Dim Result As New SubChannelMarkII(Port, Priority, RXHandler, Description)
            _SubChannels.Add(Result)
            ' Registering with the scheduler is what lets this subchannel's traffic be picked up
            ' for transmission.
            _TXSheduler.Add(Result)

            Return Result
        End Function

        Public Overrides Function Send(ByVal C As Communication) As Boolean
            Dim P As Packet = TryCast(C, Packet)
            If P IsNot Nothing Then

                For Each SC As SubChannel In _SubChannels
                    ' The first willing subchannel, in creation order, takes the packet, and its
                    ' result is returned; the base channel never sees it.
                    If SC.WillSendPacket(P) Then Return SC.Send(P)
                Next
            End If

            Return MyBase.Send(C)
        End Function

        Protected Friend Overrides Sub Receive(ByVal RX As Communication)
            ' Send the packet to all subchannels at this level that are interrested
            ' then recieve it at our level
            Dim P As Packet = TryCast(RX, Packet)
            If P IsNot Nothing Then
                For Each SC As SubChannel In _SubChannels
                    ' Every interested subchannel gets the packet, not just the first.
                    If SC.WillAcceptPacket(P) Then SC.ReceivePacket(P)
                Next

                Dim FC As FlowControlPacket = TryCast(P, FlowControlPacket)
                ' Flow-control packets are consumed here and do not reach the base Receive.
                If FC IsNot Nothing Then Return
            End If

            MyBase.Receive(RX)
        End Sub

        Private _ShutUpSent As Boolean = False
        Private _NeedToSendShutup As Boolean = False
        Public ReadOnly Property HasShutupBeenSent() As Boolean
            Get
                Return _ShutUpSent
            End Get
        End Property

        Public Sub ShutUp()
            _NeedToSendShutup = True
        End Sub

        Protected Overrides Function GetNextTransmitEllement() As Communication
            ' There has been a lot of traffic confusion so the geo has been given control
            ' in the absense of this kind of control, the confusion usually results in
            ' errors

            If Not IsActive Then Return Nothing

            ' Clearing the flag before returning means several ShutUp calls made between transmit
            ' requests still produce a single PacketShutUp.
            If _NeedToSendShutup Then
                _NeedToSendShutup = False
                _ShutUpSent = True
                Return New PacketShutUp
            End If
            Return MyBase.GetNextTransmitEllement()
        End Function

    End Class

End Namespace
