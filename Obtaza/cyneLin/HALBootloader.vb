' Drives a device bootloader over a communication medium. It identifies the model and revision,
' changes the baud rate, streams program text into the bootloader line by line, starts a program
' and can hand the medium over to the started application. The shared Connect and Intercept
' functions first talk to the device through a generic instance or a bare channel and read its
' model number. They then search the executing assembly for a HALBootloader subclass whose
' HALBootloaderAttribute matches, and reopen the medium with an instance of that subclass. Every
' command goes through the inherited Send. Each query turns its reply text into a number, or into
' -1 when it cannot.
Imports Obtaza.aiLibrary

Namespace cyneLin
    ''' <summary>
    ''' Handling classes for specific bootloader models derive from this one and carry a
    ''' HALBootloaderAttribute. Activator.CreateInstance is called with nonPublic True, so a Friend
    ''' parameterless constructor is enough.
    ''' </summary>
    Friend Class HALBootloader
        Inherits HAL.HalDevice

        ''' <summary>
        ''' Set in Open and cleared in Close. _RamTest dereferences it directly, so a RAM test only
        ''' works while the device is open.
        ''' </summary>
        Private _Channel As Channels.Channel = Nothing
        Private _Info As HALBootloaderInfo = Nothing

        ''' <summary>
        ''' The reply to the first model query is discarded. Info is then built from a second model
        ''' query and a revision query.
        ''' </summary>
        Protected Overrides Sub Initialize()

            MyBase.Initialize()

            'Attempt to find out what bootloader this is (immediately after connecting to it. and REALLY
            'quickly, since with most kernels, this is all we'll get to play)
            Send("CGMD", "", False, "Query Bootloader Model#", True, Nothing, False)
            ' Either value is -1 when its reply is empty or not an integer, and Connect treats a
            ' negative value as a failed connection.
            _Info = New HALBootloaderInfo(ModelNumber(), Revision())

        End Sub

        Friend Overrides Sub Open(Medium As CommunicationMedium, _
                          Optional CommunicationChannel As Channels.Channel = Nothing)

            ' A channel passed in by the caller is reused. Otherwise a new channel is created that
            ' reports errors through OnException.
            If CommunicationChannel IsNot Nothing Then
                _Channel = CommunicationChannel
            Else
                'Create a channel for it
                _Channel = New Obtaza.cyneLin.Channels.Channel(AddressOf OnException)
            End If

            MyBase.Open(Medium, _Channel)

        End Sub
        Public Overrides Sub Close()
            MyBase.Close()
            _Channel = Nothing
        End Sub

        Friend Sub New()
            MyBase.New()
        End Sub
        Friend ReadOnly Property Info As HALBootloaderInfo
            Get
                Return _Info
            End Get
        End Property
        ''' <summary>
        ''' Returns a new array on every read. ChangeToMaximumBaudRate uses this list, so an
        ''' override here changes what "maximum" means.
        ''' </summary>
        Public Overrides ReadOnly Property SupportedBaudRates As Integer()
            Get
                'NOTE: At the current time, ALL KERNELS support 9,600 - 115,200
                Return New Integer() {9600, 19200, 38400, 57600, 115200}
            End Get
        End Property
        ''' <summary>
        ''' Picks the largest supported rate; with the list above that is 115200. An empty list
        ''' returns without changing anything.
        ''' </summary>
        Public Overrides Sub ChangeToMaximumBaudRate()

            Dim Rates = SupportedBaudRates
            If Rates.Count <= 0 Then Exit Sub
            Dim MaxBaud As Integer = Rates(0)

            'Iterate looking for the maximum
            For x = 1 To Rates.Count - 1
                If Rates(x) > MaxBaud Then MaxBaud = Rates(x)
            Next

            'Change to the max baud rate
            ChangeBaudRate(MaxBaud)

        End Sub
        Public Overrides Sub ChangeBaudRate(NewBaud As Integer)

            'Bootloaders 3309, 3311
            'Syntax: CCB#               Change baud rate
            '# - Baud rate number 
            '               0 = 9,600
            '               1 = 19,200
            '               2 = 38,400
            '               3 = 57,600
            '               4 = 115,200
            If IsConnected = False Then Exit Sub
            ' When not connected, not active or not on a COM medium, the method returns silently
            ' and neither side's rate changes.
            If IsActive = False Then Exit Sub
            If ConnectedVia.MediumType <> CommunicationMediumType.COM Then Exit Sub

            ' Maps the rate to its command digit, so 38400 sends "CCB2". A rate not in the table
            ' throws before anything is sent, leaving both sides unchanged.
            Dim RateCode As Integer = 0
            Select Case NewBaud
                Case 9600
                    RateCode = 0

                Case 19200
                    RateCode = 1

                Case 38400
                    RateCode = 2

                Case 57600
                    RateCode = 3

                Case 115200
                    RateCode = 4

                Case Else
                    Throw New NotSupportedException("Baud rate not supported")

            End Select

            Send("CCB" & RateCode.ToString, False, False, "Change baud command", False)

            'Wait for the command to completely arrive and execute
            Dim ExecT As New Stopwatch
            ExecT.Start()
            ' Polls every 100 ms while outgoing data is still pending, for about one second at
            ' most. The command therefore leaves at the old rate before the host switches. The
            ' loop always sleeps at least once.
            Do
                Threading.Thread.Sleep(100)
            Loop While IsDataPendingToTransmit And ExecT.ElapsedMilliseconds < 1000

            ' Switches the host side only after the device has been told to switch.
            MyBase.ChangeBaudRate(NewBaud)

            ' Checks the link by querying the model at the new rate. A zero, negative or
            ' unparseable reply raises a critical exception and does not switch back to the old
            ' rate.
            If ModelNumber() <= 0 Then
                Throw New CommunicationException("Communications failed after changing the baud rate to " & _
                                                 NewBaud, Nothing, ExceptionSeverity.Critical)
            End If

        End Sub

        'Base protocol commands
        Public Overridable Function ModelNumber() As Integer
            ' Example: a reply of "3309" gives 3309, while an empty or non-numeric reply gives -1.
            Dim Result As String = Send("CGMD", "", False, "Query Bootloader Model#", True, Nothing, False)
            If Result.Length <= 0 Then Return -1
            Dim i As Integer
            If Integer.TryParse(Result, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, i) = False Then Return -1
            Return i
        End Function
        ''' <summary>
        ''' Returns the raw revision reply; Revision parses the same text with the same -1 fallback.
        ''' </summary>
        Public Overridable Function IDCode() As String
            Return Send("CGRV", "", False, "Query Bootloader Revision#", True, Nothing, False)
        End Function
        Public Overridable Function Revision() As Integer
            Dim v = IDCode()
            If v.Length <= 0 Then Return -1

            Dim i As Integer
            If Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, i) = False Then Return -1
            Return i
        End Function
        ''' <summary>
        ''' Each read sends a new query and builds a new UnitID from the reply.
        ''' </summary>
        Public Overrides ReadOnly Property UnitID As UnitID
            Get
                Return New UnitID(Send("CGPI", "", False, "Query Bootloader UnitID#", True, Nothing, False))
            End Get
        End Property

        ''' <summary>
        ''' Called at the start of every string load so the decoder starts clean before the first
        ''' line arrives.
        ''' </summary>
        Friend Overridable Sub ResetTekHexDecoder()
            Send("CLDP", False, True, "Reset Tek Hex decoder", True)
        End Sub
        ''' <summary>
        ''' The number is appended as decimal text, so program 2 sends "CLF2".
        ''' </summary>
        Public Overridable Sub LoadApplication(ProgramNumber As Integer)
            Send("CLF" & ProgramNumber, False, True, "Bootloader Load Program #" & ProgramNumber, True)
        End Sub
        ''' <summary>
        ''' A file read error is wrapped in a critical CommunicationException with the original as
        ''' the inner exception, and nothing is sent.
        ''' </summary>
        Public Overridable Sub LoadApplication(FileName As String, _
                                               Optional FileDescription As String = "", _
                                               Optional CallBack As TaskProgressCallback = Nothing)

            Dim X As String = Nothing
            Try
                X = IO.File.ReadAllText(FileName)
            Catch ex As Exception
                Throw New CommunicationException("Unable to load DSP application " & FileName & " from file: " & ex.Message, ex, ExceptionSeverity.Critical)
            End Try
            LoadApplicationFromString(X, FileDescription, CallBack)

        End Sub
        Public Overridable Sub LoadApplicationFromString(XFileString As String, _
                                                              Optional FileDescription As String = "", _
                                                              Optional CallBack As TaskProgressCallback = Nothing)

            Try
                ResetTekHexDecoder()

                ' Splits only on CR LF and drops empty lines. Text that uses bare LF line ends
                ' stays as one entry.
                Dim p() As String = XFileString.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

                ' The action text passed to the callback is "Bootloading", followed by the
                ' description when one is given.
                Dim CBAction() As String = New String() {"Bootloading"}

                If FileDescription.Length > 0 Then
                    CBAction(0) &= " " & FileDescription
                End If

                If CallBack IsNot Nothing Then
                    CallBack(0, CBAction)
                End If

                Dim Painter As New Stopwatch
                Painter.Start()

                ' Each line is sent as one command in file order. A failure on any line stops the
                ' load, and the lines after it are not sent.
                For i = 0 To p.Count - 1
                    Send(p(i), False, True, "Bootloading " & FileDescription & " line " & CStr(i + 1), True)

                    ' Progress is reported at most every 250 ms to limit callback traffic.
                    ' Example: with 201 lines, a report at index 50 gives 100×50/200 = 25.
                    If CallBack IsNot Nothing AndAlso _
                        Painter.ElapsedMilliseconds >= 250 Then
                        CallBack(100 * i / (p.Count - 1), CBAction)
                        Painter.Reset()
                        Painter.Start()
                    End If
                Next


                ' On success a final 100 is reported, whether or not any intermediate report was
                ' made.
                If CallBack IsNot Nothing Then
                    CallBack(100, CBAction)
                End If

            Catch ex As Exception
                ' Every failure is wrapped here, including one from ResetTekHexDecoder and one
                ' from the callback.
                Throw New CommunicationException("Unable to DSP application " & FileDescription & " into bootloader: " & ex.Message, ex, ExceptionSeverity.Critical)
            End Try

        End Sub
        ''' <summary>
        ''' Selects the program by number, then starts it through the other overload.
        ''' </summary>
        Public Overridable Function RunApplication(ApplicationNumber As Integer, Optional ConnectToApp As Boolean = False) As aiDevice

            LoadApplication(ApplicationNumber)
            Return RunApplication(ConnectToApp)

        End Function
        ''' <summary>
        ''' Starting requires the reply "GO". Without ConnectToApp the bootloader is closed and
        ''' Nothing is returned. Otherwise the medium is extracted, the thread waits BootTimeout ms
        ''' (4000 by default), and aiDevice.Connect is called on that same medium.
        ''' </summary>
        Public Overridable Function RunApplication(Optional ConnectToApp As Boolean = False, Optional BootTimeout As Integer = 4000) As aiDevice

            'NOTE: We do not need to mess with things like the logic sockets because we
            'didn't touch those in the first place

            If Send("CRPG", "", False, "Bootloader Execute Program", True, Nothing, False) <> "GO" Then
                Throw New CommunicationException("Bootloader was unable to execute the specified program", Nothing, ExceptionSeverity.Critical)
            End If

            'If the user doesn't want to connect to it, they're welcome to return immediately
            If ConnectToApp = False Then
                Close()
                Return Nothing
            End If

            'Otherwise, we want to pass the communication medium to the kernel
            Dim CommMed = CloseAndExtractMedium()

            'We need to give the kernel a chance to initialize itself (so we don't try to connect
            'to it too soon)
            Threading.Thread.Sleep(BootTimeout)

            'Return control back to application programmer
            Return aiDevice.Connect(CommMed)

        End Function
        ''' <summary>
        ''' Uses program number 0 as the default application.
        ''' </summary>
        Public Overridable Function RunDefaultApplication(Optional ConnectToApp As Boolean = False) As aiDevice
            LoadApplication(0)
            Return RunApplication(ConnectToApp)
        End Function


        ''' <summary>
        ''' Opens the medium from its descriptor. On any failure the medium is closed, if it was
        ''' opened, before the exception is rethrown.
        ''' </summary>
        Public Overloads Shared Function Connect(Medium As CommunicationMediumDescriptor) As HALBootloader

            'Connect to a kernel
            Dim CommMed As CommunicationMedium = Nothing
            Try
                CommMed = CommunicationMedium.Connect(Medium)
                Return Connect(CommMed)
            Catch ex As Exception
                If CommMed IsNot Nothing Then CommMed.Close()
                Throw ex
            End Try

        End Function
        ''' <summary>
        ''' A generic instance probes the device with a 500 ms command timeout. Its Info then picks
        ''' the subclass that takes over the medium.
        ''' </summary>
        Friend Overloads Shared Function Connect(Medium As CommunicationMedium) As HALBootloader

            'Initialize the class
            Dim Bootloader As New HALBootloader
            Bootloader.CommandTimeoutMS = 500

            'Open it
            Bootloader.Open(Medium, Nothing)
            ' Or evaluates both sides, and a negative model or a negative revision alone counts as
            ' failure.
            If Bootloader.Info.ModelNumber < 0 Or Bootloader.Info.Revision < 0 Then
                Throw New CommunicationException("Unable to connect to bootloader", Nothing, ExceptionSeverity.Critical)
            End If

            'Find out what model bootloader it is
            Dim BLClass = ClassForBootloaderModel(Bootloader.Info.ModelNumber, Bootloader.Info.Revision)
            If BLClass Is Nothing Then
                Bootloader.Close()
                Throw New CommunicationException("Unable to locate handling class for Bootloader " & Bootloader.Info, Nothing, ExceptionSeverity.Critical)
            End If

            'Create an instance of that class
            Dim r As HALBootloader = Activator.CreateInstance(BLClass, True)
            r.Open(Bootloader.CloseAndExtractMedium, Nothing)
            Bootloader = Nothing

            Return r

        End Function


        ''' <summary>
        ''' Bootloaders report no device model.
        ''' </summary>
        Public Overrides ReadOnly Property DeviceModel As aiModel
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Requires both model and revision to match exactly. It returns the first match in
        ''' GetTypes order, or Nothing when no subclass matches. Inherited attributes are included
        ''' because GetCustomAttributes is called with True.
        ''' </summary>
        Private Shared Function ClassForBootloaderModel(ModelNumber As Integer, Revision As Integer) As Type

            Dim ProgAssembly = Reflection.Assembly.GetExecutingAssembly
            'Iterate over every type in the assembly
            For Each MyType In ProgAssembly.GetTypes

                If MyType.IsClass = False Then Continue For
                If MyType.IsSubclassOf(GetType(HALBootloader)) = False Then Continue For

                'Iterate over the custom attributes in this class
                For Each q In MyType.GetCustomAttributes(True)
                    Dim q2 = TryCast(q, HALBootloaderAttribute)

                    If q2 IsNot Nothing Then
                        With q2.Info
                            If .ModelNumber = ModelNumber And .Revision = Revision Then
                                'Found it!
                                Return MyType
                            End If
                        End With
                    End If

                Next

            Next

            Return Nothing

        End Function
        ''' <summary>
        ''' Opens a bare channel and resends the model query every RetransmissionInterval ms until
        ''' TimeoutMs runs out. The first four-character numeric reply picks a subclass by model
        ''' number alone; unlike ClassForBootloaderModel, the revision is not checked. The function
        ''' returns Nothing when no subclass is found or the new instance fails to open.
        ''' </summary>
        Friend Shared Function Intercept(Medium As CommunicationMedium, _
                                         Optional TimeoutMs As Integer = 10000, _
                                         Optional RetransmissionInterval As Integer = 150) As HALBootloader

            'This function causes the bootloader to "lock up" and gives us up to
            'a second to do what we want to do.
            Dim ThisChannel As New Channels.Channel(Nothing)
            With ThisChannel
                ' Unsolicited responses are allowed so that replies to the repeated queries can be
                ' read as they arrive.
                .AllowUnsolicitedResponses = True
                .Open(Medium)
            End With
            Dim FoundIt As Boolean = False
            Dim ClassType As Type = Nothing

            Try
                With ThisChannel

                    Dim OverallWatch As New Stopwatch
                    Dim RetransWatch As New Stopwatch
                    OverallWatch.Start()
                    RetransWatch.Start()

                    'Send the intercept command the first time
                    .SendCommand("CGMD", False, "Intercept bootloader", Channels.Communication.AttributeFlags.None)

                    'While we still have time to intercept the bootloader
                    Do While OverallWatch.ElapsedMilliseconds < TimeoutMs

                        If .ResponseCount > 0 Then
                            'Check for a response
                            For resp = 0 To .ResponseCount - 1
                                Dim QR = .GetResponse(resp)
                                ' Only four-character numeric replies are considered, such as
                                ' "3309"; any other response is skipped.
                                If QR IsNot Nothing AndAlso _
                                    IsNumeric(QR.ResponseText) And QR.ResponseText.Length = 4 Then
                                    'Whether we found it or not, terminate
                                    Dim ModelNumber As Integer = Integer.Parse(QR.ResponseText, Globalization.CultureInfo.InvariantCulture)

                                    'Search for the class to handle it
                                    Dim ProgAssembly = Reflection.Assembly.GetExecutingAssembly
                                    For Each t In ProgAssembly.GetTypes
                                        If t.IsSubclassOf(GetType(HALBootloader)) Then

                                            For Each attr As Attribute In t.GetCustomAttributes(True)
                                                Dim ba = TryCast(attr, HALBootloaderAttribute)
                                                If ba IsNot Nothing Then
                                                    If ModelNumber = ba.Info.ModelNumber Then
                                                        ClassType = t
                                                        FoundIt = True

                                                        ' Leaves the attribute loop, the type loop, the
                                                        ' response loop and the Do loop in one jump once a
                                                        ' class is found.
                                                        GoTo CompletedModelSearch

                                                    End If
                                                End If
                                            Next attr

                                        End If
                                    Next t

                                    'When we get down here, then we failed to locate the handling class
                                    If ClassType Is Nothing Then Throw New CommunicationException("Unable to locate class to handle bootloader model " & QR.ResponseText, Nothing, ExceptionSeverity.Critical)

                                End If
                            Next
                        End If

                        ' With the defaults of 150 ms and 10000 ms, this resends the query roughly
                        ' 66 times before giving up.
                        If RetransWatch.ElapsedMilliseconds > RetransmissionInterval Then

                            'We haven't located it yet, send our query again
                            'At an apparent 125 baud, it is safe to send it every 150ms
                            RetransmissionInterval = RetransmissionInterval

                            .SendCommand("CGMD", False, "Intercept bootloader", Channels.Communication.AttributeFlags.None)
                            RetransWatch.Reset() : RetransWatch.Start()

                        End If

                    Loop

CompletedModelSearch:

                End With

            Catch ex As Exception
                'Terminate gracefully if we can't find it
            End Try


            ' Any exception during the search, including the no-handling-class exception above, is
            ' caught by the empty Catch while FoundIt is still False, so the function ends here
            ' with Nothing.
            If FoundIt = False Then
                ThisChannel.Close()
                ThisChannel = Nothing
                Return Nothing
            End If

            'Give the bootloader a chance to resume normal execution
            Threading.Thread.Sleep(2000)

            'Connect to the intercepted bootloader
            ThisChannel.FlushReceiver()
            ' Before this, a 2000 ms pause and a receiver flush discard anything still buffered,
            ' so the new instance does not see earlier replies.
            Dim r As HALBootloader = Activator.CreateInstance(ClassType, True)

            ' If opening fails, the instance is closed and Nothing is returned; the exception does
            ' not reach the caller.
            Try
                r.Open(ThisChannel.CloseAndExtractMedium, Nothing)
            Catch ex As Exception
                r.Close()
                r = Nothing
            End Try

            ' The channel is closed only after its medium has been extracted and handed to the new
            ' instance.
            ThisChannel.Close()
            ThisChannel = Nothing

            Return r

        End Function

        'RAM Tests for booloaders which support automatic RAM testing
        Protected Function _RamTest(Optional ByRef Failure As String = "") As Boolean

            ' Results arrive after the command without a matching request, so unsolicited
            ' responses must be accepted.
            _Channel.AllowUnsolicitedResponses = True
            Send("CTRA", False, False, "RAM TEST", True)

            'Commence RAM test
            Dim CurrentTest As Integer = 1
            With _Channel
                Dim RTTimer As New Stopwatch
                RTTimer.Start()
                ' The whole sequence gets 8000 ms, during which each reply read counts as one test
                ' result.
                Do While RTTimer.ElapsedMilliseconds < 8000

                    If .ResponseCount > 0 Then

                        Dim parsed_resp = .GetResponse(0)
                        Select Case parsed_resp.ResponseText
                            Case "PASS"
                                'We are done with this test!

                            Case "FAIL"
                                'We failed a RAM test, report it
                                .FlushReceiver()
                                ' The failing test number selects the message returned through the
                                ' ByRef Failure argument, for example "Address scan RAM Test
                                ' failed" for test 2.
                                Select Case CurrentTest
                                    Case 1
                                        Failure = "Quick RAM Test failed"

                                    Case 2
                                        Failure = "Address scan RAM Test failed"

                                    Case 3
                                        Failure = "Psuedo-random data RAM Test failed"

                                    Case Else
                                        Failure = "RAM test " & CurrentTest & " Failed"
                                End Select
                                Return False

                            ' Any reply other than PASS or FAIL flushes the receiver and throws
                            ' instead of counting as a result.
                            Case Else
                                .FlushReceiver()
                                Throw New IncorrectResponseException("Invalid response from RAM test. Expected PASS or FAIL but got " & parsed_resp.ResponseText)

                        End Select
                        CurrentTest += 1
                    End If

                    ' A third PASS brings the counter to 4 and ends the test successfully.
                    If CurrentTest >= 4 Then
                        'We passed all the RAM tests
                        Return True
                    End If

                Loop

                .FlushReceiver()

                ' A timeout throws only when fewer than two results arrived. With exactly two PASS
                ' replies the counter is 3, and the method falls through and returns True.
                If CurrentTest < 3 Then Throw New TimeoutException("Timeout while waiting for RAM test to complete")
            End With

            Return True

        End Function

    End Class


End Namespace
