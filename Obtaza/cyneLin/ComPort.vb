' Wraps a Win32 serial-port handle opened through kernel32 calls. It gives the CommunicationMedium
' base its byte reads and writes, flushing and open/close, plus control of the RTS, DTR and break
' lines and a live CTS reading. Instances come only from the shared Connect, which runs Open. Open
' gets an exclusive handle, sizes and purges the driver queues, sets 1000 ms timeouts, raises RTS
' and DTR, and then applies the descriptor's baud, parity, data and stop bits through
' ChangeSettings. Checked Win32 calls that fail with a nonzero last error go through
' ThrowLastDLLError, and Open closes the handle again if any step throws. The state of _File
' decides IsOpen, and most operations check it first and quietly return 0 or False while closed.
Imports Microsoft.Win32.SafeHandles.SafeFileHandle
Imports System.IO
Imports System.Runtime.InteropServices

Namespace cyneLin

''' <summary>
''' Defines the physical layer for a serial (RS232) port.
''' </summary>
Friend Class ComPort
    Inherits CommunicationMedium

    ''' <summary>
    ''' Port name and line settings in effect; ChangeSettings swaps in a new instance whenever
    ''' settings change, and Descriptor returns it.
    ''' </summary>
    Private _Descriptor As ComPortDescriptor = Nothing
    ''' <summary>
    ''' Win32 handle to the port; Nothing, invalid or closed all count as not open, as IsOpen
    ''' checks, and Open's failure path and Close reset it to Nothing.
    ''' </summary>
    Private _File As Microsoft.Win32.SafeHandles.SafeFileHandle = Nothing
    ''' <summary>
    ''' Last state requested for the break condition; this field and _RTS and _DTR below are caches,
    ''' because the lines are only written through EscapeCommFunction and never read back.
    ''' </summary>
    Private _Break As Boolean = False
    Private _RTS As Boolean = False
    Private _DTR As Boolean = False

#Region "Win32 API Bindings"

    ''' <summary>
    ''' Creation-disposition codes for CreateFile; Open passes only OPEN_EXISTING, since a serial
    ''' device can only be opened, not created.
    ''' </summary>
    Private Enum _CreationDisposition As Integer
        OPEN_EXISTING = 3
        CREATE_ALWAYS = 2
        CREATE_NEW = 1
        TRUNCATE_EXISTING = 5
    End Enum

    ''' <summary>
    ''' GENERIC_READ's high bit makes it a negative Integer, which still marshals as the same 32-bit
    ''' pattern the native call expects.
    ''' </summary>
    Private Enum _DesiredAccess As Integer
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
    End Enum

    ''' <summary>
    ''' One enum serves both the share-mode and the flags-and-attributes parameters of CreateFile;
    ''' Open passes 0 for sharing and FILE_ATTRIBUTE_NORMAL without FILE_FLAG_OVERLAPPED, so I/O is
    ''' synchronous, matching the IntPtr.Zero overlapped argument in ReadFile and WriteFile.
    ''' </summary>
    Private Enum _FileFlags As Integer
        FILE_FLAG_OVERLAPPED = &H40000000
        FILE_SHARE_READ = &H1
        FILE_SHARE_WRITE = &H2
        FILE_ATTRIBUTE_NORMAL = &H80
    End Enum

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function CreateFile(ByVal lpFileName As String, _
                                       ByVal dwDesiredAccess As _DesiredAccess, _
                                       ByVal dwShareMode As _FileFlags, _
                                       ByVal lpSecurityAttributes As UInt32, _
                                       ByVal dwCreationDisposition As _CreationDisposition, _
                                       ByVal dwFlagsAndAttributes As _FileFlags, _
                                       ByVal hTemplateFile As Int32) As Microsoft.Win32.SafeHandles.SafeFileHandle

    End Function

    ''' <summary>
    ''' SetupComm only recommends queue sizes to the driver; Open asks for 1024 bytes in each
    ''' direction.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function SetupComm(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                      ByVal dwInQueue As Int32, _
                                      ByVal dwOutQueue As Int32) As Int32
        '  Returns non-zero value if successful.
    End Function


    ''' <summary>
    ''' Flags combine with Or; Flush builds the combination from its TX and RX arguments.
    ''' </summary>
    Private Enum PURGE_FLAGS As Integer
        NONE = 0
        PURGE_TXABORT = &H1
        PURGE_RXABORT = &H2
        PURGE_TXCLEAR = &H4
        PURGE_RXCLEAR = &H8
    End Enum

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function PurgeComm(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                  ByVal dwFlags As PURGE_FLAGS) As Int32

    End Function

    ''' <summary>
    ''' Times are in milliseconds; a value of -1 stands for all bits set (MAXDWORD) in the native
    ''' unsigned field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto, Pack:=8)> _
    Private Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Int32
        Dim ReadTotalTimeoutMultiplier As Int32
        Dim ReadTotalTimeoutConstant As Int32
        Dim WriteTotalTimeoutMultiplier As Int32
        Dim WriteTotalTimeoutConstant As Int32
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function SetCommTimeouts(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                            ByRef lpCommTimeouts As COMMTIMEOUTS) As Int32

    End Function

    ''' <summary>
    ''' Native DCB layout; the single fBitFields integer carries all the one-bit flags such as flow
    ''' control, which ChangeSettings leaves as GetCommState read them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto, Pack:=8)> _
    Private Structure DCB
        Dim DCBlength As Int32
        Dim BaudRate As Int32
        Dim fBitFields As Int32
        Dim wReserved As Int16
        Dim XonLim As Int16
        Dim XoffLim As Int16
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Int32
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function GetCommState(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                         ByRef lpDCB As DCB) As Int32

    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function BuildCommDCB(ByVal lpDef As String, _
                                         ByRef lpDCB As DCB) As Int32

    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function SetCommState(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                         ByRef lpDCB As DCB) As Int32

    End Function

    ''' <summary>
    ''' Function codes for EscapeCommFunction; each Set/Clear pair drives one of the RTS, DTR or
    ''' break lines.
    ''' </summary>
    Private Enum ComEscapeFunction As Integer
        Clear_Break = 9
        Clear_DTR = 6
        Clear_RTS = 4
        Set_Break = 8
        Set_DTR = 5
        Set_RTS = 3
    End Enum

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function EscapeCommFunction(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                               ByVal nFunc As ComEscapeFunction) As Int32

    End Function

    ''' <summary>
    ''' FORMAT_MESSAGE_FROM_SYSTEM makes FormatMessage look the error code up in the system message
    ''' table.
    ''' </summary>
    Private Enum FORMAT_FLAGS As Integer
        FORMAT_MESSAGE_FROM_SYSTEM = &H1000
    End Enum

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function FormatMessage( _
            ByVal dwFlags As FORMAT_FLAGS, _
            ByVal lpSource As Int32, _
            ByVal dwMessageId As Int32, _
            ByVal dwLanguageId As Int32, _
            ByVal lpBuffer As String, _
            ByVal nSize As Int32, _
            ByVal Arguments As Int32 _
            ) As Int32

    End Function

    ''' <summary>
    ''' Error bits that ClearCommError reports and clears.
    ''' </summary>
    Private Enum COMErrors As Integer
        CE_BREAK = &H10
        CE_FRAME = &H8
        CE_OVERRUN = &H2
        CE_RXOVER = &H1
        CE_RXPARITY = &H4
    End Enum

    ''' <summary>
    ''' cbInQue counts bytes received but not yet read, and cbOutQue counts bytes still waiting to
    ''' be sent; ReadData and BytesAvailableToRead rely on cbInQue.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto, Pack:=8)> _
    Private Structure COMSTAT
        Dim fBitFields As Int32
        Dim cbInQue As Int32
        Dim cbOutQue As Int32
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function ClearCommError(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                           ByRef lpErrors As COMErrors, _
                                           ByRef lpStat As COMSTAT) As Int32

    End Function

    ''' <summary>
    ''' Bits of the status word from GetCommModemStatus; GetStatus masks each one out.
    ''' </summary>
    Private Enum MODEM_STATUS As Integer
        ' Modem Status Flags
        MS_CTS_ON = &H10
        MS_DSR_ON = &H20
        MS_RING_ON = &H40
        MS_RLSD_ON = &H80
    End Enum

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function GetCommModemStatus(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                               ByRef Status As MODEM_STATUS) As Int32

    End Function

    ''' <summary>
    ''' lpBuffer is a ByRef Byte, so callers pass the first array element to fill and native code
    ''' receives that element's address.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function ReadFile(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                     ByRef lpBuffer As Byte, _
                                     ByVal nNumberOfBytesToRead As Int32, _
                                     ByRef lpNumberOfBytesRead As Int32, _
                                     ByVal lpOverlapped As IntPtr) As Int32
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function WriteFile(ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, _
                                      ByRef lpBuffer As Byte, _
                                      ByVal nNumberOfBytesToWrite As UInt32, _
                                      ByRef lpNumberOfBytesWritten As UInt32, _
                                      ByVal lpOverlapped As IntPtr) As Int32

    End Function

