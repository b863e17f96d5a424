Imports Aux = Obtaza.aiLibrary

Namespace cyneLin

''' <summary>
''' Abstract parent class for all physical layer communications media.
''' </summary>
Friend MustInherit Class CommunicationMedium

    '''<summary>
    '''General health/status monitorings required by all CommunicationMedium derived classes. This allows
    ''' concrete classes to modify the status monitoring object while remaining within access level.
    '''</summary>
    Private Class CommunicationMediumStatistics
        Implements IStatistics

        ''' <summary>
        ''' The counters can be changed only inside this nested class. Outside code reaches them
        ''' through IStatistics as the read-only Counter type.
        ''' </summary>
        Private _TXBytes As New Aux.MutableSaturatingUpCounter("bytes")
        Private _RXBytes As New Aux.MutableSaturatingUpCounter("bytes")

        ''' <summary>
        ''' Each rate monitor is built on the matching counter, so it follows the same bytes that
        ''' Bytes_Sent and Bytes_Received report.
        ''' </summary>
        Private _Transmit_Data_Rate As New Aux.MutableRateMonitor(_TXBytes, 1.0)
        Private _Received_Data_Rate As New Aux.MutableRateMonitor(_RXBytes, 1.0)

        Public ReadOnly Property Bytes_Sent() As Aux.Counter Implements IStatistics.Bytes_Sent
            Get
                Return _TXBytes
            End Get
        End Property
        Public ReadOnly Property Bytes_Received() As Aux.Counter Implements IStatistics.Bytes_Received
            Get
                Return _RXBytes
            End Get
        End Property
        Public ReadOnly Property Transmit_Data_Rate() As Aux.RateMonitor Implements IStatistics.Transmit_Data_Rate
            Get
                Return _Transmit_Data_Rate
            End Get
        End Property
        Public ReadOnly Property Receive_Data_Rate() As Aux.RateMonitor Implements IStatistics.Receive_Data_Rate
            Get
                Return _Received_Data_Rate
            End Get
        End Property

        ''' <summary>
        ''' Only the byte counters are reset here. Open calls this, so the counts start over on each
        ''' connection.
        ''' </summary>
        Public Sub Reset()
            _TXBytes.Reset()
            _RXBytes.Reset()
        End Sub

        Public Sub ReadBytes(ByVal N As Integer)
            _RXBytes.Add(N)
        End Sub
        Public Sub WroteBytes(ByVal N As Integer)
            _TXBytes.Add(N)
        End Sub

    End Class

    ''' <summary>
    ''' The type is private, so only this class can call Reset, ReadBytes and WroteBytes. Counts
    ''' therefore change only through Open, Write and Read.
    ''' </summary>
    Private _Statistics As CommunicationMediumStatistics = New CommunicationMediumStatistics

    ''' <summary>
    ''' Standard interface to query the communication medium's health
    ''' </summary>
    Public Interface IStatistics
        ReadOnly Property Bytes_Sent() As Aux.Counter
        ReadOnly Property Bytes_Received() As Aux.Counter
        ReadOnly Property Transmit_Data_Rate() As Aux.RateMonitor
        ReadOnly Property Receive_Data_Rate() As Aux.RateMonitor
    End Interface

    ''' <summary>
    ''' Returns an object to represent the communication medium's health/statistics
    ''' </summary>
    Public ReadOnly Property Statistics() As IStatistics
        Get
            Return _Statistics
        End Get
    End Property

    ''' <summary>
    ''' Returns which specific mediums are available for communications
    ''' </summary>
    Public Shared Function AvailableMediums() As List(Of CommunicationMediumDescriptor)
        ' USB mediums come first, then COM ports. An empty list means neither kind was found.
        Dim Mediums As New List(Of CommunicationMediumDescriptor)
        Mediums.AddRange(USB.AvailableMediums.ToArray)
        Mediums.AddRange(ComPort.AvailableMediums.ToArray)
        Return Mediums
    End Function

    ''' <summary>
    ''' Connects to the passed medium.
    ''' </summary>
    ''' <param name="Medium">Medium to connect to.</param>
    ''' <returns>CommunicationMedium instance if connection successful.</returns>
    ''' <exception cref="CommunicationException">Thrown if an error occurs during connection.</exception>
    Public Shared Function Connect(ByVal Medium As CommunicationMediumDescriptor) As CommunicationMedium
        ' The runtime type of the descriptor picks the concrete medium. Any other descriptor type
        ' ends in a Critical CommunicationException.
        Dim C As ComPortDescriptor = TryCast(Medium, ComPortDescriptor)
        If C IsNot Nothing Then Return ComPort.Connect(C)
        Dim U As USBDescriptor = TryCast(Medium, USBDescriptor)
        If U IsNot Nothing Then Return USB.Connect(U)

        Throw New CommunicationException( _
                "Cannot open unknown communication medium " & _
                Medium.Summary(CommunicationMediumDescriptor.SummaryType.Verbose), _
                Nothing, _
                ExceptionSeverity.Critical _
            )
    End Function

    ''' <summary>
    ''' May be overridden by the derived class to supply the functionality required by Connect(...) 
    ''' </summary>
    Protected Overridable Sub Open(ByVal Medium As CommunicationMediumDescriptor)
        _Statistics.Reset()
    End Sub

    ''' <summary>
    ''' Writes data to the medium.
    ''' </summary>
    ''' <param name="Data">The data to send.</param>
    ''' <param name="Index">Start at this index in Data</param>
    ''' <param name="Count">Size of package to send</param>
    ''' <returns>Number of bytes actually sent.</returns>
    Public Function Write(ByVal Data() As Byte, ByVal Index As Integer, ByVal Count As Integer) As Integer
        ' Statistics count the bytes that _Write reports as sent, not Count. A short write adds
        ' only what actually went out.
        Dim BytesWrote As Integer = _Write(Data, Index, Count)
        _Statistics.WroteBytes(BytesWrote)
        Return BytesWrote
    End Function

    ''' <summary>
    ''' Concrete implementations must supply their version of this function
    ''' </summary>
    ''' <param name="Data">The data to be sent.</param>
    ''' <param name="Index">The starting location to send from in Data.</param>
    ''' <param name="Count">The number of bytes to send from Data.</param>
    ''' <returns>The actual number of bytes sent.</returns>
    Protected MustOverride Function _Write(ByVal Data() As Byte, ByVal Index As Integer, ByVal Count As Integer) As Integer

    ''' <summary>
    ''' Returns the number of bytes that are available to be read.
    ''' </summary>
    Public MustOverride ReadOnly Property BytesAvailableToRead() As Integer

    ''' <summary>
    ''' Reads up to MaxBytes from the medium.
    ''' </summary>
    ''' <param name="Data">ByRef byte array that supllies the available bytes</param>
    ''' <returns>The number of bytes read; Data() contains the bytes.</returns>
    Public Function Read(ByRef Data() As Byte) As Integer
        ' The size comes from the bytes queued at this moment. If none are queued, Data is left as
        ' it was and 0 is returned.
        Return Read(Data, BytesAvailableToRead)
    End Function

    ''' <summary>
    ''' Concrete implementations must supply their version of this function
    ''' </summary>
    ''' <param name="Data">ByRef byte array to hold the available byte(s)</param>
    ''' <param name="Count">Max number of bytes to read</param>
    ''' <returns>The actual number of bytes read or 0 on error</returns>
    Protected MustOverride Function _Read(ByRef Data() As Byte, ByVal Count As Integer) As Integer

    ''' <summary>
    ''' Reads up to Count bytes from the medium into Data().
    ''' </summary>
    ''' <param name="Count">Maximum number of bytes to read.</param>
    ''' <returns>The number of bytes read.</returns>
    Private Function Read(ByRef Data() As Byte, ByVal Count As Integer) As Integer
        ' Returning before ReDim keeps the caller's array when there is nothing to read.
        If Count <= 0 Then Return 0
        ' Data is resized to exactly Count and its earlier contents are dropped. _Read may fill
        ' fewer bytes, so callers must use the returned count rather than Data.Length.
        ReDim Data(Count - 1)
        Dim Received As Integer = _Read(Data, Count)
        _Statistics.ReadBytes(Received)
        Return Received
    End Function

    ''' <summary>
    ''' Same as Read(Data()) but returns Data() as a string.
    ''' </summary>
    ''' <returns>String of available data.</returns>
    Public Function Read() As String
        ' Starting with an empty array makes a read of nothing return "".
        Dim Data() As Byte = {}
        Dim Received As Integer = Read(Data)
        If Received <= 0 Then Return ""
        ' ASCIIEncoding turns bytes above 127 into "?", so binary data should go through
        ' Read(Data) instead.
        Return _ASCII.GetString(Data, 0, Received)
    End Function

    ''' <summary>
    ''' Concrete implementations must supply their version of this function.
    ''' </summary>
    ''' <param name="TX">TRUE if and only if output buffer is to be flushed.</param>
    ''' <param name="RX">TRUE if and only if input buffer is to be flushed.</param>
    Public MustOverride Sub Flush(ByVal TX As Boolean, ByVal RX As Boolean)

    ''' <summary>
    ''' Discoverable replacement for GetType().ToString()
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Descriptor is Nothing until a concrete class sets it, for example before a successful
        ' Open. The type name is used in that case.
        If Descriptor IsNot Nothing Then Return Descriptor.Summary(CommunicationMediumDescriptor.SummaryType.Verbose)
        Return MyBase.ToString()
    End Function
    Private _ASCII As New System.Text.ASCIIEncoding

    ''' <summary>
    ''' Concrete implementations must supply their version of this function.
    ''' </summary>
    Public MustOverride ReadOnly Property IsOpen() As Boolean

    ''' <summary>
    ''' Concreate implementations must supply their version of this function.
    ''' </summary>
    Public MustOverride Sub Close()

    ''' <summary>
    ''' Concrete implementations must supply their version of this function.
    ''' </summary>
    Public MustOverride ReadOnly Property Descriptor() As CommunicationMediumDescriptor

End Class

End Namespace
