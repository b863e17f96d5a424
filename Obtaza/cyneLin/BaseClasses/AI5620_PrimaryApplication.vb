' Base class for AI5620 device applications, built on a ChannelMarkII channel. Open stores the
' channel, and Initialize later uses it, so Open must run first. Initialize silences and flushes
' the channel and registers handlers for three sub-channels. It then resets script state and, for
' one exact runtime type, restarts the heartbeat. Each handler decodes its packet and passes the
' result to an empty overridable hook (OnAsyncString, OnFSKMessageData, OnStatusUpdate), which
' subclasses override to use the data. The class also holds parameter, event, scheduler and port
' enums, and an exception factory for device error bits.
Imports Obtaza.aiLibrary
Imports Obtaza.cyneLin.BaseClasses
Imports Obtaza.cyneLin.Channels

Namespace cyneLin.BaseClasses

    ''' <summary>
    ''' The class is abstract and subclasses get decoded device data by overriding the three empty
    ''' hooks below.
    ''' </summary>
    <AI5620_Primary_App()> _
    Public MustInherit Class AI5620_PrimaryApplication
        Inherits AI5620

        ''' <summary>
        ''' Assigned only in Open and read by Initialize, so it is Nothing until Open has run.
        ''' </summary>
        Private _Channel As ChannelMarkII
        ''' <summary>
        ''' Set only by CreateCapabilities, so GetCapabilities and Capabilities return Nothing
        ''' before that call.
        ''' </summary>
        Private _Capabilities As AI5620Capabilities

        ''' <summary>
        ''' Returns the cached object rather than building a new one, so it reflects the last
        ''' CreateCapabilities call.
        ''' </summary>
        Friend Overrides Function GetCapabilities() As ICapabilities
            Return _Capabilities
        End Function

        ''' <summary>
        ''' Builds capabilities from the firmware descriptor alone (Device is not used) and caches
        ''' them for both getters.
        ''' </summary>
        Protected Overrides Function CreateCapabilities(ByVal Device As HALFirmwareDevice, ByVal Info As HALFirmwareDescriptor) As ICapabilities
            _Capabilities = New AI5620Capabilities(Info)
            Return _Capabilities
        End Function

        ''' <summary>
        ''' Typed view of the same cached object that GetCapabilities returns as ICapabilities.
        ''' </summary>
        Public ReadOnly Property Capabilities() As AI5620Capabilities
            Get
                Return _Capabilities
            End Get
        End Property

        ''' <summary>
        ''' Protected, so instances come only from subclasses.
        ''' </summary>
        Protected Sub New()
        End Sub

#Region " Physical COntrol "

        ''' <summary>
        ''' Uses the caller's channel when one is given; otherwise it creates a ChannelMarkII that
        ''' reports errors through OnException. The channel is then handed to the base Open.
        ''' </summary>
        Friend Overrides Sub Open(ByVal Medium As CommunicationMedium, _
                                  Optional ByVal CommunicationChannel As Channels.Channel = Nothing)

            If CommunicationChannel Is Nothing Then
                _Channel = New ChannelMarkII(AddressOf OnException)
            Else
                ' DirectCast throws InvalidCastException if the supplied channel is not a
                ' ChannelMarkII.
                _Channel = DirectCast(CommunicationChannel, ChannelMarkII)
            End If

            ' _Channel is stored before this call, so it is already set for whatever the base Open
            ' goes on to do.
            MyBase.Open(Medium, _Channel)
        End Sub

        ''' <summary>
        ''' Adds nothing to the base Close, and _Channel is not cleared here.
        ''' </summary>
        Public Overrides Sub Close()

            MyBase.Close()
        End Sub

#End Region

