' Two framing codecs turn a raw byte stream into packet objects, and packets back into bytes. Each
' Decode walks its input one byte at a time through a receive state machine that an ESC delimiter
' starts. Bytes seen while idle go unchanged to the forwarding codec. Each frame that completes,
' and for the second codec also passes its checksum, goes to the channel's Received. The state
' lasts between Decode calls, so one frame may arrive over several reads, and CheckTimeouts must
' be polled to drop a frame that stalls past the channel's packet timeout. Encode builds the whole
' frame, writes it to the channel and returns its byte count, and EncodedLength gives that count
' without writing.
Option Explicit On
Option Strict On
Imports Obtaza.aiLibrary.Extensions
Imports System.Text

Namespace cyneLin.Channels

    ''' <summary>Decode/Encode raw datablocks into packet objects and reverse</summary>
    Friend Class PacketCodecMarkI
        Inherits Codec

        'Receive state
        Private Enum RxState As Integer
            Idle
            Type
            LengthByte1
            LengthByte2
            Payload
        End Enum
        ''' <summary>
        ''' Receive state lasts between Decode calls, so a frame split across several buffers is
        ''' still put back together.
        ''' </summary>
        Private State As RxState = RxState.Idle
        Private S As New UTF8Encoding
        ''' <summary>
        ''' Started when a frame's ESC byte arrives; CheckTimeouts compares its elapsed time with
        ''' the channel's timeout.
        ''' </summary>
        Private PacketTimer As New Stopwatch
        'Packet components
        Private Type As Byte = 0
        ''' <summary>
        ''' Count of payload bytes stored so far, which is also the next write index into Payload.
        ''' </summary>
        Private PayloadLength As Integer = 0
        Private Payload() As Byte = {}
        ''' <summary>
        ''' Declared size of a binary payload, built from one length byte (type 0) or two length
        ''' bytes, low byte first (type 255).
        ''' </summary>
        Private ExpectedLength As Integer = 0

        'constants
        Friend Const cBinaryDelimiter As Byte = &H1B
        ''' <summary>
        ''' Ends a string-payload frame; any type byte other than 0 or 255 selects that framing.
        ''' </summary>
        Friend Const cEndOfStringDelimtier As Byte = &H3

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Consumes Data(Index) through Data(Index+Count-1); if the channel goes inactive,
        ''' processing stops at the current byte and the state machine stays where it was.
        ''' </summary>
        Public Overrides Sub Decode(Data() As Byte, Index As Integer, Count As Integer)
            'Loop through the data byte by byte
            For i As Integer = Index To Index + Count - 1
                'Test Channel state - if the channel has been shut down then stop.
                If Not _Channel.IsActive Then Exit For
                'Passing through the recieve state machine
                Select Case State
                    ' Only the delimiter opens a frame; every other byte is passed on one at a
                    ' time, so plain traffic keeps flowing between packets.
                    Case RxState.Idle   'idle - not in a packet
                        'Test if ASC = ESC
                        If Data(i) = cBinaryDelimiter Then
                            ' Clearing first means bytes left over from an earlier frame cannot
                            ' leak into this one.
                            Reset()
                            State = RxState.Type
                            'Restart timeout timer
                            PacketTimer.Reset()
                            PacketTimer.Start()
                        Else
                            _ForwardTo.Decode(Data, i, 1)
                        End If
                    ' The byte after ESC picks the framing: 0 is short binary, 255 is long binary,
                    ' and any other value is a string ended by 0x03, with this byte kept as the
                    ' packet's type.
                    Case RxState.Type
                        'Recieve Data Type
                        Type = Data(i)
                        'Decide how to handle length
                        Select Case Type
                            Case 0, 255 '8 or 16 bit length
                                State = RxState.LengthByte1
                            Case Else 'String-delimited payload
                                State = RxState.Payload
                        End Select
                        PayloadLength = 0

                    ' For type 0 this byte is the whole length, 0 to 255; a length of 0 finishes
                    ' the frame at once, because ReDim Payload(-1) gives an empty array.
                    Case RxState.LengthByte1    'First length byte
                        ExpectedLength = Data(i)
                        Select Case Type
                            Case 0 'ESC 0 nn...
                                ReDim Payload(ExpectedLength - 1)
                                If ExpectedLength > 0 Then 'further bytes to read
                                    State = RxState.Payload
                                Else 'frame complete
                                    _Channel.Received(New PacketShortBinary(Payload))
                                    State = RxState.Idle
                                End If
                            Case 255 'ESC 255 nn nn...
                                State = RxState.LengthByte2
                        End Select

                    Case RxState.LengthByte2    'Second length byte
                        ' High byte of the length: length bytes 0x34 then 0x12 give 0x34 +
                        ' 0x12*256 = 4660 payload bytes, and the most is 65535.
                        ExpectedLength += (Convert.ToInt32(Data(i)) * 256)
                        State = RxState.Payload
                        ' Sized exactly to the declared length, so the array can go to the packet
                        ' without trimming.
                        ReDim Payload(ExpectedLength - 1)
                        ' When bytes remain, nothing more is done here; the Payload state collects
                        ' them.
                        If ExpectedLength > 0 Then 'further bytes to read
                        Else 'frame complete
                            _Channel.Received(New PacketLongBinary(Payload))
                            State = RxState.Idle
                        End If

                    Case RxState.Payload    'Payload read
                        Select Case Type
                            Case 0, 255 'Payload recieve for defined-length packets
                                ' Binary bytes go straight into the pre-sized array; once the
                                ' count reaches ExpectedLength, the packet is built and the
                                ' receiver goes back to Idle.
                                Payload(PayloadLength) = Data(i)
                                PayloadLength += 1
                                If PayloadLength >= ExpectedLength Then
                                    Select Case Type
                                        Case 0
                                            _Channel.Received(New PacketShortBinary(Payload))
                                        Case 255
                                            _Channel.Received(New PacketLongBinary(Payload))
                                    End Select
                                    ' ReDim in Reset allocates a new array, so the array just
                                    ' handed to the packet is not written by the next frame.
                                    Reset()
                                End If
                            Case Else   'Payload receive for string-delimited packets
                                ' The terminator closes the string; stored bytes are trimmed to
                                ' PayloadLength and decoded as UTF-8, and the result is an empty
                                ' string when no bytes arrived.
                                If Data(i) = cEndOfStringDelimtier Then 'End of string reached
                                    'Build string portion
                                    Dim payloadString As String = ""
                                    If PayloadLength > 0 Then
                                        ' Trimming drops the spare slots left by the growth step
                                        ' below.
                                        ReDim Preserve Payload(PayloadLength - 1)
                                        payloadString = S.GetString(Payload)
                                    End If
                                    'Add the payloaded data
                                    Dim DataPacket As New PacketDataString(Type, payloadString)
                                    _Channel.Received(DataPacket)
                                    Reset()
                                    State = RxState.Idle
                                Else
                                    'Add data to payload array
                                    PayloadLength += 1
                                    ' Grows the buffer in steps of 11 rather than one byte at a
                                    ' time: from empty, the first byte resizes it to 11 slots, the
                                    ' twelfth byte to 22, and so on.
                                    If Payload.Length < PayloadLength Then ReDim Preserve Payload(Payload.Length + 10)
                                    Payload(PayloadLength - 1) = Data(i)
                                End If
                        End Select
                    ' Reached only if State holds a value outside the enum; the receiver is reset
                    ' before the report so the next byte starts clean.
                    Case Else  'invalid state
                        Me.Reset()
                        _Channel.OnException(New CommunicationException("Invalid packet reciever state detected: Receiver Reset", Nothing, ExceptionSeverity.Critical))
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Returns False only when no frame is in progress; mid-frame it returns True, including on
        ''' the call that times the frame out and resets the receiver.
        ''' </summary>
        Public Overrides Function CheckTimeouts() As Boolean
            If State = RxState.Idle Then Return False
            If PacketTimer.ElapsedMilliseconds > _Channel.PacketTimeoutMs Then
                With _Channel
                    .OnPacketTimeout()
                    .OnException(New CommunicationException("Timeout while receiving packet. Channel reset to ASCII mode", Nothing, ExceptionSeverity.Critical))
                End With
                Me.Reset()
            End If
            Return True
        End Function
        Public Overrides Sub Reset()
            State = RxState.Idle
            Type = 0
            PayloadLength = 0
            ReDim Payload(-1)
            ExpectedLength = -1
        End Sub

        ''' <summary>
        ''' Picks the frame layout from the packet's runtime type; any other Communication writes
        ''' nothing and returns 0.
        ''' </summary>
        Public Overrides Function Encode(C As Communication) As Integer
            'Start with nothing to send
            Dim OutBuf(-1) As Byte
            'what is the type of comms to send
            If TypeOf C Is PacketShortBinary Then 'Standard binary style packet
                With DirectCast(C, PacketShortBinary)
                    ' A ReDim bound of payload+2 gives payload+3 bytes: ESC, 0, length, then the
                    ' payload.
                    ReDim OutBuf(.Payload.Length + 2)   'Esc type length + payload
                    OutBuf(0) = cBinaryDelimiter
                    OutBuf(1) = 0
                    ' Convert.ToByte throws OverflowException above 255; the PacketShortBinary
                    ' constructor already refuses such payloads.
                    OutBuf(2) = Convert.ToByte(.Payload.Length)
                    .Payload.CopyTo(OutBuf, 3)
                End With
            ElseIf TypeOf C Is PacketLongBinary Then 'Extended Binary Packet
                With DirectCast(C, PacketLongBinary)
                    ReDim OutBuf(.Payload.Length + 3)   'Esc type length_lo length_hi + payload
                    OutBuf(0) = cBinaryDelimiter
                    OutBuf(1) = &HFF
                    ' Length is written low byte first, as the decoder reads it: a 300-byte
                    ' payload gives 0x2C and then 0x01.
                    OutBuf(2) = Convert.ToByte(.Payload.Length And &HFF)
                    OutBuf(3) = Convert.ToByte(.Payload.Length >> 8 And &HFF)
                    .Payload.CopyTo(OutBuf, 4)
                End With
            ElseIf TypeOf C Is PacketDataString Then 'String terminated packet
                With DirectCast(C, PacketDataString)
                    ' Room for ESC, the type, the UTF-8 bytes and the closing terminator; UBound
                    ' then points at the terminator slot.
                    ReDim OutBuf(S.GetByteCount(.Payload) + 2)
                    OutBuf(0) = cBinaryDelimiter
                    OutBuf(1) = .Type
                    S.GetBytes(.Payload).CopyTo(OutBuf, 2)
                    OutBuf(UBound(OutBuf)) = cEndOfStringDelimtier
                End With
            Else
                Return 0 'did not encode - invalid type
            End If
            'Finish - send the data to the lower layer
            _Channel.Write(OutBuf)
            'Return amount of data passed
            Return OutBuf.Count

        End Function
        ''' <summary>
        ''' Must agree with the buffer sizes Encode builds: header bytes plus payload, or 0 for
        ''' types Encode does not handle.
        ''' </summary>
        Default Public Overrides ReadOnly Property EncodedLength(C As Communication) As Integer
            Get
                If TypeOf C Is PacketShortBinary Then Return DirectCast(C, PacketShortBinary).Payload.Length + 3
                If TypeOf C Is PacketLongBinary Then Return DirectCast(C, PacketLongBinary).Payload.Length + 4
                If TypeOf C Is PacketDataString Then Return S.GetByteCount(DirectCast(C, PacketDataString).Payload) + 3
                Return 0
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Frames are ESC, type, port, payload and a one-byte checksum that brings the sum of every
    ''' byte after ESC to a multiple of 256.
    ''' </summary>
    Friend Class PacketCodecMarkII
        Inherits Codec

        Private Enum RXState As Integer
            Idle
            Type
            Port
            Payload
            XSum
        End Enum
        Private State As RXState = RXState.Idle
        Private PacketTimer As New Stopwatch
        Private Const cBinaryDelimiter As Byte = 27
        ''' <summary>
        ''' Type 1 carries port data with a 16-bit length prefix; type 2 carries a fixed 4-byte
        ''' flow-control payload.
        ''' </summary>
        Private Enum PacketType As Byte
            Data = 1
            FlowControl = 2
        End Enum
        Private Payload() As Byte = {}
        Private Type As Byte = 0
        Private Port As Byte = 0
        Private PayloadLength As Integer = 0
        Private ExpectedLength As Integer = -1
        ''' <summary>
        ''' Running sum from the type byte on; a good frame leaves its low byte at zero once the
        ''' checksum byte is added.
        ''' </summary>
        Private XSum As Integer = 0

        Public Overrides Sub Decode(Data() As Byte, Index As Integer, Count As Integer)
            'Loop through the data byte by byte
            For i As Integer = Index To Index + Count - 1
                'Test Channel state - if the channel has been shut down then stop.
                If Not _Channel.IsActive Then Exit For
                'Passing through the recieve state machine
                Select Case State
                    Case RXState.Idle   'idle - not in a packet
                        If Data(i) <> cBinaryDelimiter Then
                            _ForwardTo.Decode(Data, i, 1)
                        Else
                            Me.Reset()
                            State = RXState.Type
                            'Restart timeout timer
                            PacketTimer.Reset()
                            PacketTimer.Start()
                        End If
                    Case RXState.Type
                        'Handle packet type
                        Type = Data(i)
                        ' The sum starts at the type byte, so ESC is never counted;
                        ' CalculateCheckSum skips index 0 in the same way.
                        XSum = Data(i)
                        Select Case Type
                            Case PacketType.Data       'Data packet - acknowledge & control packets will be handled elsewhere
                                State = RXState.Port
                                ' Data frames first collect two length bytes in this 2-slot
                                ' buffer; an ExpectedLength of -1 marks the length as not yet
                                ' known.
                                ReDim Payload(1)
                                PayloadLength = 0
                                ExpectedLength = -1
                            Case PacketType.FlowControl
                                State = RXState.Port
                                ' A flow-control payload is always 4 bytes, so its length is fixed
                                ' here.
                                ReDim Payload(3)
                                PayloadLength = 0
                                ExpectedLength = 4
                            ' The frame is reported and dropped, and later bytes count as idle
                            ' traffic until the next ESC.
                            Case Else
                                _Channel.OnException(New CommunicationException("Unable to decode unknown packet type " & Type & ": Decoder reset ", Nothing, ExceptionSeverity.Critical))
                                Me.Reset()
                        End Select
                    Case RXState.Port
                        Port = Data(i)
                        State = RXState.Payload
                        ' The port byte counts toward the checksum like every other byte after
                        ' ESC.
                        XSum += Data(i)
                    Case RXState.Payload
                        XSum += Data(i)
                        Select Case Type
                            Case PacketType.Data
                                If ExpectedLength < 0 Then 'handle variable length packets
                                    Payload(PayloadLength) = Data(i)
                                    PayloadLength += 1
                                    ' Low byte first: length bytes 5 and 1 give 1*256 + 5 = 261
                                    ' payload bytes.
                                    If PayloadLength = 2 Then 'Length test
                                        'Get the length
                                        ExpectedLength = (Payload(1) * 256) + Payload(0)
                                        ' A negative length is refused and the frame is discarded.
                                        If ExpectedLength < 0 Then 'invalid length test
                                            _Channel.OnException(New CommunicationException("Invalid type 1 packet length " & ExpectedLength & " detected: Receiver reset", Nothing, ExceptionSeverity.Critical))
                                            Me.Reset()
                                            State = RXState.Idle
                                        Else
                                            'Length is valid - setup read for variable length 
                                            If ExpectedLength > 0 Then ReDim Payload(ExpectedLength - 1) Else ReDim Payload(-1)
                                            ' The buffer now holds only the data, without the
                                            ' length bytes, and counting starts again; a zero
                                            ' length goes straight to the checksum byte.
                                            PayloadLength = 0
                                            If PayloadLength >= ExpectedLength Then State = RXState.XSum
                                        End If
                                    End If
                                Else 'handle fixed length packets
                                    If PayloadLength < ExpectedLength Then
                                        Payload(PayloadLength) = Data(i)
                                        PayloadLength += 1
                                        If PayloadLength >= ExpectedLength Then State = RXState.XSum
                                    End If
                                End If
                            Case PacketType.FlowControl 'Handle fixed length payload
                                Payload(PayloadLength) = Data(i)
                                PayloadLength += 1
                                If PayloadLength >= ExpectedLength Then State = RXState.XSum
                        End Select

                    ' A nonzero low byte means a corrupt frame: the failure is reported and no
                    ' packet is delivered, and in both cases the receiver resets.
                    Case RXState.XSum   'wait for the check sum to complete
                        XSum += Data(i)
                        If (XSum And &HFF) <> 0 Then
                            With _Channel
                                .OnChecksumFailure()
                                .OnException(New CommunicationException("Checksum failure on packet", Nothing, ExceptionSeverity.Critical))
                            End With
                        Else
                            Select Case Type
                                Case PacketType.Data
                                    _Channel.Received(New PacketDataMarkII(Payload, Port))
                                Case PacketType.FlowControl
                                    ' Flow is on when bit 0 of the first payload byte is set.
                                    _Channel.Received(New PacketFlowControlMarkII(Port, Not ((Payload(0) And 1) = 0)))
                            End Select
                        End If
                        Me.Reset()
                    Case Else  'invalid state
                        Me.Reset()
                        _Channel.OnException(New CommunicationException("Invalid packet reciever state detected: Receiver Reset", Nothing, ExceptionSeverity.Critical))
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Same contract as the first codec: False when idle, otherwise True, and a stalled frame
        ''' is reported and dropped.
        ''' </summary>
        Public Overrides Function CheckTimeouts() As Boolean
            If State = RXState.Idle Then Return False
            If PacketTimer.ElapsedMilliseconds > _Channel.PacketTimeoutMs Then
                With _Channel
                    .OnPacketTimeout()
                    .OnException(New CommunicationException("Timeout while receiving packet. Channel reset to ASCII mode", Nothing, ExceptionSeverity.Critical))
                End With
                Me.Reset()
            End If
            Return True
        End Function
        Public Overrides Sub Reset()
            State = RXState.Idle
            Type = 0
            Port = 0
            PayloadLength = 0
            ReDim Payload(-1)
            ExpectedLength = -1
            XSum = 0
        End Sub

        ''' <summary>
        ''' Writes the last byte so that bytes 1 to the end sum to 0 mod 256; this needs the last
        ''' slot to be 0 while summing, which a new ReDim gives. Example: type 1, port 2, length 3,
        ''' 0 and payload 10, 20, 30 sum to 66, so the checksum is 190, and 66 + 190 = 256.
        ''' </summary>
        Private Sub CalculateCheckSum(ByRef data() As Byte)
            Dim sum As Integer = 0
            For i As Integer = 1 To data.Count - 1
                sum += data(i)
            Next
            data(data.Count - 1) = Convert.ToByte((256 - sum) And 255)
        End Sub

        Public Overrides Function Encode(C As Communication) As Integer
            'Reset the output buffer
            Dim OutBuf(-1) As Byte
            'Create data packet type
            If TypeOf C Is PacketDataMarkII Then
                With DirectCast(C, PacketDataMarkII)
                    ' ESC, type, port, two length bytes with the low byte first, the payload, then
                    ' the checksum: payload+6 bytes.
                    ReDim OutBuf(.Payload.Length + 5)
                    OutBuf(0) = cBinaryDelimiter
                    OutBuf(1) = PacketType.Data
                    OutBuf(2) = .Port
                    OutBuf(3) = Convert.ToByte(.Payload.Length And 255)
                    OutBuf(4) = Convert.ToByte((.Payload.Length >> 8) And 255)
                    .Payload.CopyTo(OutBuf, 5)
                    CalculateCheckSum(OutBuf)
                End With
            ElseIf TypeOf C Is PacketFlowControlMarkII Then
                With DirectCast(C, PacketFlowControlMarkII)
                    ' Eight bytes: ESC, type, port, flow byte, three zero padding bytes and the
                    ' checksum, giving the 4-byte payload the decoder expects.
                    ReDim OutBuf(7)
                    OutBuf(0) = cBinaryDelimiter
                    OutBuf(1) = PacketType.FlowControl
                    OutBuf(2) = .Port
                    If .FlowOn Then OutBuf(3) = 1 Else OutBuf(3) = 0
                    OutBuf(4) = 0 : OutBuf(5) = 0 : OutBuf(6) = 0
                    CalculateCheckSum(OutBuf)
                End With
            ElseIf TypeOf C Is PacketShutUp Then
                With DirectCast(C, PacketShutUp)
                    ' Four bytes with no checksum: ESC followed by three zeros.
                    ReDim OutBuf(3)
                    OutBuf(0) = cBinaryDelimiter
                    OutBuf(1) = 0 : OutBuf(2) = 0 : OutBuf(3) = 0
                End With
            Else
                Return 0 'did not encode - invalid type
            End If
            'Send the data
            _Channel.Write(OutBuf)
            Return OutBuf.Count
        End Function


        Default Public Overrides ReadOnly Property EncodedLength(C As Communication) As Integer
            Get
                If TypeOf C Is PacketDataMarkII Then Return DirectCast(C, PacketDataMarkII).Payload.Length + 6
                If TypeOf C Is PacketFlowControlMarkII Then Return 8
                If TypeOf C Is PacketShutUp Then Return 4
                Return 0
            End Get
        End Property
    End Class

End Namespace