#End Region

    ''' <summary>
    ''' This class is not meant to be used directly. Use its static methods.
    ''' </summary>
    Protected Sub New()
        '  Protected constuctor; enfore use of instance-creating function.
    End Sub

    ''' <summary>
    ''' Retrieves the list of available COMM ports (could be a USB reconfigures COMM port).
    ''' </summary>
    Public Shared ReadOnly Property AvailableMediums() As List(Of ComPortDescriptor)
        Get
            Dim L As New List(Of ComPortDescriptor)
            ' One descriptor per name from SerialPort.GetPortNames, each with the single-argument
            ' constructor's defaults of 9600 baud, no parity, 8 data bits and one stop bit; no
            ' ports gives an empty list.
            Dim PortNames() As String = Ports.SerialPort.GetPortNames()
            For I As Integer = 0 To PortNames.Count - 1
                L.Add(New ComPortDescriptor(PortNames(I)))
            Next
            Return L
        End Get
    End Property

    ''' <summary>
    ''' Called right after a failed Win32 call, whose code Err.LastDllError holds because the
    ''' declarations use SetLastError:=True; a code of 0 returns without throwing, and the caller
    ''' carries on.
    ''' </summary>
    Private Sub ThrowLastDLLError(Optional ByVal Prefix As String = "")
        If Err.LastDllError <> 0 Then
            Dim Buffer As String = StrDup(256, " ")
            FormatMessage(FORMAT_FLAGS.FORMAT_MESSAGE_FROM_SYSTEM, 0, Err.LastDllError, 0, Buffer, Buffer.Length() - 1, 0)
            ' FormatMessage gets the 256-char space-filled buffer with a size of 255; the text is
            ' cut at the first null if one is found, then trimmed, and the message reads Prefix, a
            ' colon, then the system text.
            Dim EosIndex As Int32 = Buffer.IndexOf(vbNullChar)
            If EosIndex >= 0 Then Buffer = Buffer.Substring(0, EosIndex).Trim()
            Throw New CommunicationException(Prefix & ":" & Buffer, Nothing, ExceptionSeverity.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Sole route to an instance, since the constructor is protected; CommunicationMedium.Connect
    ''' dispatches ComPortDescriptor here, and if Open throws, the exception reaches the caller
    ''' after Open has closed any handle it got.
    ''' </summary>
    Public Overloads Shared Function Connect(ByVal Medium As ComPortDescriptor) As ComPort
        Dim Communicator As New ComPort
        Communicator.Open(Medium)
        Return Communicator
    End Function

    Protected Overrides Sub Open(ByVal Medium As CommunicationMediumDescriptor)
        Try
            If Medium Is Nothing Then Throw New System.NullReferenceException()
            ' Base Open resets the byte counters and rate monitors, so statistics start from zero
            ' for each connection.
            MyBase.Open(Medium)
            _Descriptor = DirectCast(Medium, ComPortDescriptor)

            If _Descriptor Is Nothing Then Throw New CommunicationException( _
                    "ComPort cannot open unsupported medium " & Medium.ToString(), _
                    Nothing, _
                    ExceptionSeverity.Critical _
                )

            ' The "\\.\" device-namespace prefix lets names past COM9, such as COM12, open; share
            ' mode 0 requests exclusive access.
            _File = CreateFile( _
                "\\.\" & _Descriptor.PortName, _
                _DesiredAccess.GENERIC_READ Or _DesiredAccess.GENERIC_WRITE, _
                0, _
                0, _
                _CreationDisposition.OPEN_EXISTING, _
                _FileFlags.FILE_ATTRIBUTE_NORMAL, _
                0 _
            )

            ' A failed CreateFile yields an invalid handle, which IsInvalid detects.
            If (_File Is Nothing) OrElse _File.IsInvalid OrElse _File.IsClosed Then ThrowLastDLLError("Unable to open " & Medium.ToString())

            ' SetupComm returns an Int32, so comparing with False tests for 0, meaning failure.
            If SetupComm(_File, 1024, 1024) = False Then ThrowLastDLLError("Unable to set COM buffer size")

            '  Each time connection changes, clear glitch that may be present in buffer.
            Flush(True, True)

            Dim Timeouts As New COMMTIMEOUTS
            With Timeouts
                '  Note: it doesn't appear that read on file is receiving an EOF 
                '  when port is physically disconnected.
                '
                '  Instead, we put a timeout and define EOF as string with a 
                '  result length less than that requested. 
                .ReadIntervalTimeout = -1
                ' Zero multipliers make each total timeout a fixed 1000 ms regardless of byte
                ' count; since ReadData never requests more than cbInQue, reads normally complete
                ' without waiting.
                .ReadTotalTimeoutMultiplier = 0
                .ReadTotalTimeoutConstant = 1000
                .WriteTotalTimeoutMultiplier = 0
                .WriteTotalTimeoutConstant = 1000
            End With
            If SetCommTimeouts(_File, Timeouts) = False Then ThrowLastDLLError("Unable to set COM timeouts")

            '  Needed for rtsctsFLOWCONTROL setting.
            _Break = False : EscapeCommFunction(_File, ComEscapeFunction.Clear_Break)
            ' Each cached field is set alongside its call, so the RTS, DTR and Break getters start
            ' matching the lines: break off, RTS and DTR raised.
            _RTS = True : EscapeCommFunction(_File, ComEscapeFunction.Set_RTS)
            _DTR = True : EscapeCommFunction(_File, ComEscapeFunction.Set_DTR)

            With _Descriptor
                ' Runs last because ChangeSettings only touches the port while IsOpen is true,
                ' which needs the handle obtained above.
                ChangeSettings(.BaudRate, .Parity, .DataBits, .StopBits)
            End With

        Catch E As Exception
            ' Only a live handle is closed before the caught exception is thrown on to Connect's
            ' caller.
            If (_File IsNot Nothing) AndAlso (_File.IsClosed = False) AndAlso (_File.IsInvalid = False) Then
                _File.Close()
                _File = Nothing
            End If
            '  Rethrow...
            Throw E
        End Try
    End Sub

    ''' <summary>
    ''' Changes the port settings. This is normally called only after a device is successfully connected to.
    ''' </summary>
    ''' <param name="Baud">New baud rate.</param>
    ''' <param name="Parity">New parity.</param>
    ''' <param name="DataBits">New data bits.</param>
    ''' <param name="StopBits">New stop bits.</param>
    Public Sub ChangeSettings(ByVal Baud As Integer, _
                              ByVal Parity As Ports.Parity, _
                              ByVal DataBits As Integer, _
                              ByVal StopBits As Ports.StopBits _
        )
        '  Make sure an _File is open; may be called before tying to _Connect.
        If IsOpen Then
            ' GetCommState fills the DCB with the current state first, so only the four settings
            ' below change and every other field keeps its driver value.
            Dim DCB As New DCB
            If GetCommState(_File, DCB) = False Then ThrowLastDLLError("Unable to get COM state")

            DCB.BaudRate = Baud
            ' Ports.Parity values (None 0, Odd 1, Even 2, Mark 3, Space 4) equal the native parity
            ' codes, so a plain byte conversion suffices.
            DCB.Parity = Convert.ToByte(Parity)
            DCB.ByteSize = Convert.ToByte(DataBits)

            ' Native stop-bit codes differ from Ports.StopBits: One (1) becomes 0, OnePointFive
            ' (3) becomes 1, Two (2) stays 2, and None (0) also lands on 0 through Case Else.
            Select Case StopBits
                Case Ports.StopBits.OnePointFive : DCB.StopBits = 1
                Case Ports.StopBits.Two : DCB.StopBits = 2
                Case Else : DCB.StopBits = 0
            End Select

            If SetCommState(_File, DCB) = False Then _
                ThrowLastDLLError("Error setting COM state")
        End If

        ' Descriptor fields are ReadOnly, so a new descriptor records the settings; this runs
        ' whether or not the port is open, so on a closed port only the stored settings change.
        _Descriptor = New ComPortDescriptor(_Descriptor.PortName, Baud, Parity, DataBits, StopBits)
    End Sub

    ''' <summary>
    ''' Keeps parity, data bits and stop bits from the current descriptor; for example, 9600-8-N-1
    ''' switched to 115200 stays 8-N-1.
    ''' </summary>
    Public Sub ChangeBaudRate(ByVal Baud As Integer)
        With _Descriptor
            ChangeSettings(Baud, .Parity, .DataBits, .StopBits)
        End With
    End Sub

    ''' <summary>
    ''' Calling again after closing does nothing, and an invalid or already closed handle is only
    ''' dropped; _Descriptor is kept, so Descriptor and ToString still describe the port.
    ''' </summary>
    Public Overrides Sub Close()
        If _File Is Nothing Then Exit Sub
        If _File.IsInvalid Or _File.IsClosed Then
            _File = Nothing
            Exit Sub
        End If
        _File.Close()
        _File = Nothing
    End Sub

    Public Overrides ReadOnly Property IsOpen() As Boolean
        Get
            If _File Is Nothing OrElse _File.IsInvalid OrElse _File.IsClosed Then Return False
            Return True
        End Get
    End Property

    Protected Overrides Function _Read(ByRef Data() As Byte, ByVal Count As Integer) As Integer
        Return ReadData(Data, 0, Count)
    End Function

    ''' <summary>
    ''' Reads Count bytes from the port's buffer. The number read depends on the Count and 
    ''' number of bytes in the buffers and ending at whichever is reached first.
    ''' </summary>
    ''' <param name="Data">The array that the result will be place in.</param>
    ''' <param name="Count">The maximum number of bytes to read.</param>
    ''' <returns>The number of bytes read.</returns>
    Private Function ReadData(ByRef Data() As Byte, ByVal Index As Integer, ByVal Count As Integer) As Integer
        ' When closed, or for a Count of 0 or less, returns 0 without touching Data.
        If IsOpen = False Then Return 0

        If Data Is Nothing Then Throw New System.NullReferenceException("Data argument cannot be nothing")
        If Count <= 0 Then Return 0
        If Index < 0 Then Throw New Exception("Invalid Index argument")
        ' Index plus Count must fit in Data; CommunicationMedium.Read resizes Data to Count and
        ' _Read passes Index 0, so that path always fits.
        If Index + Count > Data.Length Then Throw New System.IndexOutOfRangeException()

        Dim Errors As COMErrors
        Dim Stat As COMSTAT
        ' ClearCommError clears any line-error state, which would otherwise halt further I/O, and
        ' reports in Stat how many bytes wait in the input queue.
        If ClearCommError(_File, Errors, Stat) = False Then ThrowLastDLLError("Error clearing COM errors")

        '  Max number of bytes to read from stream.
        Dim Bytes As Integer = 0
        ' Bytes becomes the smaller of the queued count and Count: 5 queued with Count 16 reads 5,
        ' while 40 queued with Count 16 reads 16 and leaves 24 for later.
        If Stat.cbInQue > 0 Then
            If Stat.cbInQue < Count Then
                Bytes = Stat.cbInQue
            Else
                Bytes = Count
            End If
        End If
        If Bytes <= 0 Then Return 0

        Dim Actual As Int32
        ' Passing Data(Index) by reference makes ReadFile write from that element onward; if
        ' ReadFile fails with no last error, 0 is returned.
        If ReadFile(_File, Data(Index), Bytes, Actual, IntPtr.Zero) = False Then
            Actual = 0
            ThrowLastDLLError("Error reading from COM port")
        End If

        Return Actual
    End Function

    ''' <summary>
    ''' CommunicationMedium.Read(Data) uses this count as the number of bytes to read.
    ''' </summary>
    Public Overrides ReadOnly Property BytesAvailableToRead() As Integer
        Get
            ' False converts to 0 for the Integer result.
            If IsOpen = False Then Return False
            Dim Errors As COMErrors
            Dim Stat As COMSTAT
            If ClearCommError(_File, Errors, Stat) = False Then ThrowLastDLLError("Error clearing COM errors")
            Return Stat.cbInQue
        End Get
    End Property

    Protected Overrides Function _Write(ByVal Data() As Byte, ByVal Index As Integer, ByVal Count As Integer) As Integer
        '  Kind of paranoid...
        If IsOpen = False Then Return 0
        If Count <= 0 Then Return 0

        If Data Is Nothing Then Throw New System.NullReferenceException("Data argument cannot be NULL")
        ' Any range running past the end of Data, or a negative Index, raises
        ' IndexOutOfRangeException; Count is widened to UInt32 for WriteFile.
        If Index < 0 Or Index + Count > Data.Length Then Throw New System.IndexOutOfRangeException()

        Dim BytesWritten As UInt32 = 0
        ' Data(Index) by reference points WriteFile at the first byte to send; the count it
        ' reports is returned, and CommunicationMedium.Write adds it to the statistics.
        If WriteFile(_File, Data(Index), Count, BytesWritten, IntPtr.Zero) = False Then
            ThrowLastDLLError("Unable to write to COM port")
        End If

        Return Convert.ToInt32(BytesWritten)
    End Function

    Public Overrides ReadOnly Property Descriptor() As CommunicationMediumDescriptor
        Get
            Return _Descriptor
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the cached state, or False while closed; the setter does nothing if the
    ''' value is unchanged or the port is closed, and it updates the cache before EscapeCommFunction
    ''' runs, without checking that call's result.
    ''' </summary>
    Public Property RTS() As Boolean
        Get
            If IsOpen = False Then Return False
            Return _RTS
        End Get
        Set(ByVal value As Boolean)
            If _RTS = value Or IsOpen = False Then Exit Property
            _RTS = value

            If _RTS Then
                EscapeCommFunction(_File, ComEscapeFunction.Set_RTS)
            Else
                EscapeCommFunction(_File, ComEscapeFunction.Clear_RTS)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same caching and no-op rules as RTS, applied to the DTR line.
    ''' </summary>
    Public Property DTR() As Boolean
        Get
            If IsOpen = False Then Return False
            Return _DTR
        End Get
        Set(ByVal value As Boolean)
            If _DTR = value Or IsOpen = False Then Exit Property
            _DTR = value

            If _DTR Then
                EscapeCommFunction(_File, ComEscapeFunction.Set_DTR)
            Else
                EscapeCommFunction(_File, ComEscapeFunction.Clear_DTR)
            End If
        End Set
    End Property

    ''' <summary>
    ''' CTS is an input line, so unlike RTS and DTR it is read from the modem status on every call
    ''' rather than cached.
    ''' </summary>
    Public ReadOnly Property CTS() As Boolean
        Get
            If IsOpen = False Then Return False
            Dim CTSState As Boolean : Dim DSR As Boolean = False : Dim RING As Boolean = False : Dim RLSD As Boolean = False
            GetStatus(CTSState, DSR, RING, RLSD)
            Return CTSState
        End Get
    End Property

    ''' <summary>
    ''' While true, the line is held in the break condition; same caching and no-op rules as RTS.
    ''' </summary>
    Public Property Break() As Boolean
        Get
            If IsOpen = False Then Return False
            Return _Break
        End Get
        Set(ByVal value As Boolean)
            If _Break = value Or IsOpen = False Then Exit Property
            _Break = value

            If _Break Then
                EscapeCommFunction(_File, ComEscapeFunction.Set_Break)
            Else
                EscapeCommFunction(_File, ComEscapeFunction.Clear_Break)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the COM's send and receive buffers if TX and RX are set, respectively.
    ''' </summary>
    ''' <param name="TX">TRUE if and only if output buffer is to be flushed.</param>
    ''' <param name="RX">TRUE if and only if input buffer is to be flushed.</param>
    Public Overrides Sub Flush(ByVal TX As Boolean, ByVal RX As Boolean)
        If IsOpen = False Then Exit Sub
        If RX = False And TX = False Then Exit Sub

        Dim Purges As PURGE_FLAGS = PURGE_FLAGS.NONE
        ' RX adds RXABORT and RXCLEAR (0x2 Or 0x8 = 0xA), TX adds 0x1 Or 0x4 = 0x5, and both give
        ' 0xF, aborting pending operations and emptying both queues.
        If RX Then Purges = Purges Or PURGE_FLAGS.PURGE_RXABORT Or PURGE_FLAGS.PURGE_RXCLEAR
        If TX Then Purges = Purges Or PURGE_FLAGS.PURGE_TXABORT Or PURGE_FLAGS.PURGE_TXCLEAR
        If PurgeComm(_File, Purges) = False Then ThrowLastDLLError("Unable to purge COM buffers")
    End Sub

    ''' <summary>
    ''' Optional ByRef outputs let callers take only the lines they need; a closed port reports
    ''' every line false without calling Win32.
    ''' </summary>
    Private Sub GetStatus( _
        Optional ByRef CTS As Boolean = False, _
        Optional ByRef DSR As Boolean = False, _
        Optional ByRef RING As Boolean = False, _
        Optional ByRef RLSD As Boolean = False)

        If IsOpen = False Then
            CTS = False : DSR = False : RING = False : RLSD = False
        Else
            Dim Status As MODEM_STATUS
            If GetCommModemStatus(_File, Status) = False Then ThrowLastDLLError("Unable to get COM modem status")
            ' For example, a status of &H30 gives CTS and DSR true, and RING and RLSD false.
            CTS = (Status And MODEM_STATUS.MS_CTS_ON) <> 0
            DSR = (Status And MODEM_STATUS.MS_DSR_ON) <> 0
            RING = (Status And MODEM_STATUS.MS_RING_ON) <> 0
            RLSD = (Status And MODEM_STATUS.MS_RLSD_ON) <> 0
        End If
    End Sub

End Class

End Namespace