#Region " Initialization "

        ''' <summary>
        ''' After base initialization, and unless the device is corrupted, this resets things in
        ''' order: heartbeat off, channel quiet and flushed, handlers registered, scripts stopped,
        ''' then the heartbeat possibly restarted.
        ''' </summary>
        Protected Overrides Sub Initialize()

            MyBase.Initialize()

            ' A corrupted device skips everything below, so no sub-channel handler is registered
            ' and the heartbeat is not touched.
            If IsCorrupted Then Return

            ' Stop the heartbeat because we cannot gurantee sync when initialization occurs
            StopHeartBeat()

            ' Relies on _Channel from Open; if Open was never called, the first call here raises a
            ' NullReferenceException.
            With _Channel

                ' Must shut up channel first.
                .ShutUp()
                ' Waits 250 ms between silencing and flushing, so the flush also clears anything
                ' that arrived during the pause.
                System.Threading.Thread.Sleep(250)
                .FlushReceiver()

                ' Setup all of the sub-channels that we can use

                .CreateSubChannel(_PortMap.Status_Packet, 0, "Status packets", AddressOf OnStatusPacket)
                ' Ports 3, 4 and 7 from _PortMap are bound to OnStatusPacket, OnAsyncStringPacket
                ' and OnFSKMessage; the other _PortMap ports get no handler here.
                .CreateSubChannel(_PortMap.Async_String, 0, "Script messages", AddressOf OnAsyncStringPacket)
                .CreateSubChannel(_PortMap.FSK_Message, 0, "FSK message", AddressOf OnFSKMessage)

            End With


            ' Easiest way to init the scripting object
            Scripting.StopAllScripts(False)

            ' Start the heartbeat - only if 5620
            If GetType(AI5620_Primary_App) Is Me.GetType() Then
                ' Runs only when Me.GetType() equals AI5620_Primary_App exactly. Any other runtime
                ' type, including one derived from it, is left with the heartbeat stopped by
                ' StopHeartBeat above.
                StartHeartBeat(250, 1)
            End If


        End Sub

#End Region

#Region " Updated Parameter Transmitter "

        ''' <summary>
        ''' Decodes the payload as ASCII text and hands it to OnAsyncString, which may rewrite the
        ''' trace label through its ByRef argument before the label is stored on the packet.
        ''' </summary>
        Private Sub OnAsyncStringPacket(ByVal P As Packet)
            Dim PX As PacketDataMarkII = TryCast(P, PacketDataMarkII)
            ' Packets of any other type are ignored silently.
            If PX Is Nothing Then Return
            With PX
                ' Empty payloads are dropped without calling the hook.
                If .Payload.Length <= 0 Then Return
                ' ASCII decoding turns every byte above 127 into '?'.
                Dim S As String = System.Text.Encoding.ASCII.GetString(.Payload)

                Dim TraceIt As String = "Async String:" & S
                OnAsyncString(S, TraceIt)
                ' Assigned after the hook, so any change an override makes to TraceIt is what the
                ' packet keeps.
                P.TraceName = TraceIt
            End With
        End Sub

        ''' <summary>
        ''' Empty hook. TraceName arrives as "Async String:" plus the text, and whatever it holds on
        ''' return becomes the packet's trace name.
        ''' </summary>
        Friend Overridable Sub OnAsyncString(ByVal Contents As String, ByRef TraceName As String)

        End Sub

#End Region

#Region " FSK Messages "

        ''' <summary>
        ''' Bytes 0-3 of the payload are the data index and bytes 4-7 the reference number. The rest
        ''' are two-byte items, of which only the first byte of each is kept.
        ''' </summary>
        Private Sub OnFSKMessage(ByVal P As Packet)
            Dim PX As PacketDataMarkII = TryCast(P, PacketDataMarkII)
            If PX Is Nothing Then Return
            With PX
                .TraceName = "FSK message data packet"

                ' Eight bytes are needed for the two Int32 headers; a shorter packet is a critical
                ' error, not a silent drop.
                If .Payload.Length < 8 Then Throw New CommunicationException("FSK data packet is too short", Nothing, ExceptionSeverity.Critical)

                Dim DataIndex As Integer = BitConverter.ToInt32(.Payload, 0)
                Dim Refnum As Integer = BitConverter.ToInt32(.Payload, 4)
                Dim NumData As Integer = .Payload.Length - 8
                ' The data section must split into whole two-byte items, so an odd byte count is a
                ' critical error.
                If NumData Mod 2 <> 0 Then Throw New CommunicationException("uneven number of data bytes received in data packet", Nothing, ExceptionSeverity.Critical)
                ' Integer division, so NumData now counts items rather than bytes.
                NumData \= 2
                .TraceName = "FSK message data [ Refnum " & Refnum & " Index " & DataIndex & " Length " & NumData & "]"

                ' Example: a 14-byte payload leaves 6 data bytes, so NumData becomes 3 and Data
                ' takes payload bytes 8, 10 and 12. With exactly 8 bytes, NumData is 0, Data(-1)
                ' makes an empty array and the hook still runs.
                Dim Data(NumData - 1) As Byte
                For G As Integer = 0 To NumData - 1
                    Data(G) = .Payload(8 + 2 * G)
                Next

                ' The header values and the reduced byte array go to the subclass hook.
                OnFSKMessageData(Refnum, DataIndex, Data)
            End With
        End Sub

        ''' <summary>
        ''' Empty hook; Data can be a zero-length array.
        ''' </summary>
        Friend Overridable Sub OnFSKMessageData(ByVal ReferenceNumber As Integer, ByVal DataIndex As Integer, ByVal Data() As Byte)

        End Sub

