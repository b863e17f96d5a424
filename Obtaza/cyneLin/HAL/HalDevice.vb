Imports System.IO
Imports System.Reflection
Imports Obtaza.cyneLin.Channels


Namespace cyneLin.HAL
Public Class HalDevice
  Inherits aiDevice


  Private _Lock As New Object  ' Lock object to insure thread-safe code
  Private _Contexts As New SortedList(Of Integer, TransactionContext)
  Private _FirstAttempt As Boolean = True

  ''' <summary>
  ''' Total tries per TryRelease call; derived classes can change it.
  ''' </summary>
  Protected _CommandRetryCount As Integer = 2      'how many times should we try when executing a command.

#Region "Transaction Support"
  ''' <summary>
  ''' Holds one command of a batch and the typed value parsed from its reply. The value starts at a
  ''' default and is replaced only by a successful ParseResponse.
  ''' </summary>
  Private MustInherit Class Transaction
    Implements ITransaction
    Public ReadOnly [Command], TraceName As String
    Public ReadOnly ExpectResponse As Boolean
    Private _Callback As ResponseCallback = Nothing

    Public Sub New(ByVal Command As String, ByVal ExpectResponse As Boolean, ByVal TraceName As String, ByVal Callback As ResponseCallback)
      Me.Command = Command
      Me.ExpectResponse = ExpectResponse
      Me.TraceName = TraceName
      _Callback = Callback
    End Sub

    ''' <summary>
    ''' Must throw on a reply that does not fit, so that TryRelease treats the batch as failed.
    ''' </summary>
    Protected Friend MustOverride Sub ParseResponse(ByVal Response As String)
    Protected Friend MustOverride Sub ResetToDefault()
    Protected MustOverride Function GetResult() As Object
    Friend Sub CallNotificationDelegate()
      If _Callback Is Nothing Then Return
      _Callback.Invoke(GetResult(), Command)
    End Sub

  End Class

  ''' <summary>
  ''' Class used to encapsulate an Ok command
  ''' </summary>
  Private Class OKTransaction
    Inherits Transaction
    Private _Value As Boolean = False
    Public Sub New(ByVal Command As String, ByVal ExpectResponse As Boolean, ByVal TraceName As String, Optional ByVal Callback As ResponseCallback = Nothing)
      MyBase.New(Command, ExpectResponse, TraceName, Callback)
    End Sub
    Protected Friend Overrides Sub ParseResponse(ByVal Response As String)
      ' Only the exact reply "OK" is accepted. Any other text, including lower case or surrounding
      ' spaces, is an error.
      If Response <> "OK" Then Throw New IncorrectResponseException([Command], "OK", Response)
      _Value = True
    End Sub
    Public ReadOnly Property Value() As Boolean
      Get
        Return _Value
      End Get
    End Property

    Protected Friend Overrides Sub ResetToDefault()
    End Sub

    Protected Overrides Function GetResult() As Object
      Return _Value
    End Function
  End Class

  ''' <summary>
  ''' Class used to encapsulate and manage a command that requires a string response.
  ''' </summary>
  Private Class StringTransaction
    Inherits Transaction
    Implements IStringResponse
    Dim _Value As String = ""
    Dim _DefaultValue As String = ""
    Dim _Verbatim As Boolean = False
    Public Sub New(ByVal Command As String, ByVal ExpectResponse As Boolean, ByVal DefaultValue As String, ByVal TraceName As String, ByVal Verbatim As Boolean, Optional ByVal Callback As ResponseCallback = Nothing)
      MyBase.New(Command, ExpectResponse, TraceName, Callback)
      _Value = DefaultValue
      _DefaultValue = DefaultValue
      _Verbatim = Verbatim
    End Sub
    Protected Friend Overrides Sub ParseResponse(ByVal Response As String)
      ' Verbatim keeps the reply exactly as received, quotes included.
      If _Verbatim Then
        _Value = Response
      Else
        If Not Response.StartsWith("""") Or Not Response.EndsWith("""") Then Throw New IncorrectResponseException("Malformed response detected " & Response & "  which doesn't start and end with """)
        ' Reverses ConvertToTransmitString by stripping the outer quotes and turning each doubled
        ' quote back into one. Example: "say ""hi""" becomes say "hi".
        _Value = Response.Substring(1, Response.Length - 2).Replace("""""", """")

      End If
    End Sub
    Protected Friend Overrides Sub ResetToDefault()
      _Value = _DefaultValue
    End Sub

    Protected Overrides Function GetResult() As Object
      Return _Value
    End Function

    Public Function Response() As String Implements IStringResponse.Response
      Return _Value
    End Function

  End Class

  ''' <summary>
  ''' Class used to encapsulate and manage a command that requires a double precision response.
  ''' </summary>
  Private Class NumericTransaction
    Inherits Transaction
    Implements INumericResponse
    Dim _Value As Double = 0.0
    Dim _DefaultValue As Double = 0.0

    Public Sub New(ByVal Command As String, ByVal ExpectResponse As Boolean, ByVal DefaultValue As Double, ByVal TraceName As String, Optional ByVal Callback As ResponseCallback = Nothing)
      MyBase.New(Command, ExpectResponse, TraceName, Callback)
      _Value = DefaultValue
      _DefaultValue = DefaultValue
    End Sub

    Protected Friend Overrides Sub ParseResponse(ByVal Response As String)
      Dim Temp As Double
      ' The invariant culture makes the decimal separator always '.'. Float accepts a sign, an
      ' exponent and surrounding spaces, as in "-1.5E-3", but no thousands separators.
      If Double.TryParse(Response, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Temp) Then
        _Value = Temp
      Else
        Throw New IncorrectResponseException([Command], "numeric value", Response)
      End If
    End Sub
    Protected Friend Overrides Sub ResetToDefault()
      _Value = _DefaultValue
    End Sub

    Protected Overrides Function GetResult() As Object
      Return _Value
    End Function

    Public Function Response() As Double Implements INumericResponse.Response
      Return _Value
    End Function
  End Class

  ''' <summary>
  ''' Holds the commands a thread has queued, in send order. Sent marks a batch that has already
  ''' been released.
  ''' </summary>
  Private Class TransactionContext
    Public ReadOnly ThreadID As Integer
    Public Transactions As New List(Of Transaction)
    Public Sent As Boolean = False
    Public Sub New(ByVal ThreadID As Integer)
      Me.ThreadID = ThreadID
    End Sub
    Public Sub New(ByVal SingleTransaction As Transaction)
      ' ThreadID 0 marks a one-off context for an immediate send, which is never stored in
      ' _Contexts.
      ThreadID = 0
      Transactions.Add(SingleTransaction)
    End Sub
    Public Sub CallNotificationDelegates()
      For i As Integer = 0 To Transactions.Count - 1
        Transactions(i).CallNotificationDelegate()
      Next
    End Sub
  End Class

#End Region

#Region "Object Construction and Setup"
  Friend Sub New()
  End Sub

  Public Overrides Sub ChangeBaudRate(ByVal NewBaud As Integer)
    _FirstAttempt = True   ' When we change baud rates we want to ensure that when we release commands that we do two retries in case a package gets lost.
    _Channel.ChangeBaudRate(NewBaud)
  End Sub

  Public Overrides ReadOnly Property SupportedBaudRates As Integer()
    Get
      Return New Integer() {}
    End Get
  End Property
  Public Overrides Sub ChangeToMaximumBaudRate()

  End Sub
#End Region

#Region "Connection Management"
  Dim _Channel As Channels.Channel = Nothing
  Friend Overrides Function CreateDebugControl() As Windows.Forms.Control
    If _Channel Is Nothing Then Return Nothing
    Return _Channel.CreateDebugControl()
  End Function

  Public ReadOnly Property Trace() As CommunicationTrace
    Get
      If _Channel Is Nothing Then Return Nothing
      Return _Channel.Trace
    End Get
  End Property
  Protected _DebugTraceFilename As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Obtaza\cyneLin\" & TypeName(Me) & " Debug Trace.txt"
  Protected ReadOnly DefaultTracePath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Obtaza\cyneLin"

  Public Property DebugTraceFileName() As String
    Get
      Return _DebugTraceFilename
    End Get
    Set(ByVal value As String)
      ' Nothing is ignored, so the previous path stays in place.
      If value Is Nothing Then Return
      _DebugTraceFilename = value
    End Set
  End Property

  ''' <summary>
  ''' This Sub will write a debug trace file with the default filename.
  ''' </summary>
  ''' <remarks>The default filename is given by the member variable "_DebugTraceFilename".</remarks>
  Public Sub WriteDebugTraceFile()
    ' The calling assembly is captured here so the trace names the assembly that called this
    ' public method, not this library.
    WriteTrace(_DebugTraceFilename, System.Reflection.Assembly.GetCallingAssembly())
  End Sub

  ''' <summary>
  ''' Writes a trace file to the local disk drive.
  ''' </summary>
  ''' <param name="Filename">Filename for trace file</param>
  ''' <remarks>Preferred over setting the DebugTraceFile property and then calling WriteDebugTraceFile() since thread-safety of setting the value of DebugTraceFile is unknown</remarks>
  Public Sub WriteDebugTraceFile(ByVal Filename As String)
    WriteTrace(Filename, System.Reflection.Assembly.GetCallingAssembly())
  End Sub

  Private Sub WriteTrace(ByVal Filename As String, ByRef CallingAssembly As System.Reflection.Assembly)
    Dim dir As String = Path.GetDirectoryName(Filename)
    With My.Computer.FileSystem
      ' The folder is created on demand because the default path under CommonApplicationData may
      ' not exist yet.
      If Not .DirectoryExists(dir) Then .CreateDirectory(dir)
    End With
    ' CreateText overwrites any existing trace file.
    Using tw As StreamWriter = File.CreateText(Filename)
      _WriteDebugTraceFile(tw, CallingAssembly)
      tw.Close()
    End Using
  End Sub


  ''' <summary>
  ''' Writes the header, device report, error list, channel report and statistics, and then the raw
  ''' communication trace, in that order. The channel sections stay empty when there is no channel.
  ''' </summary>
  Protected Sub _WriteDebugTraceFile(ByVal tw As TextWriter, ByVal CallingAssemply As System.Reflection.Assembly)
    With tw
      .WriteLine(DebugTraceReporter.HorizontalLine(Nothing)) : .WriteLine("Obtaza Instruments cyneLin Debug Trace File") : .WriteLine("Written " & Now)
      .WriteLine("Application Class = " & TypeName(Me))
      With My.Application.Info
        tw.WriteLine("cyneLin Version=" & .Version.ToString())
        tw.WriteLine("Working Set=" & aiLibrary.UnitsFormatter.FormatEngineering(.WorkingSet, "b", 3, 7, True))
        tw.WriteLine("Path=" & .DirectoryPath)
        tw.WriteLine(.AssemblyName & " Version = " & My.Application.Info.Version.ToString)
      End With


      If CallingAssemply Is Nothing Then .WriteLine("Calling Assembly is Unknown") Else .WriteLine("Calling Assembly = " & CallingAssemply.FullName)
      .WriteLine()

      .WriteLine(DebugTraceReporter.HorizontalLine(TypeName(Me) & " Information"))
      DebugTraceReporter.GetReport(Me, tw, 0)

      .WriteLine()
      .WriteLine(DebugTraceReporter.HorizontalLine(Exceptions.Count & " Device Errors"))
      For Each item In Exceptions

        .WriteLine(item.ToString())
      Next

      .WriteLine()
      .WriteLine(DebugTraceReporter.HorizontalLine("Communications"))
      If _Channel IsNot Nothing Then
        DebugTraceReporter.GetReport(_Channel, tw, 0)
        DebugTraceReporter.GetReport(_Channel.Statistics, tw, 0)
      End If

      .WriteLine()
      .WriteLine(DebugTraceReporter.HorizontalLine("Communications Trace"))
      If _Channel IsNot Nothing Then _Channel.Trace.Write(tw)

    End With
  End Sub


  ''' <summary>
  ''' Opens an already connected communication medium.  This sub
  ''' assumes that the medium has already been connected.
  ''' </summary>
  ''' <param name="Medium">The communication medium to open</param>
  '''<param name="CommunicationChannel">An optional Channel-Derived object to use in order to communicate with devices on the other end of the communication medium </param>
  Friend Overrides Sub Open(ByVal Medium As CommunicationMedium, Optional ByVal CommunicationChannel As Channels.Channel = Nothing)
    'If a channel has not been supplied, get the standard HAL channel.
    If CommunicationChannel Is Nothing Then CommunicationChannel = New Channels.Channel(AddressOf OnException)
    ' Assigned before the Trace call below, because Trace reads through _Channel.
    _Channel = CommunicationChannel

    Dim com As ComPort = TryCast(Medium, ComPort)
    If com IsNot Nothing Then
      With com
        ' Holds a break for 250 ms and then sets 9600 baud, so every session starts at 9600
        ' whatever rate the port used before.
        .Break = True : Threading.Thread.Sleep(250) : .Break = False
        com.ChangeBaudRate(9600)
      End With
    End If

    With _Channel
      .AllowUnsolicitedResponses = False
      .Open(Medium)

    End With
    Trace.Add("Opened medium " & Medium.ToString)

    ' Keeps queued batches from an earlier connection from being sent on this one.
    _Contexts.Clear()             'ensure that we're dealing with no contexts
    ' Gives the first batch one forgiven failure, as handled in TryRelease.
    _FirstAttempt = True


    ' Called last so that device-specific setup can already send commands over the open channel.
    Initialize()
  End Sub

  ''' <summary>
  ''' Connects to an cyneLin device via a given communication medium using the HAL protocol.
  ''' </summary>
  ''' <param name="Medium">The communication medium to connect via.</param>
  ''' <returns>
  ''' Returns an instantiation of the device if successful; otherwise, null (Nothing in Visual Basic) is returned.
  ''' </returns>
  Public Shared Function Connect(ByVal Medium As CommunicationMediumDescriptor) As HalDevice
    Dim device As New HalDevice
    device.Open(CommunicationMedium.Connect(Medium), Nothing)
    ' A device whose channel did not open is discarded, and Nothing is returned in its place.
    If device.IsConnected Then Return device
    device = Nothing
    Return Nothing
  End Function


  ''' <summary>
  ''' Performs device-specific initialization after a connection
  ''' has been made to the device after "Open" has been called.
  ''' </summary>
  ''' <remarks>This needs to be implemented by device-specific aiDevice Modules</remarks>
  Protected Overridable Sub Initialize()

  End Sub


  ''' <summary>
  ''' Ends a connection to the device
  ''' </summary>
  Public Overrides Sub Close()
    SyncLock _Contexts
      _Contexts.Clear()             'ensure that we're dealing with no contexts
    End SyncLock

    If Not _Channel Is Nothing Then _Channel.Close()
    ' With no channel, IsConnected and IsActive report False and Trace returns Nothing.
    _Channel = Nothing

  End Sub

  Friend Function CloseAndExtractMedium() As CommunicationMedium
    If _Channel Is Nothing Then Return Nothing
    Return _Channel.CloseAndExtractMedium()
  End Function

  Protected Sub DeActivateChannel(ByVal Reason As String)
    _Channel.DeActivateChannel(Reason)
  End Sub

  ''' <summary>
  ''' Returns true if class is actively receiving serial data or when data is pending to be transmitted.
  ''' </summary>
  Friend ReadOnly Property IsDataPendingToTransmit() As Boolean
    Get
      If _Channel Is Nothing Then Return False
      Return _Channel.IsDataPendingToTransmit
    End Get
  End Property

  ''' <summary>
  ''' Returns the unique communication medium that is being used to
  ''' connect to this device.
  ''' </summary>
  ''' <remarks>If it is connected via Ethernet, the value returned by this property will be the IP address of the device.  If it is connected via serial connection, then the return value will be the name of the serial port to which the device is connected.</remarks>
  Public Overrides ReadOnly Property ConnectedVia() As CommunicationMediumDescriptor
    Get
      If _Channel Is Nothing Then Return Nothing
      Return _Channel.Medium
    End Get
  End Property

  ''' <summary>
  ''' Returns True when the device is connected.
  ''' </summary>
  ''' <remarks>This property is intended to be used along
  ''' with the ConnectedVia property to 
  ''' query for the properties of the currently-connected
  ''' aiDevice.</remarks>
  Public Overrides ReadOnly Property IsConnected() As Boolean
    Get
      If _Channel Is Nothing Then Return False
      Return _Channel.IsOpen
    End Get
  End Property

  ''' <summary>
  ''' Returns True when the device is connected and actively
  ''' communicating via the communication medium.
  ''' </summary>
  ''' <remarks>This property is intended to be used along
  ''' with the ConnectedVia property to 
  ''' query for the properties of the currently-connected
  ''' aiDevice.</remarks>
  Public Overridable ReadOnly Property IsActive() As Boolean
    Get
      If _Channel Is Nothing OrElse Not _Channel.IsOpen OrElse Not _Channel.IsActive Then Return False
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Allow or prevent throwing exceptions.
  ''' </summary>
  ''' <remarks>This property is useful during startup to potentially
  ''' throw multiple exceptions during device initialization.</remarks>
  Protected Property SupressCommunicationErrors() As Boolean
    Get
      If _Channel Is Nothing Then Return False
      Return _Channel.SupressCommunicationErrors
    End Get
    Set(ByVal value As Boolean)
      If _Channel Is Nothing Then Return
      _Channel.SupressCommunicationErrors = value
    End Set
  End Property

  Protected Friend Property CommandTimeoutMS() As Integer
    Get
      If _Channel Is Nothing Then Return 0
      Return _Channel.CommandTimeoutMs
    End Get
    Set(ByVal value As Integer)
      If _Channel Is Nothing Then Return
      _Channel.CommandTimeoutMs = value
    End Set
  End Property


#End Region

#Region "Transaction Management"

  Protected Friend Sub Queue(ByVal [Command] As String, Optional TraceName As String = "")
    EnqueueTransaction(New OKTransaction([Command], True, TraceName))
  End Sub

  Protected Friend Function Queue(ByVal [Command] As String, ByVal DefaultValue As Double, Optional TraceName As String = "", Optional ByVal OnResponse As ResponseCallback = Nothing) As INumericResponse
    Dim nt As New NumericTransaction([Command], True, DefaultValue, TraceName, OnResponse)
    EnqueueTransaction(nt)
    Return nt
  End Function

  Protected Friend Function Queue(ByVal [Command] As String, ByVal DefaultValue As String, ByVal Verbatim As Boolean, Optional ByVal TraceName As String = "", Optional ByVal OnResponse As ResponseCallback = Nothing) As IStringResponse
    Dim st As New StringTransaction([Command], True, DefaultValue, TraceName, Verbatim, OnResponse)
    EnqueueTransaction(st)
    Return st
  End Function

  Protected Friend Function Send(ByVal [Command] As String, Optional ByVal Queue As Boolean = False, Optional ByVal ExpectResponse As Boolean = True, Optional TraceName As String = "", Optional ByVal ThrowExceptions As Boolean = False) As Boolean
    Dim t As New OKTransaction([Command], ExpectResponse, TraceName, Nothing)
    ' When Queue is True the command is only enqueued. The value returned is then the default
    ' (False for OK commands), not the device reply.
    Send(t, Queue, ThrowExceptions)
    Return t.Value
  End Function

  Protected Friend Function Send(ByVal [Command] As String, ByVal DefaultValue As Double, Optional ByVal Queue As Boolean = False, Optional ByVal TraceName As String = "", Optional ByVal OnResponse As ResponseCallback = Nothing, Optional ByVal ThrowExceptions As Boolean = False) As Double
    Dim t As New NumericTransaction([Command], True, DefaultValue, TraceName, OnResponse)
    Send(t, Queue, ThrowExceptions)
    Return t.Response()
  End Function

  Protected Friend Function Send(ByVal [Command] As String, ByVal DefaultValue As String, Optional ByVal Queue As Boolean = False, Optional ByVal TraceName As String = "", Optional ByVal Verbatim As Boolean = False, Optional ByVal OnReponse As ResponseCallback = Nothing, Optional ByVal ThrowExceptions As Boolean = False) As String
    Dim t As New StringTransaction([Command], True, DefaultValue, TraceName, Verbatim, OnReponse)
    Send(t, Queue, ThrowExceptions)
    Return t.Response()
  End Function

  ''' <summary>
  ''' Gets the response for a given index that was passed to the
  ''' Enqueue() request.
  ''' </summary>
  ''' <param name="Index">0-based index indicating which parameter from the result in Release() that we are queuing for</param>
  ''' <param name="DefaultValue">The default value of the command to be used.</param>
  ''' <returns>Result from the queued command during the Release() command.</returns>
  ''' <remarks>When using this method, Release() must have been called
  ''' between calls to the Enqueue() command.  For example...
  ''' <code>
  '''     Enqueue("CAL?") : Enqueue("STAT?") : Release() : Dim p, q As Double
  '''     p = GetResponse(0, 0) : q = GetResponse(1, 0)
  ''' </code></remarks>
  Protected Friend Function GetResponse(ByVal Index As Integer, ByVal DefaultValue As String) As String

    Try
      Dim c As TransactionContext = GetContext()
      If c Is Nothing Then Return DefaultValue
      With c
        ' Index counts every queued transaction, including OK commands. After Queue("A"),
        ' Queue("B?", 0.0) and Release, the numeric reply is read with GetResponse(1, 0.0).
        If Index < 0 Or Index >= .Transactions.Count Then Return DefaultValue
        ' A transaction of another type at this index yields DefaultValue rather than a converted
        ' value.
        Dim st As StringTransaction = TryCast(.Transactions(Index), StringTransaction)
        If st Is Nothing Then Return DefaultValue
        Return st.Response
      End With
    Catch ex As Exception
      ' Any failure is reduced to DefaultValue, so the caller cannot tell a failed read from a
      ' reply that equals the default.
      Return DefaultValue
    End Try
  End Function

  ''' <summary>
  ''' Gets the response for a given index that was passed to the
  ''' Enqueue() request.
  ''' </summary>
  ''' <param name="Index">0-based index indicating which parameter from the result in Release() that we are queueing for</param>
  ''' <param name="DefaultValue">The default value of the command to be used.</param>
  ''' <returns>Result from the queued command during the Release() command.</returns>
  ''' <remarks>When using this method, Release() must have been called
  ''' between calls to the Enqueue() command.  For example...
  ''' <code>
  '''     Enqueue("CAL?") : Enqueue("STAT?") : Release() : Dim p, q As Double
  '''     p = GetResponse(0, 0) : q = GetResponse(1, 0)
  ''' </code></remarks>
  Protected Friend Function GetResponse(ByVal Index As Integer, ByVal DefaultValue As Double) As Double

    Try
      Dim c As TransactionContext = GetContext()

      ' Follows the same rules as the string overload: a missing context, an out-of-range index or
      ' a non-numeric transaction at the index all yield DefaultValue.
      If c Is Nothing Then Return DefaultValue
      With c
        If Index < 0 Or Index >= .Transactions.Count Then Return DefaultValue

        Dim dt As NumericTransaction = TryCast(.Transactions(Index), NumericTransaction)
        If dt Is Nothing Then Return DefaultValue
        Return dt.Response
      End With
    Catch ex As Exception
      Return DefaultValue
    End Try
  End Function


  ''' <summary>
  ''' Releases enqueued commands.
  ''' </summary>
  ''' <param name="ThrowExceptions">Set to true if exceptions should be thrown upon failure</param>
  ''' <remarks>Enqueueing multiple commands and then using
  ''' Release is an efficient way to send
  ''' multiple commands in the same transmission.</remarks>
  Protected Friend Sub Release(ByVal ThrowExceptions As Boolean)
    DoRelease(GetContext(), ThrowExceptions:=ThrowExceptions)
  End Sub

  ''' <summary>
  ''' Releases enqueued commands.
  ''' </summary>
  ''' <remarks>Enqueueing multiple commands and then using
  ''' Release is an efficient way to send
  ''' multiple commands in the same transmission.</remarks>
  Protected Friend Sub Release()
    DoRelease(GetContext())
  End Sub

  ''' <summary>
  ''' Returns the number of commands that are pending (queued) for the calling thread
  ''' </summary>
  ''' <remarks>The value returned by this method can be useful to
  ''' determine when a sequence of queued commands can be 
  ''' released or if a sequence of commands should be broken up.</remarks>
  Protected Function QueuedCommandCount() As Integer
    Dim c As TransactionContext = GetContext()
    If c Is Nothing Then Return 0
    If c.Transactions Is Nothing Then Return 0
    ' A released batch is still counted here until the next command is queued on this thread.
    Return c.Transactions.Count
  End Function

  Private Function GetContext(Optional ByVal Create As Boolean = False) As TransactionContext
    Dim ctxt As TransactionContext = Nothing
    ' Each thread has its own queue keyed by managed thread ID. Commands queued on one thread are
    ' released only by a Release call made on that same thread.
    SyncLock _Contexts
      If _Contexts.TryGetValue(Threading.Thread.CurrentThread.ManagedThreadId, ctxt) Then Return ctxt
      If Not Create Then Return Nothing
      ctxt = New TransactionContext(Threading.Thread.CurrentThread.ManagedThreadId)

      _Contexts.Add(ctxt.ThreadID, ctxt)
    End SyncLock
    Return ctxt
  End Function

  Private Function EnqueueTransaction(ByVal Transaction As Transaction) As Transaction
    With GetContext(True)
      ' A released batch stays in the context so GetResponse can still read its results. It is
      ' discarded only when this thread queues its next command.
      If .Sent Then
        .Transactions.Clear()
        .Sent = False
      End If
      .Transactions.Add(Transaction)
      Return Transaction
    End With
  End Function

  Private Sub Send(ByVal Transaction As Transaction, ByVal Queue As Boolean, ByVal ThrowExceptions As Boolean)
    If Queue Then
      EnqueueTransaction(Transaction)

    Else
      ' An immediate send uses its own context, which is not registered in _Contexts, so this
      ' thread's pending queue is left untouched.
      DoRelease(New TransactionContext(Transaction), ThrowExceptions:=ThrowExceptions)


    End If
  End Sub

#End Region

#Region "HAL Command Formatting and parsing"

  Friend Sub Release(ByVal ThrowExceptions As Boolean, ByVal Attributes As Communication.AttributeFlags)
    DoRelease(GetContext(), Attributes, ThrowExceptions)
  End Sub
  ''' <summary>
  ''' Sends the enqueued commands of a context.
  ''' </summary>
  Private Sub DoRelease(ByVal Context As TransactionContext, Optional ByVal Attributes As Communication.AttributeFlags = Communication.AttributeFlags.None, Optional ByVal ThrowExceptions As Boolean = False)
    ' One lock serializes all batches on this device, so commands from different threads never
    ' interleave on the wire.
    SyncLock _Lock
      If Context Is Nothing Then Return
      If Context.Transactions.Count <= 0 Or Context.Sent Then Return

      ' Marked as sent before sending, so a second Release of the same batch does nothing and the
      ' next Enqueue on this thread starts a fresh list.
      Context.Sent = True
      ' While _FirstAttempt is set, the whole batch is handed to TryRelease up to three times, until
      ' a pass ends the start-up phase; otherwise it is handed over once.
      Dim NumberOfAttempts As Integer = 1 : If _FirstAttempt Then NumberOfAttempts = 3

      For i As Integer = 1 To NumberOfAttempts
        TryRelease(Context, Attributes, ThrowExceptions)
        If Not _FirstAttempt OrElse Not Context.Transactions.Exists(Function(t) t.ExpectResponse) Then Exit For
      Next
      ' Callbacks run after all attempts, still inside the lock, whether or not the batch
      ' succeeded. A failed transaction hands over its default value.
      Context.CallNotificationDelegates()

    End SyncLock
  End Sub

  Private Sub TryRelease(ByVal Context As TransactionContext, ByVal Attributes As Communication.AttributeFlags, Optional ByVal ThrowExceptions As Boolean = False)
    If Context Is Nothing Then Return
    If Context.Transactions.Count <= 0 Then Return

    With Context
      If _Channel IsNot Nothing Then
        ' Nothing is sent on a closed or inactive channel. The transactions then keep their
        ' defaults, and DoRelease still runs the callbacks with those values.
        If Not _Channel.IsActive Then Return
        If Not _Channel.IsOpen Then Return
      Else
        Return
      End If
      ' Each pass rebuilds and resends the whole batch. _CommandRetryCount is the total number of
      ' tries, not the number of extra ones, so the default of 2 sends at most twice per
      ' TryRelease call.
      For Attempt As Integer = 0 To _CommandRetryCount - 1
        Try
          Dim strCommand As String = ""
          Dim strTraceCommand As String = ""

          If .Transactions.Count <= 0 Then Return
          Dim ExpectResponse As Boolean = False
          For i As Integer = 0 To .Transactions.Count - 1
            With .Transactions(i)
              ' A reply is read if any command in the batch expects one. The commands are joined
              ' with colons in queue order, so the i-th response belongs to the i-th transaction.
              ExpectResponse = ExpectResponse Or .ExpectResponse
              strCommand &= .Command
                If .TraceName.Length > 0 Then strTraceCommand &= .TraceName Else strTraceCommand &= .Command
            End With
            If i < .Transactions.Count - 1 Then
              strCommand &= ":"
              strTraceCommand &= ":"
            End If
          Next

          Dim strResponse As String = _Channel.SendCommand(strCommand, ExpectResponse, strTraceCommand, Attributes)
          ' Nothing is parsed when no command expects a reply, so every transaction keeps its
          ' default value.
          If Not ExpectResponse Then Return

          ' Check the responses for error replies and make sure
          ' that we received the proper amount of responses
          Dim Responses As List(Of String) = ParseHALResponse(strResponse)


          For j As Integer = 0 To Responses.Count - 1
            ' An error reply anywhere in the batch fails the whole batch. The number after the
            ' first '=' becomes the error index, so "Err=12" gives 12, and anything that does not
            ' parse as an integer gives -1.
            If Responses(j).Contains("Err=") Or Responses(j).Contains("ERR=") Then

              Dim index As Integer
              If Not Integer.TryParse(Responses(j).Substring(Responses(j).IndexOf("="c) + 1), System.Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, index) Then index = -1
              Throw ErrException.Create(index)

            ElseIf Responses(j) = "HUH?" Then
              Throw New HuhException()
            End If
          Next

          ' Checked only after the error scan, so a device error is reported as itself rather than
          ' as a count mismatch.
          If Responses.Count <> .Transactions.Count Then
            If Responses.Count = 0 Then
              Throw New IncorrectResponseException("Incorrect response from " & strCommand & ": expected " & .Transactions.Count & " but got nothing in return.")
            Else
              Throw New IncorrectResponseException(strCommand, .Transactions.Count & " responses ", strResponse)
            End If
          End If

          ' Parsing runs in order and stops at the first failure. When an exception is caught
          ' below, earlier transactions may already hold new values while later ones keep their
          ' old ones.
          For i As Integer = 0 To .Transactions.Count - 1
            .Transactions(i).ParseResponse(Responses(i))
          Next
          ' A good batch ends the lenient start-up phase that Open and ChangeBaudRate switch on.
          _FirstAttempt = False
        Catch ex As Exception
          Trace.Add(ex)

          ' With ThrowExceptions the error reaches the caller at once, with no retry, no
          ' OnException and no channel deactivation.
          If ThrowExceptions Then
            Throw ex
          End If

          ' Only the first failure after Open or a baud change is forgiven. The code waits 250 ms
          ' and drops stale bytes in the receiver so they are not read as replies to the resend,
          ' then retries. The flag is cleared so this happens only once.
          If Me._FirstAttempt Then
            Me.Trace.Add("Suppressed communciation error on first attempt...resending")
            Threading.Thread.Sleep(250)
            Me._Channel.FlushReceiver()
            Me._FirstAttempt = False
            Continue For
          End If

          Dim CommandError As HalCommandException = TryCast(ex, HalCommandException)
          ' Error number 100 is retried without being reported and without deactivating the
          ' channel.
          If Not CommandError Is Nothing AndAlso CommandError.Number = HalCommandException.ErrCode.CommandUnknown Then
            Me.Trace.Add("Suppressed first time Err= response...resending")
            Continue For
          End If

          Dim adex As aiDeviceException = TryCast(ex, aiDeviceException)
          If adex IsNot Nothing Then

            OnException(adex)

          Else
            OnException(New CommunicationException("Unexpected error during communications:" & ex.Message, ex, ExceptionSeverity.Critical))

          End If
          ' Any other failure is reported and the channel deactivated, yet the loop still goes on
          ' to the remaining attempts.
          Me._Channel.DeActivateChannel("Fatal error encountered: " & ex.Message)
          Continue For
        End Try
        ' if we made it this far, then the transmission succeeded
        Return
      Next

      ' Reached only when every attempt threw, because a successful pass returns from inside the
      ' loop.
      _Channel.DeActivateChannel("Maximum retries have been reached and command transmission still produce errors.")
    End With
  End Sub
  ''' <summary>
  ''' Parses a full HAL response and returns a string array
  ''' of all responses.
  ''' </summary>
  ''' <param name="Response">A full HAL-compliant response</param>
  ''' <returns>An array of individual responses as strings</returns>
  ''' <remarks>In the event that there is a problem with the command
  ''' or response, an Exception will be thrown.</remarks>
  Private Function ParseHALResponse(ByVal Response As String) As List(Of String)
    Dim RawResponses As New List(Of [String])

    ' Separate combined responses into individual responses
    Dim last_sep As Integer = 0
    Dim num_quotes As Integer = 0
    ' Splits the combined reply on colons that lie outside quotes, since a colon inside a quoted
    ' string is data. Quotes are counted, so an escaped doubled quote adds two and leaves the
    ' parity unchanged. Example: "a:b":1.5:OK gives three parts: "a:b", 1.5 and OK.
    For i As Integer = 0 To Response.Length - 1
      Dim ch As Char = Response.Chars(i)
      If ch = """"c Then
        num_quotes += 1
      ElseIf ch = ":"c And num_quotes Mod 2 = 0 Then
        RawResponses.Add(Response.Substring(last_sep, i - last_sep))
        last_sep = i + 1
      End If
    Next
    ' An odd quote count means a string was never closed, so none of the parts can be relied on.
    If num_quotes Mod 2 <> 0 Then Throw New CommunicationException("Response string " & Response & " has unterminated quotation mark!", Nothing, ExceptionSeverity.Critical)
    ' A trailing colon adds no empty last part, so "OK:" yields one response, while a leading
    ' colon yields an empty first part. An empty reply yields an empty list.
    If last_sep < Response.Length Then RawResponses.Add(Response.Substring(last_sep, Response.Length - last_sep))
    Return RawResponses
  End Function

  Friend Shared Function ConvertToTransmitString(ByVal Str As String) As String
    ' Wraps text in quotes and doubles any inner quotes, so a"b becomes "a""b". ParseHALResponse
    ' keeps such a string as one part even when it contains colons.
    Return """" & Str.Replace("""", """""") & """"

  End Function

#End Region

#Region "Base aiDevice Implementation"
  Public Overrides ReadOnly Property SerialNumber() As SerialNumber
    Get
      Return Nothing
    End Get
  End Property

  Public Overrides ReadOnly Property UnitID() As UnitID
    Get
      Return Nothing
    End Get
  End Property


  Public Overrides ReadOnly Property DeviceModel() As aiModel
    Get
      Return Nothing
    End Get
  End Property

  Protected Friend Overrides Sub OnException(ByVal Ex As System.Exception)
    If Ex Is Nothing Then Return
    Trace.Add(Ex)
    Dim adex As aiDeviceException = TryCast(Ex, aiDeviceException)
    ' Only an aiDeviceException of Minor severity leaves the channel active. Everything else,
    ' including any exception that is not a device exception, deactivates the channel before the
    ' base class handles it.
    If adex Is Nothing OrElse adex.Severity <> ExceptionSeverity.Minor Then _Channel.DeActivateChannel("Critial exception reported")
    MyBase.OnException(Ex)
  End Sub

#End Region

End Class
End Namespace
