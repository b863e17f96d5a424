Option Explicit On
Option Strict On
Imports Obtaza.aiLibrary.Extensions
Namespace cyneLin.Channels

    ''' <summary>Base class for a single data transmisiion over a channel</summary>
    Friend MustInherit Class Communication
        ''' <summary>Set of bits that define attributes of a communication</summary>
        Public Enum AttributeFlags As Integer
            None = 0
            Polling = 1
        End Enum
        ''' <summary>Direction a communication was passed over the transmission medium</summary>
        Public Enum TransmissionDirection As Integer
            None = 0
            Sent = 1
            Received = 2
        End Enum
        'Tracking information
        Protected _TraceName As String = ""
        Friend Attributes As AttributeFlags = AttributeFlags.None
        ''' <summary>
        ''' Captured when the object is constructed, so this is the thread that created the
        ''' communication, not the one that later sends it.
        ''' </summary>
        Public ReadOnly CreatedOnThread As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Private _Direction As TransmissionDirection = TransmissionDirection.None
        Private _TimeOnWire As DateTime
        Private _EncodedLength As Integer = 0

        ''' <summary>Transmission information</summary>
        Friend Sub MarkTransmission(WhichDirection As TransmissionDirection, EncodedLength As Integer)
            _Direction = WhichDirection
            _TimeOnWire = DateTime.Now
            _EncodedLength = EncodedLength
        End Sub
        Friend ReadOnly Property Direction As TransmissionDirection
            Get
                Return _Direction
            End Get
        End Property
        Friend ReadOnly Property TimeOnWire As DateTime
            Get
                Return _TimeOnWire
            End Get
        End Property
        Public ReadOnly Property EncodedLength As Integer
            Get
                Return _EncodedLength
            End Get
        End Property
        Friend Overridable Property TraceName As String
            Get
                ' An empty trace name falls back to ToString, so a derived class only needs to
                ' override ToString to get a useful default name.
                If _TraceName.Length > 0 Then Return _TraceName Else Return ToString()
            End Get
            Set(value As String)
                _TraceName = value
            End Set
        End Property
    End Class

#Region "Data Blocks"

    ''' <summary>Representation of any byte or bytes sent to the device. Not to be sent with any other communications</summary>
    Friend Class DataBlock
        Inherits Communication

        Private _Data() As Byte = {}

        ''' <summary>
        ''' Copies Length bytes starting at Index into a private array. A Length of zero or less
        ''' leaves the block empty.
        ''' </summary>
        Friend Sub New(Data() As Byte, Index As Integer, Length As Integer, Direction As TransmissionDirection)
            If Length > 0 Then
                ReDim _Data(Length - 1)
                Array.Copy(Data, Index, _Data, 0, Length)
            End If
            MarkTransmission(Direction, _Data.Length)
        End Sub
        Friend Overrides Property TraceName As String
            Get
                ' Always returns the data as hex text (for example bytes 1B 00 03 give
                ' "1B-00-03"), or "" for an empty block. A name stored through the setter is not
                ' returned here.
                If _Data Is Nothing Then Return "" Else Return BitConverter.ToString(_Data, 0, _Data.Length)
            End Get
            Set(value As String)
                MyBase.TraceName = value
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return "Data block"
        End Function
    End Class
#End Region

#Region "Packets"
    ''' <summary>A communication that is encapsulated within a packet code</summary>
    Friend MustInherit Class Packet
        Inherits Communication
    End Class

    ''' <summary>A simple base class for flow control communications</summary>
    Friend MustInherit Class FlowControlPacket
        Inherits Packet
    End Class

    ''' <summary>A simple base class for data communications</summary>
    Friend MustInherit Class DataPacket
        Inherits Packet
    End Class

    ''' <summary>A data packet carrying a type byte</summary>
    Friend MustInherit Class PacketMarkI
        Inherits DataPacket

        Public ReadOnly Type As Byte = 0

        Friend Sub New(Type As Byte)
            Me.Type = Type
        End Sub
    End Class

    ''' <summary>A packet whose payload is a delimited string</summary>
    Friend Class PacketDataString
        Inherits PacketMarkI

        Public ReadOnly Payload As String = ""

        Friend Sub New(Type As Byte, Payload As String)
            MyBase.New(Type)
            Me.Payload = Payload
        End Sub
    End Class

    ''' <summary>A packet whose payload is a block of bytes with a defined length</summary>
    Friend MustInherit Class PacketBinary
        Inherits PacketMarkI

        Public ReadOnly Payload() As Byte = {}

        ''' <summary>
        ''' Only types 0 and 255 are binary. The codec reads type 0 with a one-byte length and type
        ''' 255 with a two-byte length; any other type byte is a string packet.
        ''' </summary>
        Protected Sub New(Type As Byte, Payload() As Byte)
            MyBase.New(Type)
            Select Case Type
                Case 0, 255
                    Me.Payload = Payload
                Case Else
                    Throw New ArgumentException("Binary packets must be type 0 or 255; not " & Type)
            End Select
        End Sub
    End Class

    ''' <summary>A binary packet with an 8 bit length</summary>
    Friend Class PacketShortBinary
        Inherits PacketBinary

        Friend Sub New(Payload() As Byte)
            MyBase.New(0, Payload)
            ' The length goes into a single byte on the wire, so 255 is the largest payload this
            ' packet can carry.
            If Payload.Length > 255 Then Throw New ArgumentException("Cannot create packet: Payload length " & Payload.Length & " exceeds maximum for this packet type (255)")
        End Sub
    End Class
#End Region

End Namespace