#End Region

#Region " Status Management "

        ''' <summary>
        ''' Reads a fixed layout of 4-byte fields into a StatusUpdate, labels the packet for tracing
        ''' and passes the result to OnStatusUpdate.
        ''' </summary>
        Private Sub OnStatusPacket(ByVal P As Packet)
            Dim PX As PacketDataMarkII = TryCast(P, PacketDataMarkII)
            If PX Is Nothing Then Return
            P.TraceName = "Status packet "

            With PX
                ' At least 148 bytes are required, although the last field read ends at byte 128;
                ' bytes beyond that are not read here.
                If .Payload.Length < 148 Then Throw New CommunicationException("Status packet is of invalid length " & .Payload.Length, Nothing, ExceptionSeverity.Critical)

                ' Assignment replaces any flags the packet already had with Polling alone.
                .Attributes = Channels.Communication.AttributeFlags.Polling

                ' A structure, so Nothing yields a zeroed value that the block below fills. The
                ' offsets in its comments are byte positions, and every field after the two status
                ' words is turned into a Double by C31.C31toIEEE before any unit conversion.
                Dim Update As StatusUpdate = Nothing
                With Update
                    '0 Status_A
                    .Status_A = CType(BitConverter.ToInt32(PX.Payload, 0), StatusUpdate.eStatusA)
                    '4 Status_B
                    .Status_B = CType(BitConverter.ToInt32(PX.Payload, 4), StatusUpdate.eStatusB)
                    '8 Status_TimerA
                    .Timer_A = C31.C31toIEEE(PX.Payload, 8)

                    '12 Status_TimerB
                    .Timer_B = C31.C31toIEEE(PX.Payload, 12)

                    '16 Status_TimerC
                    .Timer_C = C31.C31toIEEE(PX.Payload, 16)

                    '20 Status_Level
                    .Measure_Level = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 20)))
                    '24 Status_FilteredLevel
                    .Measure_FilteredLevel = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 24)))

                    '28 Status_NotchLevel
                    .Measure_NotchLevel = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 28)))

                    '32 Status_Freq
                    .Measure_Freq = Frequency.InHz(C31.C31toIEEE(PX.Payload, 32))

                    '36 Status_LineVoltage
                    .Measure_LineVoltage = DCVoltage.InVolts(C31.C31toIEEE(PX.Payload, 36))

                    '40 Status_LoopCurrent
                    .Measure_LoopCurrent = DCCurrent.InMilliAmps(C31.C31toIEEE(PX.Payload, 40))

                    '44 Status_CMVoltage
                    .Measure_CMVoltage = DCVoltage.InVolts(C31.C31toIEEE(PX.Payload, 44))

                    '48 Status_LineVoltageRMS
                    .Measure_LineVoltageRMS = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 48)))

                    '52 Status_LoopCurrentRMS
                    .Measure_LoopCurrentRMS = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 52)))

                    '56 Status_CMVoltageRMS
                    .Measure_CMVoltageRMS = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 56)))

                    '60 Status_TIPVoltageRMS
                    .Measure_TipVoltageRMS = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 60)))

                    '64 Status_RingVoltageRMS
                    .Measure_RingVoltageRMS = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 64)))

                    '68 Status_LastTimerA
                    .Last_TimerA = C31.C31toIEEE(PX.Payload, 68)

                    '72 Status_MaxLevel
                    .Max_Measure_Level = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 72)))

                    '76 Status_MinLevel
                    .Min_Measure_Level = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 76)))

                    '80 Status_MaxFilteredLevel
                    .Max_Measure_FilteredLevel = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 80)))

                    '84 Status_MinFilteredLevel
                    .Min_Measure_FilteredLevel = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 84)))

                    '88 Status_MaxNotchLevel
                    .Max_Measure_NotchLevel = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 88)))

                    '92 Status_MinNotchLevel
                    .Min_Measure_NotchLevel = SignalLevel.InVrms(SafeSqrt(C31.C31toIEEE(PX.Payload, 92)))

                    '96 Status_MaxFreq
                    .Max_Measure_Freq = Frequency.InHz(C31.C31toIEEE(PX.Payload, 96))

                    '100 Status_MinFreq
                    .Min_Measure_Freq = Frequency.InHz(C31.C31toIEEE(PX.Payload, 100))

                    '104 Status_MaxLineVoltage
                    .Max_Measure_LineVoltage = DCVoltage.InVolts(C31.C31toIEEE(PX.Payload, 104))

                    '108 Status_MinLineVoltage
                    .Min_Measure_LineVoltage = DCVoltage.InVolts(C31.C31toIEEE(PX.Payload, 108))

                    '112 Status_MaxLoopCurrent
                    .Max_Measure_LoopCurrent = DCCurrent.InMilliAmps(C31.C31toIEEE(PX.Payload, 112))

                    '116 Status_MinLoopCurrent
                    .Min_Measure_LoopCurrent = DCCurrent.InMilliAmps(C31.C31toIEEE(PX.Payload, 116))

                    '120 Status_MaxCMVoltage
                    .Max_Measure_CMVoltage = DCVoltage.InVolts(C31.C31toIEEE(PX.Payload, 120))

                    '124 Status_MinCMVoltage
                    .Min_Measure_CMVoltage = DCVoltage.InVolts(C31.C31toIEEE(PX.Payload, 124))

                End With

                ' The trace summary uses LineState and the four main readings; underscores in the
                ' state name become spaces, so On_Hook shows as "On Hook".
                P.TraceName &= "[ " & Update.LineState.ToString.Replace("_"c, " "c) & " V=" & Update.Measure_LineVoltage & " I=" & Update.Measure_LoopCurrent & " Level=" & Update.Measure_Level & " @ " & Update.Measure_Freq & " ]"
                ' A Timer_A below the value from offset 68 only adds a rollover note to the trace,
                ' and the update is still delivered unchanged.
                If Update.Timer_A < Update.Last_TimerA Then
                    P.TraceName &= " [Timer Rollover]"
                End If

                ' The structure is passed by value, so changes an override makes to it do not come
                ' back here.
                OnStatusUpdate(Update)
            End With
        End Sub

        ''' <summary>
        ''' Used for the level fields, so raw values are treated as squared levels. A raw 4.0
        ''' becomes 2 Vrms, and zero or any negative raw value becomes 0 instead of the NaN
        ''' Math.Sqrt gives for negatives.
        ''' </summary>
        Private Function SafeSqrt(ByVal Value As Double) As Double
            If Value <= 0 Then Return 0
            Return Math.Sqrt(Value)
        End Function

        ''' <summary>
        ''' Empty hook; receives one copy per decoded status packet.
        ''' </summary>
        Friend Overridable Sub OnStatusUpdate(ByVal S As StatusUpdate)
            ' Nothing to do here
        End Sub

        ''' <summary>
        ''' One status packet as decoded: two bit-flag words, three timers, current readings and
        ''' min/max readings. Its properties interpret Status_A only.
        ''' </summary>
        Friend Structure StatusUpdate

            ''' <summary>
            ''' Bit masks for Status_A. LineState0 and LineState1 together encode the line state
            ''' that LineState reads.
            ''' </summary>
            Friend Enum eStatusA As Integer
                ErrFlags = &H1
                HookSwitch = &H2
                LineRev = &H4
                LineState0 = &H8
                LineState1 = &H10
                LineStateIndeterminate = &H20
                Ringing = &H40
                DTMF = &H80
                FSK = &H100
                RXClipping = &H200
                VoltageProtect = &H400
                PowerProtect = &H800
                Termination = &H1000
                TXClipping = &H2000
                Capturing = &H4000
                Xfer = &H8000
            End Enum

            ''' <summary>
            ''' Bit masks for Status_B; none of this structure's properties test them.
            ''' </summary>
            Friend Enum eStatusB As Integer
                Noise = &H1
                ToneA = &H2
                ToneB = &H4
                ToneC = &H8
                ToneD = &H10
                FSKGen = &H20
                DTMFGen = &H40
                Pulse = &H80
                Playback = &H100
                VTP1 = &H200
                VTP2 = &H400
                VTP3 = &H800
                VTP4 = &H1000
                VTP5 = &H2000
                VTP6 = &H4000
                VTPError = &H8000
            End Enum

            Public Status_A As eStatusA
            Public Status_B As eStatusB
            ''' <summary>
            ''' The timers are raw Doubles with no unit conversion, unlike the measurement fields.
            ''' </summary>
            Public Timer_A As Double
            Public Timer_B As Double
            Public Timer_C As Double
            Public Measure_Level As SignalLevel
            Public Measure_FilteredLevel As SignalLevel
            Public Measure_NotchLevel As SignalLevel
            Public Measure_Freq As Frequency
            Public Measure_LineVoltage As DCVoltage
            Public Measure_LoopCurrent As DCCurrent
            Public Measure_CMVoltage As DCVoltage
            Public Measure_LineVoltageRMS As SignalLevel
            Public Measure_LoopCurrentRMS As SignalLevel
            Public Measure_CMVoltageRMS As SignalLevel
            Public Measure_TipVoltageRMS As SignalLevel
            Public Measure_RingVoltageRMS As SignalLevel
            ''' <summary>
            ''' Compared against Timer_A only to add a rollover note to the trace.
            ''' </summary>
            Public Last_TimerA As Double
            Public Max_Measure_Level As SignalLevel
            Public Min_Measure_Level As SignalLevel
            Public Max_Measure_FilteredLevel As SignalLevel
            Public Min_Measure_FilteredLevel As SignalLevel
            Public Max_Measure_NotchLevel As SignalLevel
            Public Min_Measure_NotchLevel As SignalLevel
            Public Max_Measure_Freq As Frequency
            Public Min_Measure_Freq As Frequency
            Public Max_Measure_LineVoltage As DCVoltage
            Public Min_Measure_LineVoltage As DCVoltage
            Public Max_Measure_LoopCurrent As DCCurrent
            Public Min_Measure_LoopCurrent As DCCurrent
            Public Max_Measure_CMVoltage As DCVoltage
            Public Min_Measure_CMVoltage As DCVoltage

            ''' <summary>
            ''' LineState0 counts 1 and LineState1 counts 2. For example, Status_A = &amp;H18 sets
            ''' both, so C = 3 and the result is On_Hook, while &amp;H10 alone gives 2, which is
            ''' Off_Hook.
            ''' </summary>
            ReadOnly Property LineState() As Telephone_Line_State
                Get
                    Dim C As Integer = 0
                    If (Me.Status_A And eStatusA.LineState0) <> 0 Then C += 1
                    If (Me.Status_A And eStatusA.LineState1) <> 0 Then C += 2

                    Select Case C
                        Case 0
                            Return Telephone_Line_State.Disconnected

                        Case 1
                            Return Telephone_Line_State.In_Use

                        Case 2
                            Return Telephone_Line_State.Off_Hook

                        ' Only C = 3 reaches here, since two bits give at most 3.
                        Case Else
                            Return Telephone_Line_State.On_Hook

                    End Select
                End Get
            End Property

            ''' <summary>
            ''' Each of these properties tests a single Status_A bit; other bits such as
            ''' LineStateIndeterminate have no property.
            ''' </summary>
            ReadOnly Property IsVoltageProtectionActive() As Boolean
                Get
                    Return (Me.Status_A And eStatusA.VoltageProtect) <> 0
                End Get
            End Property

            ReadOnly Property IsPowerProtectionActive() As Boolean
                Get
                    Return (Me.Status_A And eStatusA.PowerProtect) <> 0
                End Get
            End Property

            ReadOnly Property IsRingingDetected() As Boolean
                Get
                    Return (Me.Status_A And eStatusA.Ringing) <> 0
                End Get
            End Property

            ReadOnly Property IsReceiverClipping() As Boolean
                Get
                    Return (Me.Status_A And eStatusA.RXClipping) <> 0
                End Get
            End Property

            ReadOnly Property IsTransmitterClipping() As Boolean
                Get
                    Return (Me.Status_A And eStatusA.TXClipping) <> 0
                End Get
            End Property

        End Structure


#End Region

#Region " UPDIndex "

        ''' <summary>
        ''' Values are explicit and leave gaps (for example 9-19 and 125-130), so each member must
        ''' keep its exact number.
        ''' </summary>
        Protected Enum UPDIndex
            Unit_Parameter_Data_Version = 8

            Num_SDRAM_Columns = 20
            Num_SDRAM_Rows = 21

            Num_Complex_Impedances_Installed = 30
            Complex_Impedance1_C1 = 31
            Complex_Impedance1_R1 = 32
            Complex_Impedance1_R2 = 33
            Complex_Impedance2_C1 = 34
            Complex_Impedance2_R1 = 35
            Complex_Impedance2_R2 = 36
            Complex_Impedance3_C1 = 37
            Complex_Impedance3_R1 = 38
            Complex_Impedance3_R2 = 39
            Complex_Impedance1_Name = 40
            Complex_Impedance2_Name = 41
            Complex_Impedance3_Name = 42

            Fax_Modem_Capabilities = 50
            Fax_Modem_Manufacturer = 51
            Fax_Modem_Model = 52
            Fax_Modem_Serial = 53
            Fax_Model_InterfaceMode = 54
            Num_Ringing_Loads = 60
            Ringing_Loads_Available = 61
            Fixed_Resistive_Termination_Nominal = 70
            Fixed_Resistive_Termination_Measured = 71

            ' magical numbers for serial number offsets
            BNC_Input_Gain = 100
            BNC_Output_Gain = 101
            Crystal_Frequency_Error = 102
            High_Range_Voltage_Offset = 103
            High_Range_Voltage_Gain = 104
            Low_Range_Voltage_Offset = 105
            Low_Range_Voltage_Gain = 106
            High_Range_Current_Offset = 107
            High_Range_Current_Gain = 108
            Low_Range_Current_Offset = 109
            Low_Range_Current_Range = 110
            Tip_Voltage_Offset = 111
            Tip_Voltage_Gain = 112
            Off_Hook_DC_Resistance_Offset = 113
            Off_Hook_DC_Resistance_Gain = 114
            On_Hook_DC_Resistance_Offset = 115
            On_Hook_DC_Resistance_Gain = 116
            AC_Resistance_Offset = 117
            AC_Resistance_Gain = 118

            TBR_Trim = 119
            ZR_Trim = 120
            Optional_Trim = 121

            RX_Gain = 122
            TX_Gain = 123
            BNC_Output_Offset = 124

            RX_Compensation_Filter_Enable = 131
            RX_Comp_Filter_B0 = 132
            RX_Comp_Filter_B1 = 133
            RX_Comp_Filter_B2 = 134
            RX_Comp_Filter_A1 = 135
            RX_Comp_Filter_A2 = 136
            TX_Compensation_Filter_Enable = 137
            TX_Comp_Filter_B0 = 138
            TX_Comp_Filter_B1 = 139
            TX_Comp_Filter_B2 = 140
            TX_Comp_Filter_A1 = 141
            TX_Comp_Filter_A2 = 142
            RX_Gain_High_Gain = 143
            AC_Termination_Voltage_Offset = 144
            AC_Termination_Voltage_Gain = 145
            TX_Clipping_Offset = 146
            TX_Clipping_Gain = 147

        End Enum

#End Region

#Region " Exceptions "

        ''' <summary>
        ''' A device error wrapped as an exception. The constructor is private, so instances come
        ''' only from FromErrorCode.
        ''' </summary>
        Public Class SystemErrorException
            Inherits aiDeviceException

            ''' <summary>
            ''' Holds the error bit passed to FromErrorCode, not the sub-code.
            ''' </summary>
            Public ReadOnly ErrorCode As Integer

            ''' <summary>
            ''' The error bits that carry a sub-code, which FromErrorCode reads.
            ''' </summary>
            Public Enum ErrorInfo
                Ext_Hop = 6
                Arguments_Invalid = 7
            End Enum

            ''' <summary>
            ''' Severity defaults to Critical; only some cases in FromErrorCode pass Minor.
            ''' </summary>
            Private Sub New(ByVal Code As Integer, ByVal Msg As String, _
                            Optional ByVal Severity As ExceptionSeverity = ExceptionSeverity.Critical)
                MyBase.New(Msg, Severity)
                ErrorCode = Code
            End Sub

            ''' <summary>
            ''' There is no space after the colon, so a message reads "AI-5620 reported a system
            ''' error:No startup script detected."
            ''' </summary>
            Public Overrides ReadOnly Property Message() As String
                Get
                    Return "AI-5620 reported a system error:" & MyBase.Message
                End Get
            End Property

            ''' <summary>
            ''' SubCode is used only for bits 6 and 7. Bit 5 returns Nothing, and throwing that
            ''' result would raise a NullReferenceException.
            ''' </summary>
            Public Shared Function FromErrorCode(ByVal ErrorBit As Integer, _
                                                  Optional ByVal SubCode As Integer = -1) As SystemErrorException
                Select Case ErrorBit
                    Case 0
                        Return New SystemErrorException(ErrorBit, _
                                                        "No unit parameter data file found in flash memory.")

                    Case 1
                        Return New SystemErrorException(ErrorBit, _
                                                        "UnitID mismatch. The UnitID in flash does not match the value read from hardware.")

                    Case 2
                        Return New SystemErrorException(ErrorBit, _
                                                        "Calibration corrupted. One or more calibration items are missing.")

                    Case 3
                        Return New SystemErrorException(ErrorBit, _
                                                        "No startup script detected.")

                    Case 4
                        Return New SystemErrorException(ErrorBit, _
                                                        "No reset script present")

                    Case 5
                        Return Nothing

                    Case 6
                        ' For bit 6, sub-codes 1-4 stay Critical, while any other sub-code,
                        ' including the default -1, becomes Minor and shows the number itself.
                        Dim Msg As String = "USB receive error - "
                        Select Case SubCode
                            Case 1
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Command buffer overflow")

                            Case 2
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Packet timeout")

                            Case 3
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Unsupported packet type")

                            Case 4
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Unsupported packet port")
                            Case Else
                                Return New SystemErrorException(ErrorBit, _
                                                                "USB receive error (device) " & SubCode, ExceptionSeverity.Minor)

                        End Select

                    Case 7
                        ' Every bit-7 result is Minor, whatever the sub-code.
                        Dim Msg As String = "USB transmit error (device) - "
                        Select Case SubCode
                            Case 1
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Response buffer overflow", ExceptionSeverity.Minor)

                            Case 2
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Can't send HOP data, still busy", ExceptionSeverity.Minor)

                            Case 3
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Can't send packet - port still busy", ExceptionSeverity.Minor)

                            Case 4
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Unsupported packet port", ExceptionSeverity.Minor)

                            Case 5
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Packet type/port not enumerated", ExceptionSeverity.Minor)

                            Case 6
                                Return New SystemErrorException(ErrorBit, _
                                                                Msg & "Packet timeout", ExceptionSeverity.Minor)
                            Case Else
                                Return New SystemErrorException(ErrorBit, _
                        "USB transmit error (device) " & SubCode, ExceptionSeverity.Minor)

                        End Select

                    ' Bits 8 and 9 are Minor, while bits 0-4, 10 and unknown bits stay Critical.
                    Case 8
                        Return New SystemErrorException(ErrorBit, _
                                                        "Expansion port communication error", ExceptionSeverity.Minor)

                    Case 9
                        Return New SystemErrorException(ErrorBit, _
                                                        "Fax modem module error", ExceptionSeverity.Minor)

                    Case 10
                        Return New SystemErrorException(ErrorBit, _
                                                        "Communication initialization/registration error")

                    ' Any bit outside 0-10, including negative values, gives a Critical error that
                    ' names the bit.
                    Case Else
                        Return New SystemErrorException(ErrorBit, "Uknown error " & ErrorBit)

                End Select
            End Function
        End Class

#End Region

#Region " BuiltIn Events "

        ''' <summary>
        ''' Codes are grouped by range: 0-6 for line and input changes, 100-109 for protection trips
        ''' and 200-209 for actions.
        ''' </summary>
        Friend Enum Event_Type
            Linestate_Disconnected = 0
            LineState_InUse = 1
            LineState_OffHook = 2
            LineState_OnHook = 3
            LineReveral = 4
            DigitalInputA_Changed = 5
            DigitalInputB_Changed = 6
            Protection_Absolute_VoltageLimit = 100
            Protection_AbsoluteCurrentLimit = 101
            Protection_600RPowerLimit = 102
            Protection_HookSwitchPowerlimit = 103
            Protection_AbsoluteMaximumPowerLimit = 104
            Protection_RMSVoltageLimitForRENLoads = 105
            Protection_DCVoltageLimitForACTerminationsREN = 106
            Protection_MaximimumPowerOnACTerminations = 107
            Protection_MaximumDCPowerNoTerms = 108
            Protection_MaximumShortCurrent = 109
            Action_DisconnnectChanged = 200
            Action_HookSwitchChanged = 201
            Action_NoiseStarted = 202
            Action_NoiseStopped = 203
            Action_PulseStarted = 204
            Action_PulseEnded = 205
            Action_MFGenStarted = 206
            Action_MFGenStopped = 207
            Action_FSKGenStarted = 208
            Action_FSKGenStopped = 209
        End Enum

#End Region

#Region " Scheduler "

        ''' <summary>
        ''' Scheduler action codes, numbered 0 to 9 with no gaps.
        ''' </summary>
        Friend Enum Scheduler_Action
            Go_Off_Hook = 0
            Go_On_Hook = 1
            Connect_Telint = 2
            Disconnect_TelInt = 3
            Start_Noise = 4
            Stop_Noise = 5
            Start_Pulse_Dialing = 6
            Start_MFGen = 7
            Start_FSKGen = 8
            Raise_Interrupt = 9
        End Enum

#End Region

#Region " SubChannel Port Mapping "

        ''' <summary>
        ''' Port numbers are stored as Byte. FSK_Data (6) and FSK_Message (7) are separate ports,
        ''' and the FSK handler is bound only to 7.
        ''' </summary>
        Protected Enum _PortMap As Byte
            SDRAM_Transfer = &H1
            RealTime_Playback = &H2
            Status_Packet = &H3
            Async_String = &H4
            Fax_Modem_Data = &H5
            FSK_Data = &H6
            FSK_Message = &H7
        End Enum

#End Region

    End Class

End Namespace
