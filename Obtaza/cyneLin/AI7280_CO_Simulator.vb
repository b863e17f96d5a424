' Wraps one AI-7280 central office simulator in a single object that owns a fixed set of support
' objects (telephone interface, meter, signal routing, generators, detectors, recorders), each
' built with a reference back to it. Most methods batch several HopSet writes and Queue_HopGet
' reads, then call Release once, and only read the queued responses after that call. Initialize
' starts the on-device support script and then synchronizes every support-object field through
' reflection before the heartbeat begins. Timed actions turn a TimeStamp into a roll count and
' timer value, then either program the device scheduler or poke script variables. Packets from the
' script reach SupportScriptManager.ReceivedPacketHandler, which decodes notifications, capture
' downloads and received FSK messages.
Imports Obtaza.cyneLin.BaseClasses
Imports Obtaza.cyneLin.HAL
Imports Obtaza.cyneLin.Channels
Imports Obtaza.cyneLin.FileSystems
Imports Obtaza.cyneLin.Scripting

Namespace cyneLin
    ''' <summary>Provides access to the model AI-7280 central office simulator</summary>
    ''' <description>
    '''The class AI7280_CO_Simulator provides the standard software interface through which
    '''software of any .net compliant language can access the functionality of the AI-7280
    '''family of central office simulators.<br/>
    '''<b>Connecting to the device</b><br/>Applications should use the AI7280_CO_Simulator.Connect
    '''function to connect to the AI-7280.<br/>
    '''<b>Time base of the device</b><br/>The class AI7280_CO_Simulator provides a complete time base
    '''accessible via the AI7280_CO_Simulator.Time property that tracks local heartbeat to heartbeat differences
    '''of the current operating frequency of the device's instrumentation. The time base starts running
    '''at an arbitrary time after the device connects and should run continuously thereafter, barring a firmware
    '''reset. The time base provides an overall estimate of time, but is not guaranteed to be synchronized to
    '''the actual real world time. For a definition of time bases and a discussion of the accuracy of the time
    '''base in an AI-7280 see the documentation for <see cref="FixedDeviceTimebaseManager" /> class.
    '''</description>
    '''<seealso cref="FixedDeviceTimebaseManager"/>
    <AI7280_PrimaryApp("4.12", Nothing)> _
    Public Class AI7280_CO_Simulator
        Inherits AI7280_PrimaryApplication
        Implements IFSKGeneratorCapableApplication
        Implements ICustomWaveshapeCapableApplication
        Implements IRingingCapableApplication
        Implements INoiseGeneratorCapableApplication
        Implements IMFGeneratorCapableApplication
        Implements ISignalPatternCapableApplication
        Implements ITimebaseCapableDevice
        ''' <summary>
        ''' Channel handed to MyBase.Open in place of any channel the caller supplies. Initialize
        ''' later points its PacketHandler at the support script manager, so every packet the device
        ''' sends passes through SupportScriptManager.ReceivedPacketHandler. Errors raised inside
        ''' the channel are passed to OnException.
        ''' </summary>
        Private Shadows _Channel As New ChannelMarkI(AddressOf OnException)
        ''' <summary>
        ''' Must stay declared above Notifier. Field initializers run in declaration order, and
        ''' Notifier's initializer reads the Time property, which returns this field; moved lower,
        ''' Notifier would receive Nothing.
        ''' </summary>
        Private ReadOnly _Time As New FixedDeviceTimebaseManager(Me)
        ''' <summary>
        ''' Counts DTMF events announced by the script and reads the captured digits on later
        ''' heartbeats, so the packet handler itself never waits on a device round trip.
        ''' </summary>
        Friend ReadOnly Fetcher As New InfoFetcher(Me)
        Friend ReadOnly Notifier As New NotificationConstructor(Me, Time)
        ''' <summary>
        ''' Owns the script processes running on the instrument. It receives every packet from the
        ''' channel and translates calls such as StartPattern or InitiateDownload into script
        ''' variable writes.
        ''' </summary>
        Friend ReadOnly Support As New SupportScriptManager(Me)
        ''' <summary>
        ''' Initialize and DeliverExternalNotifications find these fields by reflection and not by
        ''' name. A field whose object implements IAppSupportObject is synchronized at start-up, and
        ''' one implementing INotificationRecipient receives locally delayed notifications, with no
        ''' other code change needed.
        ''' </summary>
        Private ReadOnly _TelInt As New TelephoneInterface(Me)
        Private ReadOnly _Meter As New MeterManager(Me)
        Private ReadOnly _Signals As New SignalManager(Me)
        Private ReadOnly _Status As New StatusManager(Me)
        Private ReadOnly _DigitalIO As New DigitalIOManager(Me)
        Private ReadOnly _Wait As New WaitUntilManager(Me)
        Private ReadOnly _DetectedSignals As New DetectedSignalList(100)
        Private ReadOnly _Protection As New ProtectionManager(Me)
        Friend ReadOnly _Ring As New RingingGenerator(Me)
        ''' <summary>
        ''' Each tone generator gets its own signal mask bit and a special-function role. C and D
        ''' are both built with the MF_Generator role.
        ''' </summary>
        Friend ReadOnly _ToneA As New ToneGenerator(SignalMask.ToneA, ToneGenerator.SpecialFunction.DTMF_Gen_Unused, Me)
        Friend ReadOnly _ToneB As New ToneGenerator(SignalMask.ToneB, ToneGenerator.SpecialFunction.AM_Modulator, Me)
        Friend ReadOnly _ToneC As New ToneGenerator(SignalMask.ToneC, ToneGenerator.SpecialFunction.MF_Generator, Me)
        Friend ReadOnly _ToneD As New ToneGenerator(SignalMask.ToneD, ToneGenerator.SpecialFunction.MF_Generator, Me)
        Friend ReadOnly _Noise As New NoiseGenerator(Me)
        Friend ReadOnly _Echo As New EchoGenerator(Me)
        Friend ReadOnly _FSKGenerator As New FSKGenerator(Me)
        Friend ReadOnly _MFGenerator As New MFGenerator(Me)
        Friend ReadOnly _AMGenerator As New AMModulator(Me)
        Friend ReadOnly _PatternGenerator As New PatternGenerator(Me)
        Friend ReadOnly _MeterPulse As New MeteringPulseGenerator(Me)
        Friend ReadOnly _FSKDetector As New FSKDetector(Me)
        Friend ReadOnly _DTMFDetector As New DTMFDetector(Me)
        Friend ReadOnly _LineStateDetector As New LineStateDetector(Me)
        Friend ReadOnly _ACRecording As New ACRecordingManager(Me)
        Friend ReadOnly _DCRecording As New DCRecordingManager(Me)
        ''' <summary>
        ''' Most recently loaded custom waveshape, or Nothing before the first load.
        ''' LoadCustomWaveshape compares its ID to skip sending an identical shape again.
        ''' </summary>
        Private _CustomShape As CustomWaveShape = Nothing
        ''' <summary>
        ''' Notifications waiting for the device time base to reach their timestamp. Every access
        ''' takes a SyncLock on the list, because producers and DeliverExternalNotifications can run
        ''' on different threads.
        ''' </summary>
        Private _LocalNotifications As New List(Of NotificationWithTime)()

        ''' <summary>Provides access to the Time management of the AI-7280</summary>
        Public ReadOnly Property Time() As FixedDeviceTimebaseManager
            Get
                Return _Time
            End Get
        End Property
        ''' <summary>Provides access to the Telephone mode of the Ai-7280</summary>
        Public ReadOnly Property TelInt() As TelephoneInterface
            Get
                Return _TelInt
            End Get
        End Property
        ''' <summary>Provides access to the meterring features of the AI-7280</summary>
        ''' <seealso cref="MeterManager" />
        Public ReadOnly Property Meter() As MeterManager
            Get
                Return _Meter
            End Get
        End Property
        ''' <summary>Provides access to the Signal routing facility of the AI-7280</summary>
        Public ReadOnly Property Signals() As SignalManager
            Get
                Return _Signals
            End Get
        End Property

        ''' <summary>Provides access to the general status of the AI-7280</summary>
        Public ReadOnly Property [Status]() As StatusManager
            Get
                Return _Status
            End Get
        End Property
        ''' <summary>Provides access to the Digital Input and Output facility of the AI-7280</summary>
        Public ReadOnly Property DigitalIO() As DigitalIOManager
            Get
                Return _DigitalIO
            End Get
        End Property
        ''' <summary>Provides access to the Wait mechnism of the AI-7280</summary>
        Public ReadOnly Property Wait() As WaitUntilManager
            Get
                Return _Wait
            End Get
        End Property
        ''' <summary>The list of signals detected by the AI-7280 which have not yet been consumed</summary>
        Public ReadOnly Property DetectedSignals() As DetectedSignalList
            Get
                Return _DetectedSignals
            End Get
        End Property
        ''' <summary>Provides access to the protection state of the device</summary>
        Public ReadOnly Property Protection() As ProtectionManager
            Get
                Return _Protection
            End Get
        End Property
        ''' <summary>Direct access to the ringing generator</summary>
        ''' <seealso cref="RingingGenerator"/>
        Public ReadOnly Property RingGenerator() As RingingGenerator
            Get
                Return _Ring
            End Get
        End Property

        ''' <summary>Direct access to tone generator A of the AI-7280</summary>
        ''' <seealso cref="ToneGenerator"/>
        Public ReadOnly Property ToneA() As ToneGenerator
            Get
                Return _ToneA
            End Get
        End Property
        ''' <summary>Direct access to tone generator B of the AI-7280</summary>
        ''' <seealso cref="ToneGenerator"/>
        Public ReadOnly Property ToneB() As ToneGenerator
            Get
                Return _ToneB
            End Get
        End Property
        ''' <summary>Direct access to tone generator C of the AI-7280</summary>
        ''' <seealso cref="ToneGenerator"/>
        Public ReadOnly Property ToneC() As ToneGenerator
            Get
                Return _ToneC
            End Get
        End Property
        ''' <summary>Direct access to tone generator D of the AI-7280</summary>
        ''' <seealso cref="ToneGenerator"/>
        Public ReadOnly Property ToneD() As ToneGenerator
            Get
                Return _ToneD
            End Get
        End Property
        ''' <summary>Direct access to the noise generator of the AI-7280</summary>
        ''' <seealso cref="NoiseGenerator"/>
        Public ReadOnly Property NoiseGenerator() As NoiseGenerator
            Get
                Return _Noise
            End Get
        End Property
        ''' <summary>Direct access to the echo generator of the AI-7280</summary>
        ''' <seealso cref="EchoGenerator"/>
        Public ReadOnly Property EchoGenerator() As EchoGenerator
            Get
                Return _Echo
            End Get
        End Property
        ''' <summary>Direct access to the FSK generator of the AI-7280</summary>
        ''' <seealso cref="FSKGenerator"/>
        Public ReadOnly Property FSKGenerator() As FSKGenerator
            Get
                Return _FSKGenerator
            End Get
        End Property
        ''' <summary>Direct access to the MF generator of the AI-7280</summary>
        ''' <seealso cref="MFGenerator"/>
        Public ReadOnly Property MFGenerator() As MFGenerator
            Get
                Return _MFGenerator
            End Get
        End Property
        ''' <summary>Direct access to the AM generator of the AI-7280</summary>
        ''' <seealso cref="AMModulator"/>
        Public ReadOnly Property AMGenerator() As AMModulator
            Get
                Return _AMGenerator
            End Get
        End Property
        ''' <summary>Direct access to the pattern generator of the AI-7280</summary>
        ''' <seealso cref="PatternGenerator"/>
        Public ReadOnly Property PatternGenerator() As PatternGenerator
            Get
                Return _PatternGenerator
            End Get
        End Property
        ''' <summary>Direct access to the metering pulse generator of the AI-7280</summary>
        ''' <seealso cref="MeteringPulseGenerator"/>
        Public ReadOnly Property MeteringPulseGenerator() As MeteringPulseGenerator
            Get
                Return _MeterPulse
            End Get
        End Property
        ''' <summary>Direct access to the FSK detector of the AI-7280</summary>
        ''' <seealso cref="FSKDetector"/>
        Public ReadOnly Property FSKDetector() As FSKDetector
            Get
                Return _FSKDetector
            End Get
        End Property
        ''' <summary>Direct access to the DTMF detector of the AI-7280</summary>
        ''' <seealso cref="DTMFDetector"/>
        Public ReadOnly Property DTMFDetector() As DTMFDetector
            Get
                Return _DTMFDetector
            End Get
        End Property
        ''' <summary>Direct access to the line state detector of the AI-7280</summary>
        ''' <seealso cref="LineStateDetector"/>
        Public ReadOnly Property LineState() As LineStateDetector
            Get
                Return _LineStateDetector
            End Get
        End Property
        ''' <summary>Access to the AC Waveform capture capabilities of the AI-7280</summary>
        ''' <seealso cref="ACRecordingManager"/>
        Public ReadOnly Property ACRecording() As ACRecordingManager
            Get
                Return _ACRecording
            End Get
        End Property

        ''' <summary>Access to the DC Waveform capture capabilities of the AI-7280</summary>
        ''' <seealso cref="DCRecordingManager"/>
        Public ReadOnly Property DCRecording() As DCRecordingManager
            Get
                Return _DCRecording
            End Get
        End Property
#Region " Construction and Connect "
        ''' <summary>
        ''' Private, so callers get an instance through one of the Connect functions and not through
        ''' New.
        ''' </summary>
        Private Sub New()
        End Sub
        ''' <Summary>Connects to the AI-7280 with the indicated serial number</Summary>
        ''' <Param name="Medium">Communication Medium Descriptor for the instrument to open</Param>
        ''' <Remarks><para>This function will connect to the instrument if it is available at the specified communciations
        '''medium.  Note the serial number a specified in the communication medium is optional and is only required when multiple
        '''instruments of the same model are to be connected to.</para>
        ''' <para>Caution must be used when specifying the USB serial number. The serial number as reported Windows to the
        ''' control panel's system information dialog. The application can also discover the USB serial number of an instrument
        ''' when connecting generically via the function <see cref="aiDevice.Connect(Type)" /> and examining the connected
        ''' communication medium after connection is established.</para></Remarks>
        Public Overloads Shared Function Connect(ByVal Medium As CommunicationMediumDescriptor) As AI7280_CO_Simulator
            ' TryCast yields Nothing when the connection layer returns an application of another
            ' type, so this overload reports a mismatch as Nothing and does not throw.
            Return TryCast(HALFirmwareDevice.ConnectToApplication(Medium, GetType(AI7280_CO_Simulator), 0), AI7280_CO_Simulator)
        End Function
        ''' <Summary>Connects to the AI-7280 with the indicated serial number</Summary>
        ''' <Param name="Serial">The serial number of instrument to connect to.</Param>
        Public Overloads Shared Function Connect(ByVal Serial As String) As AI7280_CO_Simulator
            ' DirectCast throws an InvalidCastException when the connected application is some
            ' other type, unlike the medium overload above, which returns Nothing.
            Return DirectCast(aiDevice.Connect(Serial, GetType(AI7280_CO_Simulator)), AI7280_CO_Simulator)
        End Function
        ''' <Summary>Connects to the first available AI-7280 found</Summary>
        Public Overloads Shared Function Connect() As AI7280_CO_Simulator
            ' Tries each available medium in enumeration order and returns the first device that
            ' connects. An exception from any medium ends the search at once; the remaining
            ' mediums are not tried.
            For Each d In AvailableCommunicationMediums
                Dim dev As AI7280_CO_Simulator = Nothing
                Try
                    dev = Connect(d)
                    If dev IsNot Nothing Then Return dev
                Catch ex As Exception
                    If dev IsNot Nothing Then dev.Close()
                    Throw ex
                End Try
            Next
            ' Reached when the medium list is empty or every attempt returned Nothing.
            Return Nothing
        End Function
        ''' <Exclude/>
        Friend Overrides Sub Open(ByVal Medium As CommunicationMedium, Optional ByVal CommunicationChannel As Channel = Nothing)
            ' Any channel passed by the caller is dropped. The base always opens with this class's
            ' own channel, whose packet handler Initialize sets later.
            MyBase.Open(Medium, _Channel)
        End Sub
        ''' <summary>
        ''' As the AI-5620 does: the impedances are published, the support script started and the
        ''' support objects synchronized before the heartbeat. The script's Start notification
        ''' starts the time base.
        ''' </summary>
        Protected Overrides Sub Initialize()
            ' Base initialization runs first. If it leaves the instance corrupted, every AI-7280
            ' step below is skipped, including the support script and the heartbeat.
            MyBase.Initialize()
            If IsCorrupted Then Exit Sub
            ' The list position of each impedance is the code that ACImpedance and Balance send to
            ' the device, so Resistive_600 is code 0 and German_ZR is code 3. Reordering this list
            ' changes which impedance the instrument selects.
            _TelInt.FixedImpedancesAvailable = New ObjectModel.ReadOnlyCollection(Of Impedance)({Impedance.Resistive_600, Impedance.Resistive_900, Impedance.TBR_21, Impedance.German_ZR})
            ' Set before the script starts, so the script's first Start packet, which starts the
            ' time base, is already routed to the support manager.
            _Channel.PacketHandler = AddressOf Support.ReceivedPacketHandler
            Trace.Add("Starting AI-7280 Support script")
            ' Launches the script and binds the process wrappers; a failed launch throws a
            ' critical aiDeviceException out of Initialize.
            Support.Initialize()
            Trace.Add("Synchronizing device state")
            ' Scans every instance field, public or not, and calls Synchronize on each value that
            ' implements IAppSupportObject. Fields that hold Nothing or another type fail the
            ' TryCast and are skipped, so field order sets the order of synchronization.
            For Each F In Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                Dim SupportObject As IAppSupportObject = TryCast(F.GetValue(Me), IAppSupportObject)
                If SupportObject IsNot Nothing Then SupportObject.Synchronize()
            Next
            ' Called only after all support objects have read back the device state, so status
            ' polling starts against synchronized caches.
            StartHeartBeat(100, 10)
            Trace.Add("Initialization Complete")
        End Sub
#End Region

#Region " Delayed command responses "
        Private Sub OnTimerUpdate(ByVal Response As Object, ByVal ToCommand As Object)
            Me.Time.TimerUpdate(Convert.ToDouble(Response))
        End Sub
#End Region

#Region " AI-7280 Primary App specific stuff "

#Region " Shutdown and startup "

        ''' <summary>
        ''' Clears AC capture playback, the FSK dropout state and the DC profile count in one batch,
        ''' then lets the base reset continue with the rest of the defaults.
        ''' </summary>
        Public Overrides Sub ResetToDefaultSettings()
            Trace.Add("Reseting instrument to default settings")
            HopSet("ACCap.PlayCount", True) = 0
            HopSet("FskDropout.Clear", True) = 1
            HopSet("DCProfile.Count", True) = 0
            Release()
            MyBase.ResetToDefaultSettings()
        End Sub
        ''' <summary>
        ''' Stops the support scripts before the base shutdown runs.
        ''' </summary>
        Protected Overrides Sub ShutDown()
            Me.Support.Shutdown()
            MyBase.ShutDown()
        End Sub
#End Region

#Region " Waveform Shape Loading "

        ''' <summary>
        ''' Uploads up to 256 samples one at a time. A header batch sends the sample count with
        ''' sub-function 18; each sample then writes its value at SubIndex 0 and its position at
        ''' SubIndex 1 and runs sub-function 19. The header is not released on its own and goes out
        ''' with the first sample's Release; three samples, for example, take three round trips.
        ''' </summary>
        Private Sub LoadCustomWaveshape(ByVal Shape As CustomWaveShape) Implements ICustomWaveshapeCapableApplication.LoadCustomWaveshape
            ' Loading a shape with the same ID as the one already loaded returns without touching
            ' the device. The ID check is skipped on the first load, while _CustomShape is
            ' Nothing.
            If _CustomShape IsNot Nothing AndAlso _CustomShape.ID = Shape.ID Then Return
            ' Zero samples is rejected before any device write.
            If Shape.Samples.Count <= 0 Then
                Throw New ArgumentException("Unable to load custom waveshape with invalid number of samples " & Shape.Samples.Count)
            End If
            ' Upper bound 256 is checked here too, so a rejected shape never leaves a partly
            ' written table on the device.
            If Shape.Samples.Count > 256 Then Throw New ArgumentToHighException("Number of sambles", Shape.Samples.Length, 256)
            HopSet("System.SubIndex", True) = 0
            HopSet("System.SubValue", True) = Shape.Samples.Length
            HopSet("System.SubFunction", True) = 18
            For i = 0 To Shape.Samples.Length - 1
                HopSet("System.SubIndex", True) = 0
                HopSet("System.SubValue", True) = Shape.Samples(i)
                HopSet("System.SubIndex", True) = 1
                HopSet("System.SubValue", True) = i
                HopSet("System.SubFunction", True) = 19
                Release()
            Next
            ' Recorded only after the last sample is sent. An exception part way through leaves
            ' the previously loaded shape recorded.
            _CustomShape = Shape
        End Sub
        Private Function GetLoadedCustomWaveshape() As CustomWaveShape Implements ICustomWaveshapeCapableApplication.GetLoadedCustomWaveshape
            Return _CustomShape
        End Function
#End Region

#Region " FSK Burst Transmission"
        ''' <summary>
        ''' Loads an FSK bit pattern. Physical settings go to the script first, then the device data
        ''' area is cleared and sized to BitCount. Each 32-bit word is written as two 16-bit halves
        ''' at consecutive positions with sub-function 6. Example: word &amp;H12345678 puts
        ''' &amp;H5678 at position 0 and &amp;H1234 at position 1, so three words fill positions 0
        ''' to 5.
        ''' </summary>
        Private Sub Configure(ByVal Pattern As BitPattern, ByVal Settings As FSKPhysicalSettings) Implements IFSKGeneratorCapableApplication.Configure
            ' Length is checked against the capability limit before anything is sent, so an
            ' oversized pattern leaves the device configuration unchanged.
            If Pattern.BitCount > Capabilities.FSKTransmitterBitsMaximum Then
                Throw New ArgumentToHighException("FSK data pattern bit count", Pattern.BitCount, Capabilities.FSKTransmitterBitsMaximum)
            End If
            ' Sends the settings with its own Release before the data area is cleared below.
            Support.ConfigureFSKGenerator(Settings)
            HopSet("Data.Clear", True) = 1
            HopSet("Data.AddSpace", True) = Pattern.BitCount
            Release()
            Dim iter As Integer = 0
            For Wi = 0 To Pattern.WordCount - 1
                Dim word = Pattern.GetWord(Wi)
                HopSet("System.Subindex", True) = 0
                ' The low half of the word is written first, at the even position iter.
                HopSet("System.SubValue", True) = word And &HFFFFI
                HopSet("System.Subindex", True) = 1
                HopSet("System.SubValue", True) = iter
                HopSet("System.SubFunction", True) = 6
                iter = iter + 1
                HopSet("System.Subindex", True) = 0
                ' The high half is written at the following odd position. The mask keeps 16 bits
                ' whatever the shift puts above them.
                HopSet("System.SubValue", True) = (word >> 16) And &HFFFFI
                HopSet("System.Subindex", True) = 1
                HopSet("System.SubValue", True) = iter
                HopSet("System.SubFunction", True) = 6
                ' One Release per word sends both halves in a single batch.
                Release()
                iter = iter + 1
            Next
        End Sub
        ''' <summary>
        ''' With AtTime Nothing, both RollCount and TimerValue stay 0, and those zeros are what the
        ''' script receives.
        ''' </summary>
        Private Sub StartFskBurst(ByVal AtTime As TimeStamp) Implements IFSKGeneratorCapableApplication.Start
            Dim RollCount As Integer = 0
            Dim TimerValue As Double = 0.0
            If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
            Support.StartFSKGenerator(RollCount, TimerValue)
        End Sub
#End Region

#Region " MF Burst Transmission"
        ''' <summary>
        ''' The symbol string is queued first. StartMFGenerator's Release then sends it together
        ''' with the script start variables in one batch.
        ''' </summary>
        Private Sub StartMFBurst(ByVal Symbols As String, ByVal AtTime As TimeStamp) Implements IMFGeneratorCapableApplication.StartMFGenerator
            Dim RollCount As Integer = 0
            Dim TimerValue As Double = 0.0
            If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
            HopSet("MFGen.String", True) = Symbols
            Support.StartMFGenerator(RollCount, TimerValue)
        End Sub

        ''' <summary>
        ''' Stores one MF symbol in five consecutive slots starting at SymbolIndex*5+1: first
        ''' frequency, second frequency, first level in Vrms, second level, then on time in ms. The
        ''' off time goes in a separate slot at SymbolIndex+1001. Example: symbol 2 uses slots 11 to
        ''' 15 and off slot 1003.
        ''' </summary>
        Public Sub LoadSymbol(ByVal SymbolIndex As Integer, ByVal Symbol As MultiToneSignal, ByVal OnTime As TimeInterval, Optional ByVal OffTime As TimeInterval = Nothing) Implements IMFGeneratorCapableApplication.LoadSymbol
            ' One or two tones are accepted; three or more raise NotSupportedException before any
            ' write.
            If Symbol.Tones.Count > 2 Then
                Throw New NotSupportedException("The AI-7280 MF generator is only supports up to 2 simultantous tones, not " & Symbol.Tones.Count & " as required by the signal specified")
            End If
            If Symbol.Tones.Count <= 0 Then Throw New ArgumentException("MF generator requires at least one valid tone in a tone definition")
            Dim pokeindex = SymbolIndex * 5 + 1
            HopSet("MFGen.Index", True) = pokeindex
            HopSet("MFGen.Value", True) = Symbol.Tones(0).Frequency
            HopSet("MFGen.Index", True) = pokeindex + 2
            HopSet("MFGen.Value", True) = Symbol.Tones(0).Level.ToVrms.Value
            ' With two tones, the second frequency and level fill slots +1 and +3.
            If Symbol.Tones.Count >= 2 Then
                HopSet("MFGen.Index", True) = pokeindex + 1
                HopSet("MFGen.Value", True) = Symbol.Tones(1).Frequency
                HopSet("MFGen.Index", True) = pokeindex + 3
                HopSet("MFGen.Value", True) = Symbol.Tones(1).Level.ToVrms.Value
            Else
                HopSet("MFGen.Index", True) = pokeindex + 3
                HopSet("MFGen.Value", True) = 0
            End If
            HopSet("MFGen.Index", True) = pokeindex + 4
            HopSet("MFGen.Value", True) = OnTime.ValueInMilliseconds
            ' The off-time slot index is always written. When OffTime is Nothing no value follows,
            ' so the stored off time is left as it was.
            HopSet("MFGen.Index", True) = SymbolIndex + 1001
            If OffTime IsNot Nothing Then
                HopSet("MFGen.Value", True) = OffTime.ValueInMilliseconds
            End If
            ' One Release sends the whole symbol.
            Release()
        End Sub
#End Region

#Region " Echo Generation "
#End Region

#Region " Noise Generation "
        ''' <summary>
        ''' Starts noise now or at a scheduled time. The scheduled path converts AtTime and queues
        ''' two scheduler entries for the same moment (action 118 with the level in Vrms, then
        ''' action 117 with parameter 1), and the start notification is held locally until the time
        ''' base reaches AtTime. The immediate path enables noise directly and reads Timer.Slow in
        ''' the same batch to stamp the notification.
        ''' </summary>
        Private Sub StartNoiseGeneration(ByVal Level As SignalLevel, ByVal AtTime As TimeStamp) Implements INoiseGeneratorCapableApplication.StartNoise
            If AtTime IsNot Nothing Then
                Dim RollCount As Integer = 0
                Dim TimerValue As Double = 0.0
                If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
                HopSet("Scheduler.AtCount", True) = RollCount
                HopSet("Scheduler.AtTimer", True) = TimerValue
                HopSet("Scheduler.Parameter", True) = Level.ToVrms.Value
                HopSet("Scheduler.Action", True) = 118
                HopSet("Scheduler.Parameter", True) = 1
                HopSet("Scheduler.Action", True) = 117
                Release()
                ' Held in the local queue, not delivered now, so listeners hear of the start only
                ' once device time passes AtTime.
                LocallyTimeDelayedNotificationDelivery(New ActionNotification(Me, AtTime, ActionType.Noise_Generator_Started))
            Else
                HopSet("Noise.Level", True) = Level.ToVrms.Value
                HopSet("Noise.Enable", True) = 1
                ' Read in the same batch as the enable, so the timestamp reflects device time when
                ' the change was applied.
                Dim t = Me.Queue_HopGet("Timer.Slow", 0, Nothing)
                Release()
                AtTime = Time.DeviceTimerToTimeStamp(t.Response)
                NotificationDelivery(New ActionNotification(Me, AtTime, ActionType.Noise_Generator_Started))
            End If
        End Sub
        ''' <summary>
        ''' Mirror of StartNoise: the scheduled path queues action 117 with parameter 0, where the
        ''' start path used 1, and the immediate path clears Noise.Enable and timestamps from
        ''' Timer.Slow.
        ''' </summary>
        Private Sub StopNoiseGeneration(ByVal AtTime As TimeStamp) Implements INoiseGeneratorCapableApplication.StopNoise
            If AtTime IsNot Nothing Then
                Dim RollCount As Integer = 0
                Dim TimerValue As Double = 0.0
                If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
                HopSet("Scheduler.AtCount", True) = RollCount
                HopSet("Scheduler.AtTimer", True) = TimerValue
                HopSet("Scheduler.Parameter", True) = 0
                HopSet("Scheduler.Action", True) = 117
                Release()
                LocallyTimeDelayedNotificationDelivery(New ActionNotification(Me, AtTime, ActionType.Noise_Generator_Stopped))
            Else
                HopSet("Noise.Enable", True) = 0
                Dim t = Me.Queue_HopGet("Timer.Slow", 0, Nothing)
                Release()
                AtTime = Time.DeviceTimerToTimeStamp(t.Response)
                NotificationDelivery(New ActionNotification(Me, AtTime, ActionType.Noise_Generator_Stopped))
            End If
        End Sub
#End Region

#Region " Pattern Generation "
        ''' <summary>
        ''' Passes the mask and pattern to the pattern script process. AtTime Nothing sends roll
        ''' count 0 and timer 0.
        ''' </summary>
        Private Sub StartGenerator(ByVal Mask As SignalMask, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp) Implements ISignalPatternCapableApplication.StartPattern
            Dim RollCount As Integer = 0
            Dim TimerValue As Double = 0.0
            If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
            Support.StartPattern(Mask, Pattern, RollCount, TimerValue)
        End Sub
        ''' <summary>
        ''' LeaveActive selects whether the signal stays on once the pattern stops.
        ''' </summary>
        Private Sub StopGenerator(ByVal LeaveActive As Boolean) Implements ISignalPatternCapableApplication.StopPattern
            Support.StopPattern(LeaveActive)
        End Sub
#End Region

#Region " IRinging Support "
        ''' <summary>
        ''' Empty body, so ringing starts without anything else being disabled first.
        ''' </summary>
        Private Sub DisableThatWhichConflictsWithRinging() Implements IRingingCapableApplication.DisableThatWhichConflictsWithRinging
        End Sub
        ''' <summary>
        ''' Answers from the off-hook flag that StatusManager keeps from line state notifications;
        ''' no device read is made.
        ''' </summary>
        Private Function IRingingCapableApplication_IsOffHook() As Boolean Implements IRingingCapableApplication.IsOffHook
            Return [Status].IsOffHook
        End Function

        ''' <summary>
        ''' Ringing runs on the same pattern script process as StartGenerator, using the Ring mask.
        ''' Starting either one rewrites the shared pattern variables used by the other.
        ''' </summary>
        Private Sub StartRinging(ByVal StartingPhase As Double, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp) Implements IRingingCapableApplication.StartRingingPattern
            Dim RollCount As Integer = 0
            Dim TimerValue As Double = 0.0
            If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
            Support.StartPattern(SignalMask.Ring, Pattern, RollCount, TimerValue)
        End Sub
        ''' <summary>
        ''' Stops the shared pattern process with the signal not left active.
        ''' </summary>
        Private Sub StopRinging() Implements IRingingCapableApplication.StopRingingPattern
            Support.StopPattern(False)
        End Sub

#End Region

#End Region

#Region " Status Update "
        ''' <summary>
        ''' Adds two reads to each status cycle: the device timer for the time base, and one pending
        ''' system error, each handled by its callback when responses arrive.
        ''' </summary>
        Protected Overrides Sub QueueStatusCommands()
            MyBase.QueueStatusCommands()
            Queue_HopGet("Timer.Slow", 0, AddressOf OnTimerUpdate)
            Queue_HopGet("System.ErrorGet", 0, AddressOf OnErrorGetResponse)
        End Sub
        ''' <summary>
        ''' Handles one error code per status cycle. Non-double responses and 0 are ignored. Code
        ''' 1102 marks unbalanced-current protection as active and issues a temporary-disconnect
        ''' notification stamped with the latest time base value, 900 clears that mark, and any
        ''' other code becomes a SystemErrorException through OnException. Exceptions raised inside
        ''' are swallowed here.
        ''' </summary>
        Private Sub OnErrorGetResponse(ByVal Response As Object, ByVal ToCommand As Object)
            If VarType(Response) <> VariantType.Double Then Return
            Try
                Dim number As Integer = Convert.ToInt32(Response)
                If number = 0 Then Return
                Select Case number
                    Case 1102
                        Protection.UnbalancedProtectionInvoked()
                        NotificationDelivery(New ProtectionNotification(Me, Time.MostRecent(), _
                                                                        ProtectiveAction.Telephone_Interface_Disconnected, _
                                                                        ProtectionPersistence.Temporary, "Excessive unbalanced current draw has been detected. The telephone interface has been disconnected temporarily."))
                    Case 900
                        Protection.UnbalancedProtectionCleared()
                    Case Else
                        OnException(SystemErrorException.FromErrorCode(number))
                End Select
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Drains the device error queue synchronously, reporting each non-zero code, until a read
        ''' returns 0 or 1000 reads are done. Example: three pending errors take four reads, the
        ''' last one returning 0.
        ''' </summary>
        Protected Overrides Sub CheckSystemErrors()
            Dim iter As Integer = 0
            Dim value As Integer = 0
            Do
                value = Convert.ToInt32(HopGet("System.ErrorGet", 0))
                If value <> 0 Then
                    OnException(SystemErrorException.FromErrorCode(value))
                End If
                iter = iter + 1
            Loop While value <> 0 AndAlso iter < 1000
        End Sub
        ''' <summary>
        ''' Immediate device read of the timer, outside the batched status cycle.
        ''' </summary>
        Private Function GetCurrentTimer() As Double Implements ITimebaseCapableDevice.GetCurrentTimer
            Return HopGet("Timer.Slow", 0)
        End Function
#End Region

#Region " Capabilities "
        Protected Overrides Function CreateCapabilities(ByVal Device As HALFirmwareDevice, ByVal Info As HALFirmwareDescriptor) As ICapabilities
            Dim HighOutputOption As Boolean = False
            ' Item 129 of the unit parameter data sets the HighOutputOption flag passed to
            ' AI7280Capabilities: any non-zero integer makes it True. A missing file or item
            ' leaves it False. A non-integer item is reported as a minor exception and also leaves
            ' it False.
            Dim UPD = DirectCast(_Flash(FileID.UnitParameterData()), FileSystems.FlashFileSystem.FlashFile)
            If UPD IsNot Nothing Then
                With UPD
                    Dim iUpd As FileItem = .ItemByNumber(UPDIndex.Expanded_Output_Enable)
                    If iUpd IsNot Nothing Then
                        If iUpd.ItemType <> FileItem.eItemType.IntegerItem Then
                            OnException(New aiDeviceException("Found unexpected non-integer value at UPD index " & CInt(UPDIndex.Expanded_Output_Enable) & ". Default value is assumed.", ExceptionSeverity.Minor))
                        Else
                            ' Safe to cast here, because the item type was checked as IntegerItem
                            ' just above.
                            Dim iInt = TryCast(iUpd, ItemInteger)
                            HighOutputOption = iInt.Value <> 0
                        End If
                    End If
                End With
            End If
            ' Kept in _Capabilities as well as returned, so the Capabilities checks made later by
            ' FSK Configure and the telephone interface setters use this instance.
            _Capabilities = New AI7280Capabilities(HighOutputOption, Info)
            Return _Capabilities
        End Function
#End Region

#Region " Local notification delivery "
        ''' <summary>
        ''' Queues a notification that DeliverExternalNotifications releases once the time base's
        ''' most recent device time reaches its timestamp. Nothing is rejected.
        ''' </summary>
        Friend Sub LocallyTimeDelayedNotificationDelivery(ByVal N As NotificationWithTime)
            If N Is Nothing Then Throw New ArgumentNullException()
            SyncLock _LocalNotifications
                _LocalNotifications.Add(N)
            End SyncLock
        End Sub
        ''' <summary>
        ''' After the base delivery, takes a single MostRecent snapshot and walks the local queue.
        ''' Each notification whose device time is at or before the snapshot is removed and sent to
        ''' every field implementing INotificationRecipient, to the trace and to
        ''' _DeliverNotificationsTo. Later ones stay queued. Delivery follows list order, not time
        ''' order.
        ''' </summary>
        Protected Overrides Sub DeliverExternalNotifications()
            MyBase.DeliverExternalNotifications()
            SyncLock _LocalNotifications
                With _LocalNotifications
                    Dim t = _Time.MostRecent
                    Dim iter As Integer = 0
                    ' The index advances only when an item is kept, because RemoveAt shifts the
                    ' next item into the current slot. Example: [due, future, due] removes index
                    ' 0, keeps the future item at index 0, then finds the second due item at index
                    ' 1.
                    Do While iter < .Count
                        Dim n As NotificationWithTime = .Item(iter)
                        ' The comparison uses device time, so a notification stamped at exactly
                        ' the snapshot time is delivered in this pass.
                        If n.Time.DeviceTime <= t.DeviceTime Then
                            .RemoveAt(iter)
                            ' Recipients are found by reflection on each delivery, so a recipient
                            ' that Initialize did not synchronize can still receive notifications.
                            For Each f As Reflection.FieldInfo In Me.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                                Dim Receiver As INotificationRecipient = TryCast(f.GetValue(Me), INotificationRecipient)
                                If Receiver Is Nothing Then Continue For
                                Receiver.NotificationDelivery(n)
                            Next
                            Trace.Add(n)
                            ' The lock is still held during these callbacks. A callback that
                            ' queues another local notification on the same thread re-enters the
                            ' monitor, and the new item is appended and examined in this same
                            ' pass; other threads block until the pass ends.
                            If _DeliverNotificationsTo IsNot Nothing Then _DeliverNotificationsTo.Invoke(n)
                        Else
                            iter = iter + 1
                        End If
                    Loop
                End With
            End SyncLock
        End Sub
#End Region

#Region " Info Fetching "
        ''' <summary>
        ''' Turns DTMF announcements from the script into device reads on the heartbeat thread. Each
        ''' announcement adds one to a counter, and each non-status heartbeat with a positive
        ''' counter reads one captured digit and its measurements, then decrements.
        ''' </summary>
        Friend Class InfoFetcher
            Implements IHeartbeatRecipient
            Private _App As AI7280_CO_Simulator
            Friend Sub New(ByVal App As AI7280_CO_Simulator)
                _App = App
            End Sub
            ''' <summary>
            ''' Number of announced DTMF events not yet read; changed only under _Lock and never
            ''' allowed below zero.
            ''' </summary>
            Private _FetchDTMF As Integer = 0
            ''' <summary>
            ''' Set after a fetch that found digits. The next fetch first deletes the captured entry
            ''' it already reported, so index 0 then holds the next digit. The flag persists when
            ''' the counter reaches zero, so a later burst also begins with a delete.
            ''' </summary>
            Private _DeleteDTMF As Boolean = False
            Private _Lock As New Object
            Public Sub FetchDTMF()
                SyncLock _Lock
                    _FetchDTMF = _FetchDTMF + 1
                End SyncLock
            End Sub
            ''' <summary>
            ''' Status frames are skipped; fetching runs only on the other heartbeats.
            ''' </summary>
            Private Sub HeartBeat(ByVal Interval As Integer, ByVal StatusFrame As Boolean) Implements IHeartbeatRecipient.HeartBeat
                If StatusFrame Then Return
                If _FetchDTMF > 0 Then
                    With _App
                        ' The delete is queued ahead of the reads, so it reaches the device in the
                        ' same batch before NumDigits and Digit are read.
                        If _DeleteDTMF Then .HopSet("DTMFCap.Delete", True) = 1
                        Dim DigitCount = .Queue_HopGet("DTMFCap.NumDigits", 0, Nothing)
                        .HopSet("DTMFCap.Index", True) = 0
                        Dim Digit = .Queue_HopGet("DTMFCap.Digit", 0, Nothing)
                        Dim nHF As INumericResponse = .Queue_HopGet("DTMFCap.HighFreq", -1, Nothing)
                        Dim nLF As INumericResponse = .Queue_HopGet("DTMFCap.LowFreq", -1, Nothing)
                        Dim nHL As INumericResponse = .Queue_HopGet("DTMFCap.HighLevel", -1, Nothing)
                        Dim nLL As INumericResponse = .Queue_HopGet("DTMFCap.LowLevel", -1, Nothing)
                        Dim nST As INumericResponse = .Queue_HopGet("DTMFCap.StartTime", -1, Nothing)
                        Dim nED As INumericResponse = .Queue_HopGet("DTMFCap.StopTime", -1, Nothing)
                        ' One Release sends the delete, the index select and all eight reads
                        ' together.
                        .Release()
                        ' A digit response of 0 or less produces no notification. The stop time is
                        ' passed only when the device reported at least one digit; otherwise StopTime
                        ' stays empty.
                        If Digit.Response > 0 Then
                            Dim StopTime As Nullable(Of Double)
                            If DigitCount.Response > 0 Then StopTime = nED.Response
                            _App.Notifier.DTMF(nST.Response, _
                                               StopTime, Frequency.InHz(nHF.Response), _
                                               Frequency.InHz(nLF.Response), _
                                               SignalLevel.InVrms(nHL.Response), _
                                               SignalLevel.InVrms(nLL.Response))
                        End If
                        ' Updated after the notification, under the same lock that FetchDTMF uses
                        ' for its increment.
                        SyncLock _Lock
                            _DeleteDTMF = DigitCount.Response > 0
                            If _FetchDTMF > 0 Then
                                _FetchDTMF = _FetchDTMF - 1
                            End If
                        End SyncLock
                    End With
                End If
            End Sub

        End Class
#End Region

#Region " Line State "
        ''' <summary>
        ''' Device-specific line state detector whose off-hook threshold is stored on the telephone
        ''' interface, so reads and writes of ThresholdOffHookCurrent go straight to the device.
        ''' </summary>
        Public Class LineStateDetector
            Inherits Obtaza.cyneLin.LineStateDetector
            Private _App7280 As AI7280_CO_Simulator
            Friend Sub New(ByVal App As AI7280_CO_Simulator)
                MyBase.New(App)
                _App7280 = App
            End Sub
            ''' <summary>
            ''' Base defaults are applied first, then the threshold is set to 10 mA on the device.
            ''' </summary>
            Public Overrides Sub ResetToDefaults()
                MyBase.ResetToDefaults()
                ThresholdOffHookCurrent = DCCurrent.InMilliAmps(10)
            End Sub
            Public Property ThresholdOffHookCurrent() As DCCurrent
                Get
                    Return _App7280.TelInt.OffHookCurrentThreshold
                End Get
                Set(ByVal value As DCCurrent)
                    _App7280.TelInt.OffHookCurrentThreshold = value
                End Set
            End Property
        End Class
#End Region

#Region " Support Script Management "
        ''' <summary>
        ''' Runs the support script and translates application calls into script work. Each nested
        ''' process class writes numbered local variables into one script processor with Poke, then
        ''' resumes that script or raises an interrupt flag. Most calls end with _App.Release, so
        ''' their writes go out together. Incoming packets from the script are decoded in
        ''' ReceivedPacketHandler.
        ''' </summary>
        Friend Class SupportScriptManager : Inherits SupportScript
            ''' <summary>
            ''' Base for the process wrappers. It copies the application reference from the manager,
            ''' which relies on the manager's constructor setting _App before Initialize creates any
            ''' process.
            ''' </summary>
            Protected MustInherit Class SupportScriptProcess : Inherits SupportScript.SupportProcess
                Protected _App As AI7280_CO_Simulator
                Protected _Manager As SupportScriptManager = Nothing
                Public Sub New(ByVal SupportingScript As SupportScriptManager, ByVal ScriptingProcessor As ScriptProcessor)
                    MyBase.New(SupportingScript, ScriptingProcessor)
                    _App = SupportingScript._App
                    _Manager = SupportingScript
                End Sub
            End Class
            Private Class ActivatorProcess : Inherits SupportScriptProcess
                ''' <summary>
                ''' Values are the variable numbers passed to Poke; they must agree with the
                ''' variables the support script reads.
                ''' </summary>
                Private Enum LocalVariable
                    ActivateFSK = 1
                    FSKStartAtRollCount = 2
                    FSKStartAtTimer = 3
                    MarkLevel = 4
                    SpaceLevel = 5
                    MarkFreq = 6
                    SpaceFreq = 7
                    MarkTime = 8
                    SpaceTime = 9
                    FSKMode = 10
                    FSKStartPhase = 11
                    ActivateMF = 12
                    MFStartAtRollCount = 13
                    MFStartAtTimer = 14
                End Enum
                Public Sub New(ByVal SupportingScript As SupportScriptManager, ByVal ScriptingProcessor As ScriptProcessor)
                    MyBase.New(SupportingScript, ScriptingProcessor)
                End Sub
                ''' <summary>
                ''' Queues the start roll count and timer, clears the start-phase variable, sets the
                ''' activate flag, and queues a resume of the script. Everything reaches the device
                ''' in the single Release at the end.
                ''' </summary>
                Friend Sub StartFSKGenerator(ByVal RollCount As Integer, ByVal TimerA As Double)
                    With _Processor
                        .Poke(LocalVariable.FSKStartAtRollCount, True, "FSKStartAtRollCount") = RollCount
                        .Poke(LocalVariable.FSKStartAtTimer, True, "FSKStartAtTimer") = TimerA
                        .Poke(LocalVariable.FSKStartPhase, True, "FSKMode") = 0
                        .Poke(LocalVariable.ActivateFSK, True, "ActivateFSK") = 1
                        .ResumeScript(True)
                    End With
                    _App.Release()
                End Sub
                ''' <summary>
                ''' Queues mark and space frequencies, Vrms levels and bit durations, plus a script
                ''' resume, all sent by one Release. Configure calls this before it touches the FSK
                ''' data area.
                ''' </summary>
                Friend Sub ConfigureFSKGenerator(ByVal Settings As FSKPhysicalSettings)
                    With _Processor
                        .Poke(LocalVariable.FSKStartPhase, True, "FSKMode") = 0
                        .Poke(LocalVariable.MarkFreq, True, "MarkFreq") = Settings.MarkFrequency.Value
                        .Poke(LocalVariable.MarkLevel, True, "MarkLevel") = Settings.MarkLevel.ToVrms.Value
                        .Poke(LocalVariable.MarkTime, True, "MarkTime") = Settings.MarkBitDuration.Value
                        .Poke(LocalVariable.SpaceFreq, True, "SpaceFreq") = Settings.SpaceFrequency.Value
                        .Poke(LocalVariable.SpaceLevel, True, "SpaceLevel") = Settings.SpaceLevel.ToVrms.Value
                        .Poke(LocalVariable.SpaceTime, True, "SpaceTime") = Settings.SpaceBitDuration.Value
                        .ResumeScript(True)
                    End With
                    _App.Release()
                End Sub
                ''' <summary>
                ''' Same sequence as the FSK start, with the MF start time and the MF activate flag.
                ''' </summary>
                Friend Sub StartMFGenerator(ByVal RollCount As Integer, ByVal TimerA As Double)
                    With _Processor
                        .Poke(LocalVariable.MFStartAtRollCount, True, "MFStartAtRollCount") = RollCount
                        .Poke(LocalVariable.MFStartAtTimer, True, "MFStartAtTimer") = TimerA
                        .Poke(LocalVariable.ActivateMF, True, "ActivateMF") = 1
                        .ResumeScript(True)
                    End With
                    _App.Release()
                End Sub

            End Class
            ''' <summary>
            ''' Wraps the script process that plays on/off cadences for any signal mask. Ringing and
            ''' general pattern calls share it.
            ''' </summary>
            Private Class PatternGeneratorProcess : Inherits SupportScriptProcess
                Private Enum LocalVariable
                    PatternStartAtRollCount = 1
                    PatternStartAtTimer = 2
                    PatternCycleCount = 3
                    PatternCadence = 4
                    PatternOnTime1 = 5
                    PatternOffTime1 = 6
                    PatternOnTime2 = 7
                    PatternOffTime2 = 8
                    PatternOnTime3 = 9
                    PatternOffTime3 = 10
                    PatternFinalState = 11
                    PatternMask = 12
                End Enum
                Private _Mask As SignalMask = SignalMask.Noise
                Public Sub New(ByVal SupportingScript As SupportScriptManager, ByVal ScriptingProcessor As ScriptProcessor)
                    MyBase.New(SupportingScript, ScriptingProcessor)
                End Sub
                ''' <summary>
                ''' Accepts Nothing, a Cadence or a RepeatingCadence with at most three intervals.
                ''' Nothing programs a zero-interval, zero-count pattern with the final state True.
                ''' Type and interval checks throw before any Poke, so a rejected pattern leaves the
                ''' script variables untouched. Example: a RepeatingCadence of 400/200 ms and
                ''' 400/2000 ms repeated 5 times writes count 5, cadence 2, OnTime1 400, OffTime1
                ''' 200, OnTime2 400, OffTime2 2000.
                ''' </summary>
                Friend Sub StartPattern(ByVal Mask As SignalMask, ByVal Pattern As ISignalPattern, ByVal AtRollOverCount As Integer, ByVal AtTimer As Double)
                    With _Processor
                        If Pattern IsNot Nothing Then
                            Dim count = 1, IsActiveAfter = False
                            Dim c = TryCast(Pattern, Cadence)
                            If c Is Nothing Then _
                                Throw New NotSupportedException("Pattern " & TypeName(Pattern) & " is not supported in this context. Try " & GetType(Cadence).Name & " or " & GetType(RepeatingCadence).Name)
                            Dim rc = TryCast(c, RepeatingCadence)
                            If rc IsNot Nothing Then
                                ' Only a RepeatingCadence supplies a repeat count and final state;
                                ' a plain Cadence keeps count 1 and IsActiveAfter False.
                                count = rc.RepeatCount
                                IsActiveAfter = rc.IsActiveAfter
                            End If
                            If c.IntervalCount > 3 Then Throw New NotSupportedException("This pattern generator only supports up to 3 intervals.")
                            .Poke(LocalVariable.PatternCycleCount, True, "Pattern Count") = count
                            .Poke(LocalVariable.PatternCadence, True, "Pattern Cadence") = c.IntervalCount
                            ' Only the slots for existing intervals are written; slots for higher
                            ' intervals keep their previous values, and the cadence count tells
                            ' how many apply.
                            If c.IntervalCount >= 1 Then
                                .Poke(LocalVariable.PatternOnTime1, True, "Pattern OnTime1") = c.OnTime(0).ValueInMilliseconds
                                .Poke(LocalVariable.PatternOffTime1, True, "Pattern OffTime1") = c.OffTime(0).ValueInMilliseconds
                                If c.IntervalCount >= 2 Then
                                    .Poke(LocalVariable.PatternOnTime2, True, "Pattern OnTime2") = c.OnTime(1).ValueInMilliseconds
                                    .Poke(LocalVariable.PatternOffTime2, True, "Pattern OffTime2") = c.OffTime(1).ValueInMilliseconds
                                    If c.IntervalCount >= 3 Then
                                        .Poke(LocalVariable.PatternOnTime3, True, "Pattern OnTime3") = c.OnTime(2).ValueInMilliseconds
                                        .Poke(LocalVariable.PatternOffTime3, True, "Pattern OffTime3") = c.OffTime(2).ValueInMilliseconds
                                    End If
                                End If
                            End If
                            .Poke(LocalVariable.PatternFinalState, True, "Pattern final state") = IsActiveAfter
                        Else
                            .Poke(LocalVariable.PatternCycleCount, True, "Pattern Count") = 0
                            .Poke(LocalVariable.PatternCadence, True, "Pattern Cadence") = 0
                            .Poke(LocalVariable.PatternFinalState, True, "Pattern final state") = True
                        End If
                        ' Mask and start time are queued last, just before the resume, and all of
                        ' it goes out in one Release.
                        .Poke(LocalVariable.PatternMask, True, "PatternMask") = Mask
                        .Poke(LocalVariable.PatternStartAtRollCount, True, "PatternStartAtRollCount") = AtRollOverCount
                        .Poke(LocalVariable.PatternStartAtTimer, True, "PatternStartAtTimer") = AtTimer
                        .ResumeScript(True)
                        _Mask = Mask
                    End With
                    _App.Release()
                End Sub
                ''' <summary>
                ''' Queues the final-state value first, then sets the Int_StopPattern flag, so both
                ''' reach the device in one Release.
                ''' </summary>
                Friend Sub StopPattern(ByVal LeaveActive As Boolean)
                    With _Processor
                        .Poke(LocalVariable.PatternFinalState, True, "Pattern final state") = LeaveActive
                    End With
                    With _App
                        .HopSet("System.FlagSet", True) = InterruptAssignment.Int_StopPattern
                        .Release()
                    End With
                End Sub
            End Class
            ''' <summary>
            ''' Wraps the script's main process, which handles respawn requests and download setup,
            ''' both signalled through the Int_Notify flag.
            ''' </summary>
            Private Class MainProcess : Inherits SupportScriptProcess
                Private Enum LocalVariable
                    TalkBackSource = 1
                    RespawnProcess = 2
                    DownloadBottom = 3
                    DownloadTop = 4
                    DownloadIndex = 5
                    DownloadLength = 6
                    DownloadSource = 7
                    DownloadBlockSize = 8
                    DownloadInterval = 9
                End Enum
                Private Enum TalkbackDestinations
                    None = 0
                    Com = 1
                    USB = 2
                End Enum
                Public Sub New(ByVal SupportingScript As SupportScriptManager, ByVal ScriptingProcessor As ScriptProcessor)
                    MyBase.New(SupportingScript, ScriptingProcessor)
                    With _Processor
                        ' Written immediately, not queued, during Initialize. A medium other than
                        ' COM or USB leaves the variable unwritten.
                        Select Case _App.ConnectedVia.MediumType
                            Case CommunicationMediumType.COM
                                .Poke(LocalVariable.TalkBackSource, False, Nothing) = TalkbackDestinations.Com
                            Case CommunicationMediumType.USB
                                .Poke(LocalVariable.TalkBackSource, False, Nothing) = TalkbackDestinations.USB
                        End Select
                    End With
                End Sub
                ''' <summary>
                ''' The caller chooses queued or immediate writes. When Queue is True, both the
                ''' variable and the flag wait for the caller's next Release.
                ''' </summary>
                Friend Sub RespawnProcess(ByVal Process As ProcessAssignment, ByVal Queue As Boolean)
                    _Processor.Poke(LocalVariable.RespawnProcess, Queue, "RespawnProcess") = Process
                    _App.HopSet("System.FlagSet", Queue) = InterruptAssignment.Int_Notify
                End Sub
                ''' <summary>
                ''' Queues all download parameters, with the source written last, then raises
                ''' Int_Notify; one Release sends everything.
                ''' </summary>
                Friend Sub InitiateDownload(ByVal Source As DownloadSources, ByVal Index As Integer, ByVal Bottom As Integer, ByVal Top As Integer, ByVal Length As Integer, ByVal BlockSize As Integer, ByVal Interval As Double)
                    With _Processor
                        .Poke(LocalVariable.DownloadIndex, True, "Download Index") = Index
                        .Poke(LocalVariable.DownloadBottom, True, "Download Bottom") = Bottom
                        .Poke(LocalVariable.DownloadTop, True, "Download Top") = Top
                        .Poke(LocalVariable.DownloadLength, True, "Download Length") = Length
                        .Poke(LocalVariable.DownloadBlockSize, True, "Download Blocks") = BlockSize
                        .Poke(LocalVariable.DownloadInterval, True, "Download Interval") = Interval
                        .Poke(LocalVariable.DownloadSource, True, "Download Source") = Source
                    End With
                    With _App
                        .HopSet("System.FlagSet", True) = InterruptAssignment.Int_Notify
                        .Release()
                    End With
                End Sub
            End Class
            ''' <summary>
            ''' Wraps the FSK detector process; only the minimum mark time is written from here.
            ''' </summary>
            Private Class FSKDecoderProcess : Inherits SupportScriptProcess
                Private Enum FSKDecoderVariables
                    MinMarkTime = 1
                    MinCSBytes = 2
                    MaxFramingErrors = 3
                    MinMessageBytes = 4
                End Enum
                Public Sub New(ByVal SupportingScript As SupportScriptManager, ByVal ScriptingProcessor As ScriptProcessor)
                    MyBase.New(SupportingScript, ScriptingProcessor)
                End Sub
                Friend Sub SetFSKDecoderSettings(ByVal MinMarkTime As TimeInterval)
                    With _Processor
                        .Poke(FSKDecoderVariables.MinMarkTime, True, "MinMarkTime") = MinMarkTime.Value
                    End With
                    _App.Release()
                End Sub
            End Class
            Private _App As AI7280_CO_Simulator = Nothing
            ''' <summary>
            ''' One reservable resource shared by the AC and DC recorders, so only one capture
            ''' download can run at a time. InitiateDownload refuses to start unless it is reserved.
            ''' </summary>
            Friend ReadOnly DownloadResource As New ReservableResource("Download", Nothing)
            ''' <summary>
            ''' Frames built once in Initialize and reused for every download packet; each packet
            ''' replaces the channel sample arrays before handing the frame on.
            ''' </summary>
            Private _DCSampleFrame As SampleWriterFrame = Nothing
            Private _ACSampleFrame As SampleWriterFrame = Nothing
            Private _DTMFStart As TimeStamp = Nothing

            Private _Notifier As MainProcess = Nothing
            Private _Activator As ActivatorProcess = Nothing
            Private _Pattern As PatternGeneratorProcess = Nothing
            Private _FSKDecoder As FSKDecoderProcess = Nothing
            Friend Sub New(ByVal App As AI7280_CO_Simulator)
                MyBase.New(App)
                _App = App
            End Sub
            ''' <summary>
            ''' Runs the embedded support script as the main process and fails with a critical
            ''' exception if it does not start. It then wraps the processors in the activator,
            ''' pattern and FSK detector slots, and builds the download frames: DC with voltage then
            ''' current channels, AC with a single voltage channel.
            ''' </summary>
            Friend Overrides Sub Initialize()
                Dim p = _App.Scripting.RunScript(ProcessAssignment.MainProcess, My.Resources.ai7280SupportScript)
                If p Is Nothing Then Throw New aiDeviceException("Unable to launch support script", ExceptionSeverity.Critical)
                _Notifier = New MainProcess(Me, p)
                _Activator = New ActivatorProcess(Me, _App.Scripting(ProcessAssignment.Activator))
                _Pattern = New PatternGeneratorProcess(Me, _App.Scripting(ProcessAssignment.PatternGenerator))
                _FSKDecoder = New FSKDecoderProcess(Me, _App.Scripting(ProcessAssignment.FSKDetector))
                _DCSampleFrame = New SampleWriterFrame(DCRecordingManager.DefaultSampleRate)
                With _DCSampleFrame
                    .AddChannel(DCRecordingManager.VoltageSampleFormat)
                    .AddChannel(DCRecordingManager.CurrentSampleFormat)
                End With
                _ACSampleFrame = New SampleWriterFrame(ACRecordingManager.DefaultSampleRate)
                With _ACSampleFrame
                    .AddChannel(ACRecordingManager.VoltageSampleFormat)
                End With
                _DTMFStart = Nothing
            End Sub
            Friend Overrides Sub Shutdown()
                ' Stops every script on the device when the application shuts down.
                _App.Scripting.StopAllScripts(False)
            End Sub

            Friend Sub RespawnProcess(ByVal Process As ProcessAssignment, ByVal Queue As Boolean)
                _Notifier.RespawnProcess(Process, Queue)
            End Sub
            ''' <summary>
            ''' Value sent to the script to pick the capture to download; packets come back tagged
            ''' with the matching DownloadTypes value in payload byte 1.
            ''' </summary>
            Friend Enum DownloadSources As Byte
                ACCapture = 1
                DCCapture = 2
            End Enum
            ''' <summary>
            ''' First payload byte of each long binary packet from the script.
            ''' </summary>
            Private Enum MessageTypes As Byte
                Notification = 1
                Download = 3
                FSkMessage = 4
            End Enum
            Private Enum DownloadTypes As Byte
                ACCapture = 1
                DCCapture = 2
            End Enum
            ''' <summary>
            ''' Single-bit flags written to System.FlagSet; only Int_Notify and Int_StopPattern are
            ''' raised from this file.
            ''' </summary>
            Private Enum InterruptAssignment
                OffHook = &H1I
                OnHook = &H2I
                DinAChange = &H4I
                DinBChange = &H8I
                DTMFDetect = &H10I
                DTMFCaptureStart = &H20I
                DTMFCaptureEnd = &H40I
                Int_TimerIntPeriod = &H80I
                Int_MeTimer = &H100I
                Int_Notify = &H200I
                Int_StopPattern = &H400I
            End Enum
            ''' <summary>
            ''' Script processor slot numbers used when running the script and looking up its
            ''' processes.
            ''' </summary>
            Friend Enum ProcessAssignment
                MainProcess = 1
                PatternGenerator = 2
                Activator = 3
                FSKDetector = 4
                Activator2 = 5
            End Enum
            ''' <summary>
            ''' The caller must hold DownloadResource; otherwise a ResourceConflictException is
            ''' thrown before any variable is written.
            ''' </summary>
            Friend Sub InitiateDownload(ByVal Source As DownloadSources, ByVal Index As Integer, ByVal Bottom As Integer, ByVal Top As Integer, ByVal Length As Integer, ByVal BlockSize As Integer, ByVal Interval As Double)
                If Not DownloadResource.IsReserved Then Throw New ResourceConflictException("Cannot initiate download without reservation!")
                _Notifier.InitiateDownload(Source, Index, Bottom, Top, Length, BlockSize, Interval)
            End Sub
            Friend Sub StartFSKGenerator(ByVal AtRollOverCount As Integer, ByVal AtTimer As Double)
                _Activator.StartFSKGenerator(AtRollOverCount, AtTimer)
            End Sub
            Friend Sub ConfigureFSKGenerator(ByVal Settings As FSKPhysicalSettings)
                _Activator.ConfigureFSKGenerator(Settings)
            End Sub
            Friend Sub StartMFGenerator(ByVal AtRollOverCount As Integer, ByVal AtTimer As Double)
                _Activator.StartMFGenerator(AtRollOverCount, AtTimer)
            End Sub
            Friend Sub StartPattern(ByVal Mask As SignalMask, ByVal Pattern As ISignalPattern, ByVal AtRollOverCount As Integer, ByVal AtTimer As Double)
                _Pattern.StartPattern(Mask, Pattern, AtRollOverCount, AtTimer)
            End Sub
            Friend Sub StopPattern(ByVal LeaveActive As Boolean)
                _Pattern.StopPattern(LeaveActive)
            End Sub
            ''' <summary>
            ''' Decodes each long binary packet by its first byte: 1 is a text notification, 3 a
            ''' block of downloaded capture samples, 4 a received FSK message. Other packet classes,
            ''' payloads shorter than 2 bytes and unknown type bytes are ignored. Every exception is
            ''' passed to OnException, so a malformed packet never propagates back into the channel.
            ''' </summary>
            Public Sub ReceivedPacketHandler(ByVal P As Packet)
                Try
                    Dim LP = TryCast(P, PacketLongBinary)
                    If LP Is Nothing Then Return
                    With LP
                        If .Payload.Length < 2 Then Return
                        Select Case .Payload(0)
                            Case MessageTypes.Notification
                                ' Notification text is the ASCII after the type byte, split on
                                ' colons. Example: "On:12.5" gives the keyword "On" and the device
                                ' timer 12.5. Unrecognised keywords fall through without any
                                ' action.
                                Dim sData As String = ""
                                If .Payload.Length > 1 Then _
                                    sData = System.Text.Encoding.ASCII.GetString(.Payload, 1, .Payload.Length - 1)
                                Dim sComponents = Split(sData, ":")
                                .TraceName = "Notification packet: " & sData
                                Select Case sComponents(0)
                                    Case "Start"
                                        .TraceName = "Script Startup "
                                        ' Start needs at least a hookswitch value and a rollover
                                        ' in seconds. Example: "Start:1:100" reports off-hook with
                                        ' a 100 s rollover; "Start:0:50" reports on-hook with a 50
                                        ' s rollover.
                                        If sComponents.Length < 3 Then
                                            Throw New System.IO.InvalidDataException("Malformed startup packet detected. Too few tokens.")
                                        End If
                                        Dim HS As Double
                                        Dim RolloverSeconds As Double = 100
                                        If Not Double.TryParse(sComponents(1), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, HS) Then
                                            Throw New System.IO.InvalidDataException("Malformed startup packet detected. Bad hookswitch value.")
                                        End If
                                        If Not Double.TryParse(sComponents(2), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, RolloverSeconds) Then
                                            Throw New System.IO.InvalidDataException("Malformed startup packet detected. Bad hookswitch value.")
                                        End If
                                        ' The rollover must be set before Start runs, so the time
                                        ' base begins with the device's interval.
                                        _App.Time.RolloverInterval = RolloverSeconds
                                        _App.Time.Start()
                                        Dim LineState As Telephone_Line_State = Telephone_Line_State.On_Hook
                                        If HS <> 0 Then LineState = Telephone_Line_State.Off_Hook
                                        ' The initial line state is stamped with the epoch of the
                                        ' time base that has just started.
                                        Dim t = _App.Time.Epoch
                                        _App.NotificationDelivery(New SignalDetectedNotification(_App, t, New DetectedLineStateChange(t, LineState)))
                                        .TraceName &= [Enum].GetName(LineState.GetType(), LineState) & " with timer rollover at = " & RolloverSeconds & " seconds"

                                    Case "On"
                                        ' Timer values are parsed with the invariant culture; a
                                        ' bad number throws and is reported through OnException.
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        .TraceName = "On hook notification @" & t
                                        _App.NotificationDelivery(New SignalDetectedNotification(_App, t, New DetectedLineStateChange(t, Telephone_Line_State.On_Hook)))
                                    Case "Off"
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        _App.NotificationDelivery(New SignalDetectedNotification(_App, t, New DetectedLineStateChange(t, Telephone_Line_State.Off_Hook)))
                                        .TraceName = "Off hook notification @" & t
                                    Case "FS"
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        _App.NotificationDelivery(New ActionNotification(_App, t, ActionType.FSK_Generator_Started))
                                        .TraceName = "FSK Generator Started @" & t
                                    Case "FE"
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        _App.NotificationDelivery(New ActionNotification(_App, t, ActionType.FSK_Generator_Finished))
                                        .TraceName = "FSK Generator Completed @" & t
                                    Case "MS"
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        _App.NotificationDelivery(New ActionNotification(_App, t, ActionType.MF_Generator_Started))
                                        .TraceName = "MF Generator Started @" & t
                                    Case "ME"
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        _App.NotificationDelivery(New ActionNotification(_App, t, ActionType.MF_Generator_Completed))
                                        .TraceName = "MF Generator Completed @" & t
                                    Case "PS"
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        _App.NotificationDelivery(New ActionNotification(_App, t, ActionType.Pattern_Generator_Started))
                                        .TraceName = "Pattern Generator Started @" & t
                                    Case "PE"
                                        Dim t = _App.Time.DeviceTimerToTimeStamp(Double.Parse(sComponents(1), Globalization.CultureInfo.InvariantCulture))
                                        ' A third field other than 0 means the pattern left its
                                        ' signal active.
                                        Dim val = Double.Parse(sComponents(2), Globalization.CultureInfo.InvariantCulture) <> 0
                                        _App.NotificationDelivery(New PatternCompleteNotification(_App, t, val))
                                        .TraceName = "Pattern Generator Completed @ " & t
                                        If val Then .TraceName &= " (signal left active)"
                                    Case "DTMF"
                                        .TraceName = "DTMF detected"
                                        ' Only counts the event; the Fetcher reads the digit on a
                                        ' later heartbeat.
                                        _App.Fetcher.FetchDTMF()
                                End Select
                            Case MessageTypes.Download
                                ' Byte 1 gives the capture type, byte 2 is non-zero on the final
                                ' packet, and samples start at byte 3.
                                Dim bIsLast As Boolean = .Payload(2) <> 0
                                Dim n As Integer
                                Select Case .Payload(1)

                                    Case DownloadTypes.ACCapture
                                        .TraceName = "AC download packet"
                                        ' Two bytes per AC sample, read as Int16 and scaled by
                                        ' 10/32767, so 32767 maps to 10.0 and -16384 to about
                                        ' -5.0. An odd trailing byte is dropped by the integer
                                        ' division; for example a 9-byte payload holds 3 samples.
                                        n = (.Payload.Length - 3) \ 2
                                        Dim da(n - 1) As Double
                                        For i = 0 To n - 1
                                            da(i) = Convert.ToDouble(BitConverter.ToInt16(.Payload, 3 + i * 2)) * (10.0 / 32767.0)
                                        Next
                                        ' The whole channel array is replaced, then the frame goes
                                        ' to the AC recorder with the final-packet flag.
                                        _ACSampleFrame.Channel(SampleSource.AC_Voltage).Samples = da
                                        _App.ACRecording.ReceivedDownloadSamples(bIsLast, _ACSampleFrame)
                                        .TraceName = "AC download packet with " & n & " samples"
                                    Case DownloadTypes.DCCapture
                                        .TraceName = "DC download packet"
                                        ' Three bytes per DC sample, so a 9-byte payload holds 2
                                        ' samples.
                                        n = (.Payload.Length - 3) \ 3
                                        Dim dVoltage(n - 1) As Double
                                        Dim dCurrent(n - 1) As Double
                                        For i = 0 To n - 1
                                            Dim offset As Integer = 3 * i + 3
                                            'each sample packs two 12 bit values into three octets
                                            Dim w1 = ((.Payload(offset + 1) And &HFI) * 256I) + .Payload(offset)
                                            ' Bit 11 set means negative, and the XOR fills bits 12
                                            ' to 31 to sign-extend. Example: bytes &HFF, &H0F give
                                            ' w1 = &HFFF, which becomes -1 and then a voltage of
                                            ' -0.1.
                                            If (w1 And &H800I) > 0 Then
                                                w1 = w1 Xor &HFFFFF000I
                                            End If

                                            ' Upper nibble of the middle byte plus 16 times the
                                            ' third byte. Example: bytes &H34, &HA2, &H7F give w1
                                            ' = &H234 = 564 (56.4 after scaling) and w2 = 10 +
                                            ' 2032 = 2042 (204.2), with no sign bit set.
                                            Dim w2 = (Convert.ToInt32(.Payload(offset + 1)) And &HF0I) \ &H10I + &H10I * (.Payload(offset + 2))
                                            If (w2 And &H800I) > 0 Then
                                                w2 = w2 Xor &HFFFFF000I
                                            End If
                                            dVoltage(i) = Convert.ToDouble(w1) * 0.1
                                            dCurrent(i) = Convert.ToDouble(w2) * 0.1
                                        Next
                                        With _DCSampleFrame
                                            .Channel(SampleSource.DC_Voltage).Samples = dVoltage
                                            .Channel(SampleSource.DC_Current).Samples = dCurrent
                                        End With
                                        _App.DCRecording.ReceivedDownloadSamples(bIsLast, _DCSampleFrame)
                                        .TraceName = "DC download packet with " & n & " samples"
                                End Select
                                ' Marks the final packet of a download in the trace.
                                If bIsLast Then .TraceName &= "[FINAL]"
                            Case MessageTypes.FSkMessage
                                ' FSK message layout: ASCII "start:mark:stop:level" after the type
                                ' byte, a carriage return (13), then the raw message bytes.
                                If .Payload.Length <= 2 Then Throw New System.IO.InvalidDataException("Invalid FSK message packet detected. packet is too short")
                                'Find out where the 13 delimiter is
                                Dim iCrFound As Integer = -1
                                ' The search starts at byte 0, which holds the type value 4, so it
                                ' cannot match and the first CR found is the delimiter.
                                For i = 0 To .Payload.Length - 1
                                    If .Payload(i) = 13 Then
                                        iCrFound = i
                                        Exit For
                                    End If
                                Next
                                If iCrFound < 0 Then Throw New System.IO.InvalidDataException("Invalid FSK message packet detected. No CR delimiter present")
                                ' The count iCrFound takes bytes 1 through iCrFound, so the CR
                                ' ends up at the end of the last field. The level parse still
                                ' succeeds because NumberStyles.Float allows trailing white space,
                                ' and CR counts as white space.
                                Dim sMessage = System.Text.Encoding.ASCII.GetString(.Payload, 1, iCrFound)
                                Dim details = Split(sMessage, ":")
                                If details.Length < 4 Then Throw New System.IO.InvalidDataException("Invalid FSK message packet detected. Too few details present")
                                Dim fStartTime As Double, d As Double, nMark As Integer, NSignal As SignalLevel, iLen As Integer
                                If Not Double.TryParse(details(0), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, fStartTime) Then
                                    Throw New System.IO.InvalidDataException("Malformed FSK message notification. Expected double parameter")
                                End If
                                If Not Double.TryParse(details(1), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) Then
                                    Throw New System.IO.InvalidDataException("Malformed FSK message notification. Expected double parameter")
                                End If
                                ' The mark index arrives as a double and is rounded to the nearest
                                ' integer, with halves going to the even value.
                                nMark = Convert.ToInt32(d)
                                Dim fStopTime As Double
                                If Not Double.TryParse(details(2), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, fStopTime) Then
                                    Throw New System.IO.InvalidDataException("Malformed FSK message notification. Expected double parameter")
                                End If
                                If Not Double.TryParse(details(3), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) Then
                                    Throw New System.IO.InvalidDataException("Malformed FSK message notification. Expected double parameter")
                                End If
                                NSignal = SignalLevel.InVrms(d)
                                ' Bytes after the CR form the message. Example: a type byte,
                                ' "1.5:2:3.25:0.1" (14 characters), CR and 2 data bytes make 18
                                ' bytes, with CR at index 15 and iLen 18 - 15 - 1 = 2.
                                iLen = .Payload.Length - iCrFound - 1
                                With LP
                                    .TraceName = "FSK Data " & " (StartTime=" & fStartTime & " StopTime= " & fStopTime & " MarkIndex = " & nMark & " Length=" & iLen & ")"
                                    _App.Notifier.FSKMessage(0, fStartTime, fStopTime, nMark, iLen)
                                    ' With iLen 0 the array is empty and Array.Copy copies
                                    ' nothing, so an empty message still produces both notifier
                                    ' calls.
                                    Dim a(iLen - 1) As Byte
                                    Array.Copy(.Payload, iCrFound + 1, a, 0, iLen)
                                    _App.Notifier.FSKMessageData(0, 0, a)

                                End With
                        End Select
                    End With

                Catch ex As Exception
                    ' Handled here and not rethrown, so the channel keeps delivering later
                    ' packets.
                    _App.OnException(ex)
                End Try
            End Sub

        End Class 'SupportScriptManager
#End Region

#Region " DTMF Capture "
#End Region

#Region " Status Management "
        ''' <summary>
        ''' Caches meter, line and ringing values from reads queued on each status cycle, and tracks
        ''' off-hook from line state notifications, not from a device read.
        ''' </summary>
        Public Class StatusManager
            Implements IAppSupportObject
            Implements INotificationRecipient
            Private _App As AI7280_CO_Simulator
            Private _MeterLevel As SignalLevel
            Private _MeterFreq As Frequency
            Private _LineVoltage As DCVoltage
            Private _LoopCurrent As DCCurrent

            ''' <summary>
            ''' Bits of the Status.A word; only Ringing_Active is read here.
            ''' </summary>
            Private Enum StatusA
                Noise_Enabled = &H1I
                ToneA_Enabled = &H2I
                ToneB_Enabled = &H4I
                ToneC_Enabled = &H8I
                ToneD_Enabled = &H10I
                FSK_Active = &H20I
                MF_Active = &H40I
                Ringing_Active = &H80I
                DC_Profile_ACtive = &H100I
                MeterPulseActive = &H200I
            End Enum

            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                _App = LinkedTo
            End Sub
            ''' <summary>
            ''' Queues the same reads as a status cycle and releases them at once, so the cached
            ''' values are filled before the heartbeat starts.
            ''' </summary>
            Friend Sub Synchronize() Implements IAppSupportObject.Synchronize
                With _App
                    QueueStatusCommands()
                    .Release()
                End With
            End Sub
            Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
                With _App
                    .Queue_HopGet("Measure.Level", 0, AddressOf OnLevelUpdate)
                    .Queue_HopGet("Measure.Freq", 0, AddressOf OnFrequencyUpdate)
                    .Queue_HopGet("Measure.LineVoltage", 0, AddressOf OnLinVoltUpdate)
                    .Queue_HopGet("Measure.LoopCurrent", 0, AddressOf OnLoopCurrentUpdate)
                    .Queue_HopGet("Status.A", 0, AddressOf OnStatusAupdate)
                End With
            End Sub
            Friend Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
            End Sub

            ''' <summary>
            ''' Takes only SignalDetectedNotification carrying a LineStateChange. One stamped
            ''' earlier than the last accepted change is ignored, so late delivery cannot roll the
            ''' state back, while equal times are accepted. Off_Hook sets the flag; every other
            ''' state, Disconnected included, clears it.
            ''' </summary>
            Private Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
                Dim sd = TryCast(Notification, SignalDetectedNotification)
                If sd Is Nothing Then Return
                'Handle line state changes
                Dim sc = TryCast(sd.Signal, LineStateChange)
                If sc Is Nothing Then Return
                If _LastLinestate IsNot Nothing AndAlso sd.Time < _LastLinestate Then Return
                Select Case sc.State
                    Case Telephone_Line_State.Off_Hook
                        _IsOffhook = True
                        _LastLinestate = sd.Time
                    Case Else
                        _IsOffhook = False
                        _LastLinestate = sd.Time
                End Select
            End Sub
#Region " Status updates "
            Private _RingingApplied As Boolean = False
            ''' <summary>
            ''' Every callback below ignores a response that is not a Double, so the previous cached
            ''' value stays.
            ''' </summary>
            Private Sub OnStatusAupdate(ByVal Response As Object, ByVal ToCommand As Object)
                If VarType(Response) <> VariantType.Double Then Return
                Dim u As Integer = Convert.ToInt32(Response)
                _RingingApplied = (u And StatusA.Ringing_Active) <> 0
            End Sub
            Private Sub OnFrequencyUpdate(ByVal Response As Object, ByVal ToCommand As Object)
                If VarType(Response) <> VariantType.Double Then Return
                _MeterFreq = Frequency.InHz(Convert.ToDouble(Response))
            End Sub
            Private Sub OnLevelUpdate(ByVal Response As Object, ByVal ToCommand As Object)
                If VarType(Response) <> VariantType.Double Then Return
                _MeterLevel = SignalLevel.InVrms(Convert.ToDouble(Response))
            End Sub
            Private Sub OnLinVoltUpdate(ByVal Response As Object, ByVal ToCommand As Object)
                If VarType(Response) <> VariantType.Double Then Return
                _LineVoltage = DCVoltage.InVolts(Convert.ToDouble(Response))
            End Sub
            Private Sub OnLoopCurrentUpdate(ByVal Response As Object, ByVal ToCommand As Object)
                If VarType(Response) <> VariantType.Double Then Return
                _LoopCurrent = DCCurrent.InMilliAmps(Convert.ToDouble(Response))
            End Sub

#End Region
            Friend Sub Shutdown() Implements IAppSupportObject.Shutdown
            End Sub


            Public ReadOnly Property IsRinging() As Boolean
                Get
                    Return _RingingApplied
                End Get
            End Property

            ''' <summary>
            ''' Built from TelInt's cached disconnect flag and this object's off-hook flag, with no
            ''' device read; Disconnected takes precedence over Off_Hook.
            ''' </summary>
            Public ReadOnly Property LineState() As Telephone_Line_State
                Get
                    With _App
                        If .TelInt.IsDisconnected Then Return Telephone_Line_State.Disconnected
                        If .TelInt.IsOffHook Then Return Telephone_Line_State.Off_Hook
                        Return Telephone_Line_State.On_Hook
                    End With
                End Get
            End Property
            Public ReadOnly Property MeterLevel() As SignalLevel
                Get
                    Return _MeterLevel
                End Get
            End Property
            Public ReadOnly Property MeterFrequency() As Frequency
                Get
                    Return _MeterFreq
                End Get
            End Property
            Public ReadOnly Property LineVoltage() As DCVoltage
                Get
                    Return _LineVoltage
                End Get
            End Property
            Public ReadOnly Property LoopCurrent() As DCCurrent
                Get
                    Return _LoopCurrent
                End Get
            End Property
            ''' <summary>
            ''' False until the first line state notification arrives, typically the one sent at
            ''' script start.
            ''' </summary>
            Private _IsOffhook As Boolean = False
            Public ReadOnly Property IsOffHook() As Boolean
                Get
                    Return _IsOffhook
                End Get
            End Property
            ''' <summary>
            ''' Timestamp of the last accepted line state change; Nothing until the first one, which
            ''' is therefore always accepted.
            ''' </summary>
            Private _LastLinestate As TimeStamp = Nothing

        End Class
#End Region

#Region " Digital IO "
        ''' <summary>
        ''' Digital inputs and outputs with no cached state: every property read or write goes to
        ''' the device.
        ''' </summary>
        Public Class DigitalIOManager
            Implements IAppSupportObject
            Private _App As AI7280_CO_Simulator
            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                _App = LinkedTo
            End Sub
            Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

            End Sub
            Public Enum OutputAState
                Output_Low = 0
                Output_High = 1
                Hookswitch_Status = 2
            End Enum
            Public Enum OutputBState
                Output_Low = 0
                Output_High = 1
                FSK_Decoder_Output = 2
            End Enum
            Public Enum OutputCState
                Output_Low = 0
                Output_High = 1
            End Enum
            Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults

                OutputA = OutputAState.Output_Low
                OutputB = OutputBState.Output_Low
                OutputC = OutputCState.Output_Low
            End Sub
            Friend Sub Shutdown() Implements IAppSupportObject.Shutdown

            End Sub
            Friend Sub Synchronize() Implements IAppSupportObject.Synchronize

            End Sub
            ''' <summary>
            ''' Both inputs are read in a single batch; index 0 is input A, index 1 is input B.
            ''' </summary>
            Public Function GetDigitalInputs() As Boolean()
                With _App
                    Dim r1 = .Queue_HopGet("DIO.INA", 0, Nothing)
                    Dim r2 = .Queue_HopGet("DIO.INB", 0, Nothing)
                    .Release()
                    Dim dio(1) As Boolean
                    dio(0) = r1.Response <> 0
                    dio(1) = r2.Response <> 0
                    Return dio
                End With
            End Function

            Public ReadOnly Property InputA() As Boolean
                Get
                    Return _App.HopGet("DIO.INA", 0) <> 0
                End Get
            End Property
            Public ReadOnly Property InputB() As Boolean
                Get
                    Return _App.HopGet("DIO.INB", 0) <> 0
                End Get
            End Property

            Public Property OutputA() As OutputAState
                Get
                    ' The device value is mapped to the enum member with the same number, and
                    ' anything unknown reads as Output_Low. Example: 2 returns Hookswitch_Status,
                    ' 7 returns Output_Low. OutputB and OutputC follow the same rule.
                    Dim i As Integer = _App.HopGet("DIO.OutA", 0)
                    For Each v As OutputAState In [Enum].GetValues(GetType(OutputAState))
                        If v = i Then Return v
                    Next
                    Return OutputAState.Output_Low
                End Get
                Set(ByVal value As OutputAState)
                    ' Plain HopSet with no queue flag and no Release, unlike the batched writes
                    ' elsewhere.
                    _App.HopSet("DIO.OutA") = value
                End Set
            End Property
            Public Property OutputB() As OutputBState
                Get
                    Dim i As Integer = _App.HopGet("DIO.OutB", 0)
                    For Each v As OutputBState In [Enum].GetValues(GetType(OutputBState))
                        If v = i Then Return v
                    Next
                    Return OutputBState.Output_Low
                End Get
                Set(ByVal value As OutputBState)
                    _App.HopSet("DIO.OutB") = value
                End Set
            End Property
            Public Property OutputC() As OutputCState
                Get
                    Dim i As Integer = _App.HopGet("DIO.OutC", 0)
                    For Each v As OutputCState In [Enum].GetValues(GetType(OutputCState))
                        If v = i Then Return v
                    Next
                    Return OutputCState.Output_Low
                End Get
                Set(ByVal value As OutputCState)
                    _App.HopSet("DIO.OutC") = value
                End Set
            End Property
        End Class
#End Region

#Region " Level Meter and Measurement "
        ''' <summary>Different settings of the telephone interface for ac level measurement filtering</summary>
        Enum ACMeasurementSpeed
            ''' <summary>
            ''' Each speed maps to an AC smoothing factor in ACMeterSpeedToSmoothing; the numbers
            ''' here are only enum values.
            ''' </summary>
            Very_Fast = 0I
            Medium = 1I
            Slow = 2I
            Very_Slow = 3I
        End Enum
        ''' <summary>Different settings of the telephone interface for DC level measurement filtering</summary>
        Enum DCMeasurementSpeed
            ''' <summary>
            ''' No_Filtering maps to a smoothing of 0, the others to factors just below 1.
            ''' </summary>
            No_Filtering = 0I
            Medium = 1I
            Slow = 2I
            Very_Slow = 3I
        End Enum
        ''' <summary>Provides acess to the metering facility of the AI-7280 and its related functions</summary>
        ''' <remarks><p>The AI-7280 has The task of the metering facility of the AI-7280 is to obtain a representation
        ''' of the signal to be measured. A measurement is associated with a time in the AI-7280 and that time
        ''' represents approximately the time at which the measured signal was present at the Telephone interface.
        ''' At this time the instrument has the capability to measure via a single metering path the following attributes 
        ''' of a signal</p>
        '''<list type="bullet">
        ''' <item>The DC Line voltage (See <see cref="DCVoltage" /> and <see cref="MeasurementPoint "/>)</item>
        ''' <item>The Dc Line current (See <see cref="DCCurrent" /> and <see cref="MeasurementPoint "/>)</item>
        ''' <item>The AC level (See <see cref="SignalLevel"/>)</item>
        ''' <item>The AC Frequency (See <see cref="Frequency" />)</item>
        ''' </list>
        ''' <p>The metering signal can be selected to be any one of several analog signals. The classic Ai-7280's
        ''' metering system provides selectable filtering designed to provide measurements in the presence of noise,
        ''' and the <see cref="Filtering"/> to provide selective measurement.</p></remarks>
        Public Class MeterManager
            Implements IAppSupportObject
            Implements IBridgedAndSeriesMeter
            ''' <summary>
            ''' Meter settings: AC and DC smoothing are cached as speed enums, filters are read from
            ''' and written to the device on every access, and each measurement property is an
            ''' immediate device read.
            ''' </summary>
            Private _App As AI7280_CO_Simulator
            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                _App = LinkedTo
            End Sub
            Friend Sub Synchronize() Implements IAppSupportObject.Synchronize
                With Me._App
                    ' Both smoothing values are read in one batch before the nearest-match search
                    ' below.
                    Dim rAC = .Queue_HopGet("Measure.Smoothing", 0, Nothing)
                    Dim rDC = .Queue_HopGet("Measure.DCSmoothing", 0, Nothing)
                    .Release()
                    ' Each smoothing value read from the device is mapped to the setting whose
                    ' table value is nearest; BestSmooth starts below zero so the first setting is always
                    ' taken as the initial best. If the device value is not exactly a table value,
                    ' the nearest one is written back. Example: an AC smoothing of 0.999 is 0.0004
                    ' from Slow (0.9994) and 0.0008 from Very_Slow, so Slow is chosen and 0.9994
                    ' is written.
                    Dim MinDiff As Double = -1
                    Dim BestSmooth As Double = -1
                    Dim BestSpeed As ACMeasurementSpeed = 0
                    For Each setting As ACMeasurementSpeed In [Enum].GetValues(GetType(ACMeasurementSpeed))
                        Dim smoothing = ACMeterSpeedToSmoothing(setting)
                        Dim Diff = Math.Abs(rAC.Response - smoothing)
                        If BestSmooth < 0 OrElse Diff < MinDiff Then
                            BestSmooth = smoothing
                            MinDiff = Diff
                            BestSpeed = setting
                        End If
                    Next
                    _ACMeasureSpeed = BestSpeed
                    If BestSmooth <> rAC.Response Then
                        .HopSet("Measure.Smoothing", True) = ACMeterSpeedToSmoothing(_ACMeasureSpeed)
                    End If
                    ' DC smoothing is matched the same way as AC. Example: 0.5 is 0.494 from
                    ' Medium (0.994) and 0.5 from No_Filtering, so Medium is chosen and 0.994 is
                    ' written back. With equal distances the strict less-than keeps the earlier
                    ' enum member.
                    MinDiff = -1
                    BestSmooth = -1
                    Dim BestDCSpeed As DCMeasurementSpeed = 0
                    For Each setting2 As DCMeasurementSpeed In [Enum].GetValues(GetType(DCMeasurementSpeed))
                        Dim smoothing2 = DCMeterSpeedToSmoothing(setting2)
                        Dim Diff = Math.Abs(rDC.Response - smoothing2)
                        If BestSmooth < 0 OrElse Diff < MinDiff Then
                            BestSmooth = smoothing2
                            MinDiff = Diff
                            BestDCSpeed = setting2
                        End If
                    Next
                    _DCMeasureSpeed = BestDCSpeed

                    If BestSmooth <> rDC.Response Then
                        .HopSet("Measure.DCSmoothing", True) = DCMeterSpeedToSmoothing(BestDCSpeed)
                    End If
                    ' Sends any queued corrections; with exact matches nothing is queued.
                    .Release()
                End With
            End Sub
            ''' <summary>
            ''' Both speeds go to Medium, the notch bank and the main filter are switched off, and
            ''' each setter writes to the device.
            ''' </summary>
            Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
                Me.AcMeasurementSpeed = ACMeasurementSpeed.Medium
                Me.DCMeasurementSpeed = DCMeasurementSpeed.Medium
                Me.NotchFilterBank = Nothing 'So nothing is active
                Me.MeasurementFilter = Nothing

            End Sub
            Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

            End Sub
            Friend Sub Shutdown() Implements IAppSupportObject.Shutdown

            End Sub

#Region " Filtering "
            ''' <summary>
            ''' Maps a speed to the smoothing value the device stores; an undefined value gets
            ''' 0.988, the same as Very_Fast.
            ''' </summary>
            Private Function ACMeterSpeedToSmoothing(ByVal Speed As ACMeasurementSpeed) As Double
                Select Case Speed
                    Case ACMeasurementSpeed.Very_Fast
                        Return 0.988
                    Case ACMeasurementSpeed.Medium
                        Return 0.998
                    Case ACMeasurementSpeed.Slow
                        Return 0.9994
                    Case ACMeasurementSpeed.Very_Slow
                        Return 0.9998
                    Case Else
                        Return 0.988
                End Select
            End Function
            ''' <summary>
            ''' Cached AC speed, Medium until Synchronize reads the device.
            ''' </summary>
            Private _ACMeasureSpeed As ACMeasurementSpeed = ACMeasurementSpeed.Medium

            Public Property AcMeasurementSpeed() As ACMeasurementSpeed
                Get
                    Return _ACMeasureSpeed
                End Get
                Set(ByVal value As ACMeasurementSpeed)
                    _ACMeasureSpeed = value
                    _App.HopSet("Measure.Smoothing") = ACMeterSpeedToSmoothing(value)
                End Set
            End Property
            ''' <summary>The primary filter for the measurement system of the AI-7280</summary>
            ''' <remarks><p>The AI-7280 has fixed filter designs chooseable via the MeasurementFilter property.
            ''' Device at present supports the following filters for the general metering system design. In the following
            ''' design constants Fc1 and Fc2 are specified calibration frequencies which at this time are set at 
            ''' 200Hz and 3000Hz, respectively. Consider Fc1 to be approximately the lowest significant frequency of 
            ''' relevance to voice band signals, and Fc2 to be the mid point of the upper band.</p>
            ''' <list type="bullet">
            ''' <item>Low Pass Butterworth filter, 4th order with 1/2 power point @ Fc2. (See <see cref="FilterDesign.ButterworthLowPass" />)</item>
            ''' <item>High Pass Butterworth filter, 4th order with 1/2 power point @ Fc1.(See <see cref="FilterDesign.ButterworthHighPass" />)</item>
            ''' <item>Band Pass Butterworth filter, 4th order with 1/2 power point @ Fc1 for low side
            '''          and 1/2 power point at Fc2 for high side. (See<see cref="FilterDesign.ButterworthBandPass" />)</item>
            ''' <item>Notch filter at Fc2 (See <see cref="FilterDesign.Notch" />)</item>
            ''' <item>Notiching bank, 2 second order Notch filters. One at Fc1 and one at Fc2.(See <see cref="FilterDesign.Notch" />)</item>
            ''' <item>DTMF Row Filter. A 1300Hz 4th order low pass filter with a 3300Hz 4th order notch</item>
            ''' <item>DTMF Column Filter. A 300Hz 4th order high pass filter with a 1400Hz 4th order low pass</item>
            '''  <item>C-Message Filter. The C message filter as designed by an older Bell standard</item>
            ''' </list></remarks>
            Public Property MeasurementFilter() As IFilter

                Get
                    ' Reads type, high and low frequency in one batch and rebuilds a filter from
                    ' the type code: 1 low pass on LoFreq, 2 high pass on HiFreq, 3 a bank of high
                    ' pass (HiFreq) and low pass (LoFreq), 4 band pass on LoFreq, 5 notch on
                    ' LoFreq, 6 two notches on LoFreq then HiFreq, 7 to 10 fixed filters. 0 and
                    ' unknown codes give Nothing.
                    With _App
                        Dim rType = .Queue_HopGet("Filter.Type", 0, Nothing)
                        Dim rHigh = .Queue_HopGet("Filter.HiFreq", 1000, Nothing)
                        Dim rLow = .Queue_HopGet("Filter.LoFreq", 1000, Nothing)
                        _App.Release()
                        Select Case CInt(rType.Response)
                            Case 0
                                Return Nothing
                            Case 1
                                Return Filter.ButterworthLowPass(Frequency.InHz(rLow.Response))
                            Case 2
                                Return Filter.ButterworthHighPass(Frequency.InHz(rHigh.Response))
                            Case 3
                                Return New FilterBank(Filter.ButterworthHighPass(Frequency.InHz(rHigh.Response)), _
                                                      Filter.ButterworthLowPass(Frequency.InHz(rLow.Response)))
                            Case 4
                                Return Filter.BandPass(Frequency.InHz(rLow.Response))
                            Case 5
                                Return Filter.Notch(Frequency.InHz(rLow.Response))
                            Case 6
                                Return New FilterBank(Filter.Notch(Frequency.InHz(rLow.Response)), _
                                                      Filter.Notch(Frequency.InHz(rHigh.Response)))
                            Case 7
                                Return Filter.DTMFRow()
                            Case 8
                                Return Filter.DTMFColumn()
                            Case 9
                                Return Filter.CMessage()
                            Case 10
                                Return Filter.O41Psophometric()
                            Case Else
                                Return Nothing
                        End Select
                    End With

                End Get
                Set(ByVal value As IFilter)
                    ' Nothing turns the main filter off; a FilterBank goes to the multi-filter
                    ' loader and anything else to the single-filter loader.
                    If value Is Nothing Then
                        _App.HopSet("Filter.Type") = 0
                        Return
                    End If
                    Dim fb = TryCast(value, FilterBank)
                    If fb IsNot Nothing Then
                        LoadMultipleFiltersIntoMainBank(fb)
                    Else
                        LoadSingleFilterIntoMainBank(value)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Loads a bank of up to two filters. Empty turns the filter off; one filter takes the
            ''' single-filter path; two notches become type 6 with the first in LoFreq; a 4th-order
            ''' Butterworth low pass plus high pass in either order becomes type 3. Everything else
            ''' throws NotSupportedException. Example: LP 3000 Hz with HP 200 Hz writes LoFreq 3000
            ''' and HiFreq 200.
            ''' </summary>
            Private Sub LoadMultipleFiltersIntoMainBank(ByVal Bank As FilterBank)
                If Bank.Filters.Count <= 0 Then
                    _App.HopSet("Filter.Type") = 0
                    Return
                End If
                Select Case Bank.Filters.Count
                    Case 0
                        _App.HopSet("Filter.Type") = 0
                        Return
                    Case 1
                        LoadSingleFilterIntoMainBank(Bank.Filters(0))
                        Return
                    Case 2
                        'See if we have two notches. that's the only multi filter support ATM
                        For Each f In Bank.Filters
                            If TypeOf f Is NotchFilter Then Continue For
                            GoTo Unimplemented
                        Next
                        Select Case Bank.Filters.Count
                            Case 1
                                Dim f1 = DirectCast(Bank.Filters(0), NotchFilter)
                                With _App
                                    .HopSet("Filter.Type", True) = 5
                                    .HopSet("Filter.LoFreq", True) = f1.CenterFrequency.Value
                                    .Release()
                                End With
                                Return
                            Case 2
                                Dim f1 = DirectCast(Bank.Filters(0), NotchFilter)
                                Dim f2 = DirectCast(Bank.Filters(1), NotchFilter)

                                With _App
                                    .HopSet("Filter.Type", True) = 6
                                    .HopSet("Filter.LoFreq", True) = f1.CenterFrequency.Value
                                    .HopSet("Filter.HiFreq", True) = f2.CenterFrequency.Value
                                    .Release()
                                End With
                                Return
                        End Select
Unimplemented:
                        'Ok, not just two notches. Maybe some other combo?
                        'Try and see if we have a lp/hp combo
                        Dim lpf As LowPassFilter = Nothing, hpf As HighPassFilter = Nothing
                        ' Each filter must be a 4th-order Butterworth low or high pass, with at
                        ' most one of each; a second low pass, another order or another class
                        ' jumps to the exception.
                        For Each f In Bank.Filters
                            Dim flp = TryCast(f, LowPassFilter)
                            If flp IsNot Nothing Then
                                If lpf IsNot Nothing Then GoTo Unsupported
                                If flp.Classification <> FilterClassification.Butterworth Then GoTo Unsupported
                                If flp.Order <> 4 Then GoTo Unsupported
                                lpf = flp
                                Continue For
                            End If
                            Dim fhp = TryCast(f, HighPassFilter)
                            If fhp IsNot Nothing Then
                                If hpf IsNot Nothing Then GoTo Unsupported
                                If fhp.Classification <> FilterClassification.Butterworth Then GoTo Unsupported
                                If fhp.Order <> 4 Then GoTo Unsupported
                                hpf = fhp
                                Continue For
                            Else
                                GoTo Unsupported
                            End If
                        Next
                        ' If only one of the two kinds turned up, control falls past the Select to
                        ' the exception.
                        If hpf Is Nothing OrElse lpf Is Nothing Then
                        Else
                            With _App
                                .HopSet("Filter.Type", True) = 3
                                .HopSet("Filter.LoFreq", True) = lpf.CornerFrequency.Value
                                .HopSet("Filter.HiFreq", True) = hpf.CornerFrequency.Value
                                .Release()
                            End With
                            Return
                        End If
                    Case Else
                        GoTo Unsupported
                End Select
Unsupported:
                Throw New NotSupportedException("This device does not support this filter combination. Presently it supports a combination of 2 notch filters, or forth order butterworth high and low pass filters")
            End Sub
            ''' <summary>
            ''' Checks the filter type in a fixed order and writes the matching type code. Low, high
            ''' and band pass must be 4th-order Butterworth, a notch 2nd-order Butterworth; DTMF
            ''' row, DTMF column and C-message need no parameters. Any other filter, or an
            ''' unsupported order or class, throws NotSupportedException.
            ''' </summary>
            Private Sub LoadSingleFilterIntoMainBank(ByVal value As IFilter)
                Dim lpf = TryCast(value, LowPassFilter)
                If lpf IsNot Nothing Then
                    Select Case lpf.Classification
                        Case FilterClassification.Butterworth
                            If lpf.Order = 4 Then
                                With _App
                                    .HopSet("Filter.Type", True) = 1
                                    ' A low pass corner goes in LoFreq, the register the getter
                                    ' reads for type 1.
                                    .HopSet("Filter.LoFreq", True) = lpf.CornerFrequency.Value
                                    .Release()
                                End With
                                Return
                            End If
                    End Select
                    Throw New NotSupportedException("Low pass filter " & lpf.ToString & " is not supported. Presently only 4th order Butterworth filters are available.")
                End If
                Dim hpf = TryCast(value, HighPassFilter)
                If hpf IsNot Nothing Then
                    Select Case hpf.Classification
                        Case FilterClassification.Butterworth
                            If hpf.Order = 4 Then
                                With _App
                                    .HopSet("Filter.Type", True) = 2
                                    ' A high pass corner goes in HiFreq, matching the getter for
                                    ' type 2.
                                    .HopSet("Filter.HiFreq", True) = hpf.CornerFrequency.Value
                                    .Release()
                                End With
                                Return
                            End If
                    End Select
                    Throw New NotSupportedException("High pass filter " & hpf.ToString & " is not supported. Presently only 4th order Butterworth filters are available.")
                End If

                Dim bpf = TryCast(value, BandPassFilter)
                If bpf IsNot Nothing Then
                    Select Case bpf.Classification
                        Case FilterClassification.Butterworth
                            If bpf.Order = 4 Then
                                With _App
                                    .HopSet("Filter.Type", True) = 4
                                    ' The band pass centre goes in LoFreq, the only frequency the
                                    ' getter reads for type 4.
                                    .HopSet("Filter.LoFreq", True) = bpf.CenterFrequency.Value
                                    .Release()
                                End With
                                Return
                            End If
                    End Select
                    Throw New NotSupportedException("Band pass filter " & bpf.ToString & " is not supported. Presently only 4th order Butterworth filters are available.")
                End If
                Dim nf = TryCast(value, NotchFilter)
                If nf IsNot Nothing Then
                    Select Case nf.Classification
                        Case FilterClassification.Butterworth
                            If nf.Order = 2 Then
                                With _App
                                    .HopSet("Filter.Type", True) = 5
                                    .HopSet("Filter.LoFreq", True) = nf.CenterFrequency.Value
                                    .Release()
                                End With
                                Return
                            End If
                    End Select
                    Throw New NotSupportedException("Notch filter " & value.ToString & " is not supported. Presently only 2th order Butterworth filters are available.")
                End If
                Dim rowf = TryCast(value, DTMFRowFilter)
                If rowf IsNot Nothing Then
                    _App.HopSet("Filter.Type") = 7
                    Return
                End If

                Dim cof = TryCast(value, DTMFColumnFilter)
                If cof IsNot Nothing Then
                    _App.HopSet("Filter.Type") = 8
                    Return
                End If
                Dim WF = TryCast(value, WeightingFilter)
                If WF IsNot Nothing Then
                    Dim cmf = TryCast(value, CMessageFilter)
                    If cmf IsNot Nothing Then
                        _App.HopSet("Filter.Type") = 9
                        Return
                    End If
                    ' The O41 weighting filter is accepted only on firmware 3.14 or later; earlier
                    ' firmware falls through to the exception.
                    If _App.Info.FirmwareVersion >= New Version(3, 14) Then
                        Dim o41 = TryCast(value, O41PsosphometricFilter)
                        If o41 IsNot Nothing Then
                            _App.HopSet("Filter.Type") = 10
                            Return
                        End If
                    End If
                End If
                'If we made it here it's a filter we don't support

                Throw New NotSupportedException("Filter " & value.Name & " is not currently supported by this device")
            End Sub
            ''' <summary>A bank of narrow notch filters used specifically to measure the ratio of notched to total power<seealso cref="NotchedLevel" /></summary>
            ''' <remarks><p>Members of a AI-7280's family support a series of up to two second order notch filters in addition
            ''' to the optional primary measurement filter. These notch filters can be used to remove discreet 
            ''' signals and measure the ratio of power before and after rejection of individual filters. This
            ''' mode of operation directly supports the Bellcore standard harmonic distortion test specified in
            ''' chapter 7 of Bellcore Special report SR-TSY-001756</p>
            ''' <p>The notch filter bank is a series of notch filters with fixed parameters. Presently the only 
            ''' parameter to change the notch filters center frequency (and corner frequency) is  the notch filter's
            ''' center frequency. This is the frequency where the gain of the filter is minimized.In essence the 
            ''' notch filters present in the filter bank are Notch filter (See <see cref="NotchFilter" />) 
            ''' with</p>
            ''' <list type="bullet">
            ''' <item>Gain of 1.0 for all frequencies in the pass band</item>
            '''<item>12db/ octave rolloff in the stop band (2nd order)</item>
            ''' <item>Pass band corner frequency tuned to be -3db from the stopband center frequency.</item>
            ''' <item>Bessel transfer function</item>
            ''' </list>
            ''' </remarks>
            Public Property NotchFilterBank() As IFilter
                Get
                    ' Reads the notch count and both centre frequencies in one batch; count 1
                    ' returns a single notch, 2 a bank, and anything else Nothing.
                    With _App
                        Dim rLen = .Queue_HopGet("Filter.NumNotch", 0, Nothing)
                        Dim rN1 = .Queue_HopGet("Filter.N1Freq", 1000, Nothing)
                        Dim rN2 = .Queue_HopGet("Filter.N2Freq", 1000, Nothing)
                        _App.Release()
                        Select Case CInt(rLen.Response)
                            Case 0
                                Return Nothing
                            Case 1
                                Return Filter.Notch(Frequency.InHz(rN1.Response))
                            Case 2
                                Return New FilterBank(Filter.Notch(Frequency.InHz(rN1.Response)), Filter.Notch(Frequency.InHz(rN2.Response)))
                            Case Else
                                Return Nothing
                        End Select
                    End With
                End Get
                Set(ByVal value As IFilter)
                    ' Nothing or an empty bank sets the count to 0. A single notch, or a bank of
                    ' one or two notches, writes the frequencies before the count in the same
                    ' batch. Notches here are not checked for order or classification.
                    If value Is Nothing Then
                        _App.HopSet("Filter.NumNotch") = 0
                        Return
                    End If
                    Dim nf = TryCast(value, NotchFilter)
                    If nf IsNot Nothing Then
                        With _App
                            .HopSet("Filter.N1Freq", True) = nf.CenterFrequency.Value
                            .HopSet("Filter.NumNotch", True) = 1
                            _App.Release()
                        End With
                        Return
                    End If
                    Dim fb = TryCast(value, FilterBank)
                    If fb IsNot Nothing Then
                        ' More than two filters is rejected before any device write.
                        If fb.Filters.Count > 2 Then Throw New NotSupportedException("The filter specified contains " & fb.Filters.Count & " filters and the notch filter bank only supports up to 2 simultaneous filters")
                        Select Case fb.Filters.Count
                            Case 0
                                _App.HopSet("Filter.NumNotch") = 0
                                Return
                            Case 1
                                nf = TryCast(fb.Filters(0), NotchFilter)
                                If nf IsNot Nothing Then
                                    With _App
                                        .HopSet("Filter.N1Freq", True) = nf.CenterFrequency.Value
                                        .HopSet("Filter.NumNotch", True) = 1
                                        .Release()
                                    End With
                                    Return
                                End If

                            Case 2
                                Dim nf1 = TryCast(fb.Filters(0), NotchFilter)
                                Dim nf2 = TryCast(fb.Filters(1), NotchFilter)
                                If nf1 IsNot Nothing AndAlso nf2 IsNot Nothing Then
                                    With _App
                                        .HopSet("Filter.N1Freq", True) = nf1.CenterFrequency.Value
                                        .HopSet("Filter.N2Freq", True) = nf2.CenterFrequency.Value
                                        .HopSet("Filter.NumNotch", True) = 2
                                        .Release()
                                    End With
                                    Return
                                End If

                        End Select
                    End If
                    ' Reached for a non-notch filter, or a bank whose one or two members are not
                    ' all notches.
                    Throw New NotSupportedException("Filter " & value.ToString & " is not a filter type supported by the notch filter bank. At this time the notch filter bank supported a maximum of two second order Butternworth notch filters.")
                End Set
            End Property
#End Region

            Public ReadOnly Property Level() As SignalLevel Implements ISignalMeter.Level
                Get
                    Return SignalLevel.InVrms(_App.HopGet("Measure.Level", 0))
                End Get
            End Property
            Public ReadOnly Property NotchedLevel() As SignalLevel
                Get
                    Return SignalLevel.InVrms(_App.HopGet("Measure.NotchLevel", 0))
                End Get
            End Property
            Public ReadOnly Property Frequency() As Frequency
                Get
                    Return Frequency.InHz(_App.HopGet("Measure.Freq", 0))
                End Get
            End Property
            Public Sub GetMeasurements(ByRef Level As SignalLevel, ByRef Freq As Frequency, ByRef NotchLevel As SignalLevel)
                ' Arguments passed as Nothing bind to temporaries, so all six readings are still
                ' requested and only level, frequency and notched level reach the caller.
                GetMeasurements(Level, Freq, NotchLevel, Nothing, Nothing, Nothing)
            End Sub
            Public Sub GetMeasurements(ByRef Level As SignalLevel, ByRef Freq As Frequency) Implements ISignalMeter.GetMeasurements
                GetMeasurements(Level, Freq, Nothing, Nothing, Nothing, Nothing)
            End Sub
            ''' <summary>
            ''' Queues all six readings in one batch, so they come from the same device exchange,
            ''' then converts them to Vrms, Hz, volts and milliamps.
            ''' </summary>
            Public Sub GetMeasurements(<System.Runtime.InteropServices.Out()> ByRef Level As SignalLevel, <System.Runtime.InteropServices.Out()> ByRef Freq As Frequency, <System.Runtime.InteropServices.Out()> ByRef _
                                        NotchLevel As SignalLevel, <System.Runtime.InteropServices.Out()> ByRef LineVoltage As DCVoltage, _
                                        <System.Runtime.InteropServices.Out()> ByRef LoopCurrent As DCCurrent, <System.Runtime.InteropServices.Out()> ByRef UnbalancedCurrent As DCCurrent)
                With _App
                    Dim rLevel = .Queue_HopGet("Measure.Level", 0, Nothing)
                    Dim rFreq = .Queue_HopGet("Measure.Freq", 0, Nothing)
                    Dim rNotchLevel = .Queue_HopGet("Measure.NotchLevel", 0, Nothing)
                    Dim rVoltage = .Queue_HopGet("Measure.LineVoltage", 0, Nothing)
                    Dim rLoopCurrent = .Queue_HopGet("Measure.LoopCurrent", 0, Nothing)
                    Dim rUnbalancedCurrent = .Queue_HopGet("Measure.Unbalance", 0, Nothing)
                    _App.Release()
                    Level = SignalLevel.InVrms(rLevel.Response)
                    Freq = Frequency.InHz(rFreq.Response)
                    NotchLevel = SignalLevel.InVrms(rNotchLevel.Response)
                    LineVoltage = DCVoltage.InVolts(rVoltage.Response)
                    LoopCurrent = DCCurrent.InMilliAmps(rLoopCurrent.Response)
                    UnbalancedCurrent = DCCurrent.InMilliAmps(rUnbalancedCurrent.Response)
                End With
            End Sub
            Public Sub GetMeasurements(ByRef LineVoltage As DCVoltage, ByRef LoopCurrent As DCCurrent, ByRef UnbalancedCurrent As DCCurrent)
                ' Voltage, loop current and unbalance are returned; the AC values read in the same
                ' batch are discarded.
                GetMeasurements(Nothing, Nothing, Nothing, LineVoltage, LoopCurrent, UnbalancedCurrent)
            End Sub
            Public Sub GetDCMeasurements(ByRef LineVoltage As DCVoltage, ByRef LoopCurrent As DCCurrent) Implements IBridgedAndSeriesMeter.GetDCMeasurements
                ' Evaluating the UnbalancedCurrent property reads Measure.Unbalance once before
                ' the batch, and neither that value nor the batch's unbalance reading reaches this
                ' caller.
                GetMeasurements(LineVoltage, LoopCurrent, UnbalancedCurrent)
            End Sub

            ''' <summary>
            ''' A value outside the enum matches no case and returns the Double default of 0, the
            ''' same as No_Filtering.
            ''' </summary>
            Private Function DCMeterSpeedToSmoothing(ByVal Speed As DCMeasurementSpeed) As Double
                Select Case Speed
                    Case DCMeasurementSpeed.No_Filtering
                        Return 0
                    Case DCMeasurementSpeed.Medium
                        Return 0.994
                    Case DCMeasurementSpeed.Slow
                        Return 0.9982
                    Case DCMeasurementSpeed.Very_Slow
                        Return 0.9994
                End Select
            End Function
            ''' <summary>
            ''' Cached DC speed, No_Filtering until Synchronize reads the device.
            ''' </summary>
            Private _DCMeasureSpeed As DCMeasurementSpeed = DCMeasurementSpeed.No_Filtering
            ''' <summary>Specified the time averaging constant used to average out the line voltage and current measurements.</summary>
            ''' <remarks>This value specifies which filter will be used both in the measurement of the loop current and the line voltage.</remarks>
            Public Property DCMeasurementSpeed() As DCMeasurementSpeed
                Get
                    Return _DCMeasureSpeed
                End Get
                Set(ByVal value As DCMeasurementSpeed)
                    ' The device is written before the cache changes, so a failed write leaves the
                    ' cached speed as it was.
                    _App.HopSet("Measure.DCSmoothing") = DCMeterSpeedToSmoothing(value)
                    _DCMeasureSpeed = value
                End Set
            End Property

            Public ReadOnly Property Voltage() As DCVoltage Implements IVoltageMeter.Voltage
                Get
                    Return DCVoltage.InVolts(_App.HopGet("Measure.LineVoltage", 0))
                End Get
            End Property
            Public ReadOnly Property Current() As DCCurrent Implements ICurrentMeter.Current
                Get
                    Return DCCurrent.InMilliAmps(_App.HopGet("Measure.LoopCurrent", 0))
                End Get
            End Property
            Public ReadOnly Property UnbalancedCurrent() As DCCurrent
                Get
                    Return DCCurrent.InMilliAmps(_App.HopGet("Measure.Unbalance", 0))
                End Get
            End Property
        End Class
#End Region

#Region " Signal Routing "
        ''' <summary>Specifies possible signal sources for various analog circuits of the AI-7280 and their routing</summary>
        ''' <remarks>This device supports an advanced signal routing subsystem which allows for the output of the device
        ''' to be simultaneously dual tone and still measure via the meter </remarks>
        Public Enum SignalSource
            ''' <summary>
            ''' Enum values are sent to the device as numbers for each source selector.
            ''' </summary>
            Off = 0I
            TelInt_Receive = 1I
            TelInt_Receive_Hybrid = 2I
            Audio_Input = 3I
            Generator = 4I
            TelInt_Transmit = 5I
            Filtered_Meter_Input = 6I
            Notched_Signal = 7I
            Analyzer_Signal = 8I
        End Enum
        ''' <summary>Provides access to the signal routing capabilities of the AI-7280 <seealso cref="SignalSource" /></summary>
        Public Class SignalManager
            Implements IAppSupportObject
            ''' <summary>
            ''' Signal routing and gains, with no cached state: every property reads or writes the
            ''' device.
            ''' </summary>
            Private _App As AI7280_CO_Simulator
            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                _App = LinkedTo
            End Sub
            Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

            End Sub
            ''' <summary>
            ''' Generator gain goes to 1 and audio input and output gains to 0, while the analyzer
            ''' and meter take the telephone receive signal and the audio output is switched off.
            ''' </summary>
            Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
                SetTelIntGains(UnitlessQuantity.InAbsolute(1), UnitlessQuantity.InAbsolute(0))
                AudioOutputGain = UnitlessQuantity.InAbsolute(0)

                AnalyzerSource = SignalSource.TelInt_Receive
                AudioOutputSource = SignalSource.Off
                MeterSource = SignalSource.TelInt_Receive
            End Sub
            Friend Sub Shutdown() Implements IAppSupportObject.Shutdown

            End Sub
            Friend Sub Synchronize() Implements IAppSupportObject.Synchronize

            End Sub
            ''' <summary>
            ''' Both gains are written as absolute values in a single batch.
            ''' </summary>
            Public Sub SetTelIntGains(ByVal GeneratorGain As UnitlessQuantity, ByVal AudioInputGain As UnitlessQuantity)
                With _App
                    .HopSet("TelInt.Gengain", True) = GeneratorGain.ToAbsolute.Value
                    .HopSet("TelInt.BNCInGain", True) = AudioInputGain.ToAbsolute.Value
                    .Release()
                End With
            End Sub

            Public Property AudioOutputGain() As UnitlessQuantity
                Get
                    Return UnitlessQuantity.InAbsolute(_App.HopGet("SignalIO.BNCOutGain", 0))
                End Get
                Set(ByVal value As UnitlessQuantity)
                    _App.HopSet("SignalIO.BNCOutGain") = value.ToAbsolute.Value
                End Set
            End Property
            ''' <summary>
            ''' Rounds the device value to an integer (halves to even) and returns the member with
            ''' that number, or Off when none matches. Example: 4.4 gives Generator, 9 gives Off.
            ''' </summary>
            Private Function GetClosestSignalSource(ByVal value As Double) As SignalSource
                value = CInt(value)
                For Each v As SignalSource In [Enum].GetValues(GetType(SignalSource))
                    If v = value Then Return v
                Next
                Return SignalSource.Off
            End Function
            Public Property MeterSource() As SignalSource
                Get
                    Return GetClosestSignalSource(_App.HopGet("Source.Meter", 0))
                End Get
                Set(ByVal value As SignalSource)
                    ' Only Off through TelInt_Transmit are accepted as meter sources;
                    ' Filtered_Meter_Input, Notched_Signal and Analyzer_Signal raise
                    ' ArgumentException.
                    Select Case value
                        Case SignalSource.Off, SignalSource.TelInt_Receive, _
                        SignalSource.TelInt_Receive_Hybrid, SignalSource.Audio_Input, _
                        SignalSource.Generator, SignalSource.TelInt_Transmit
                            _App.HopSet("Source.Meter") = CDbl(value)
                        Case Else
                            Throw New ArgumentException("Signal source " & value.ToString() & " is not a valid meter source selection")
                    End Select
                End Set
            End Property

            Public Property AudioOutputSource() As SignalSource
                Get
                    Return GetClosestSignalSource(_App.HopGet("Source.BNCOutput", 0))
                End Get
                Set(ByVal value As SignalSource)
                    ' Accepts any SignalSource value without a range check.
                    _App.HopSet("Source.BNCOutput") = value
                End Set
            End Property
            Public Property AnalyzerSource() As SignalSource
                Get
                    Return GetClosestSignalSource(_App.HopGet("Source.Analyzer", 0))
                End Get
                Set(ByVal value As SignalSource)
                    ' Accepts the same six sources as the meter selector.
                    Select Case value
                        Case SignalSource.Off, SignalSource.TelInt_Receive, _
                        SignalSource.TelInt_Receive_Hybrid, SignalSource.Audio_Input, _
                        SignalSource.Generator, SignalSource.TelInt_Transmit
                            _App.HopSet("Source.Analyzer") = value
                        Case Else
                            Throw New ArgumentException("Signal source " & value.ToString() & " is not a valid meter source selection")
                    End Select
                End Set
            End Property
        End Class
#End Region

#Region " Telephone Interface "
        ''' <summary>
        ''' Setters write the enum's number; getters read 0 as the first member and any other value
        ''' as the second.
        ''' </summary>
        Public Enum TelIntMeasurementRange
            Normal_Range
            High_Range
        End Enum
        Public Enum TelIntMeasurementPoint
            Inside_Pair
            Outside_Pair
        End Enum
        Public Enum TelIntSourceMode
            Constant_Current
            Constant_Voltage
        End Enum
        ''' <summary>
        ''' FXS telephone interface. Source mode, source current and disconnect state are cached;
        ''' the other settings are read and written on the device. Connect, Disconnect, Generate and
        ''' Reverse either act at once, stamping a notification from the device timer, or program
        ''' the device scheduler and queue a local notification for the scheduled time.
        ''' </summary>
        Public Class TelephoneInterface
            Implements IAppSupportObject
            Implements IFXSTelephoneInterface
            Implements INotificationRecipient
            Private _App As AI7280_CO_Simulator
            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                _App = LinkedTo
            End Sub
            ''' <summary>
            ''' Cached source mode; SourceCurrent decides from it whether a new current is sent to
            ''' the device.
            ''' </summary>
            Private _SourceMode As TelIntSourceMode = TelIntSourceMode.Constant_Current
            Private _SourceCurrent As DCCurrent
            Private _IsDisconnected As Boolean = False
            ''' <summary>
            ''' Pending_Transmission after a scheduled Disconnect; returned to Inactive when a
            ''' disconnect notification arrives.
            ''' </summary>
            Private _DisconnectState As SchedulableSignalGenerator.SignalGeneratorState = SchedulableSignalGenerator.SignalGeneratorState.Inactive
            ''' <summary>
            ''' Reads current and OSI in one batch. A positive current means constant-current mode
            ''' at that value; zero or negative means constant-voltage mode with 26 mA remembered
            ''' for a later switch. Example: -1 gives constant voltage at 26 mA, 30 gives constant
            ''' current at 30 mA. A non-zero OSI marks the interface disconnected.
            ''' </summary>
            Private Sub Synchronize() Implements IAppSupportObject.Synchronize
                With _App
                    Dim Current As INumericResponse = .Queue_HopGet("TelInt.Current", 0, Nothing)
                    Dim Osi As INumericResponse = .Queue_HopGet("TelInt.OSI", 0, Nothing)
                    .Release()
                    _IsDisconnected = Osi.Response <> 0
                    _SourceCurrent = DCCurrent.InMilliAmps(26)
                    _SourceMode = TelIntSourceMode.Constant_Voltage
                    If Current.Response > 0 Then
                        _SourceCurrent = DCCurrent.InMilliAmps(Current.Response)
                        _SourceMode = TelIntSourceMode.Constant_Current
                    End If
                End With
            End Sub
            Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

            End Sub
            ''' <summary>
            ''' Order matters: SourceMode is set before SourceCurrent, so the current is written to
            ''' the device. The impedance setters need FixedImpedancesAvailable to contain
            ''' Resistive_600, or they throw. The interface is then connected and polarity reset to
            ''' normal.
            ''' </summary>
            Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
                SourceVoltage = DCVoltage.InVolts(48)
                SourceMode = TelIntSourceMode.Constant_Current
                SourceCurrent = DCCurrent.InMilliAmps(26)
                ACImpedance = Impedance.Resistive_600
                Balance = Impedance.Resistive_600
                MeasurementPoint = TelIntMeasurementPoint.Inside_Pair
                OffHookCurrentThreshold = DCCurrent.InMilliAmps(10)
                MeasurementRange = TelIntMeasurementRange.Normal_Range
                Connect()
                _App.HopSet("TelInt.Reverse") = 0
            End Sub
            Friend Sub Shutdown() Implements IAppSupportObject.Shutdown

            End Sub
            ''' <summary>
            ''' Keeps the cached disconnect flag in step with connect and disconnect action
            ''' notifications, including delayed ones released by DeliverExternalNotifications.
            ''' </summary>
            Private Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
                Dim an = TryCast(Notification, ActionNotification)
                If an Is Nothing Then Return
                Select Case an.Action
                    Case ActionType.Telephone_Interface_Connected
                        _IsDisconnected = False
                    Case ActionType.Telephone_Interface_Disconnected
                        _IsDisconnected = True
                        _DisconnectState = SchedulableSignalGenerator.SignalGeneratorState.Inactive
                End Select
            End Sub
#Region "Properties"
            Public Property MeasurementPoint() As TelIntMeasurementPoint
                Get
                    Dim i As Integer = _App.HopGet("TelInt.MeasPoint", 0)
                    If i = 0 Then Return TelIntMeasurementPoint.Inside_Pair
                    Return TelIntMeasurementPoint.Outside_Pair
                End Get
                Set(ByVal value As TelIntMeasurementPoint)
                    _App.HopSet("TelInt.MeasPoint") = value
                End Set
            End Property
            Public Property MeasurementRange() As TelIntMeasurementRange
                Get
                    Dim i As Integer = _App.HopGet("TelInt.MeasRange", 0)
                    If i = 0 Then Return TelIntMeasurementRange.Normal_Range
                    Return TelIntMeasurementRange.High_Range
                End Get
                Set(ByVal value As TelIntMeasurementRange)
                    _App.HopSet("TelInt.MeasRange") = value
                End Set
            End Property
            ''' <summary>
            ''' Empty until Initialize assigns the fixed list. The position of each entry is the
            ''' code exchanged with the device.
            ''' </summary>
            Private _Impedances As New ObjectModel.ReadOnlyCollection(Of Impedance)(New List(Of Impedance))

            Public Property FixedImpedancesAvailable() As System.Collections.ObjectModel.ReadOnlyCollection(Of Impedance)
                Get
                    Return _Impedances
                End Get
                Friend Set(ByVal value As System.Collections.ObjectModel.ReadOnlyCollection(Of Impedance))
                    _Impedances = value
                End Set
            End Property

            ''' <summary>
            ''' Live device read of OSI and hook detection in one batch, unlike
            ''' StatusManager.LineState, which uses cached flags.
            ''' </summary>
            Public ReadOnly Property LineState() As Telephone_Line_State Implements ITelephoneInterface.LineState
                Get
                    With _App
                        Dim Osi = .Queue_HopGet("TelInt.OSI", 0, Nothing)
                        Dim HookDetect = .Queue_HopGet("TelInt.HookDetect", 0, Nothing)
                        .Release()
                        If Osi.Response <> 0 Then Return Telephone_Line_State.Disconnected
                        If HookDetect.Response <> 0 Then Return Telephone_Line_State.Off_Hook
                    End With
                    Return Telephone_Line_State.On_Hook
                End Get
            End Property
            ''' <summary>
            ''' Range-checked against the capability limits before the device write.
            ''' </summary>
            Public Property SourceVoltage() As DCVoltage Implements IFXSTelephoneInterface.SourceVoltage
                Get
                    Return DCVoltage.InVolts(_App.HopGet("TelInt.Voltage", 0))
                End Get
                Set(ByVal value As DCVoltage)
                    With _App
                        If value > .Capabilities.SourceVoltageMaximum Then _
                            Throw New ArgumentToHighException("Source voltage", value, .Capabilities.SourceVoltageMaximum)
                        If value < .Capabilities.SourceVoltageMinimum Then _
                            Throw New ArgumentToLowException("Source voltage", value, .Capabilities.SourceVoltageMinimum)
                        .HopSet("TelInt.Voltage") = value
                    End With
                End Set
            End Property
            ''' <summary>The current setting for the telephone interface's current source</summary>
            ''' <remarks><p>The Current source is presently valid only if the DC Constant current circuit 
            ''' capability of the AI-7280 is active. (See <see cref="SourceMode">SourceMode</see>)</p></remarks>
            Public Property SourceCurrent() As DCCurrent Implements IFXSTelephoneInterface.SourceCurrent
                Get
                    Return _SourceCurrent
                End Get
                Set(ByVal value As DCCurrent)
                    With _App
                        If value > .Capabilities.LoopCurrentMaximum Then _
                            Throw New ArgumentToHighException("Loop Current", value, .Capabilities.LoopCurrentMaximum)
                        If value < .Capabilities.LoopCurrentMinimum Then _
                            Throw New ArgumentToLowException("Loop Current", value, .Capabilities.LoopCurrentMinimum)
                        _SourceCurrent = value
                        If _SourceMode = TelIntSourceMode.Constant_Current Then
                            .HopSet("TelInt.Current") = value.ValueInMilliAmps
                        End If
                    End With
                End Set
            End Property

            Public Property SourceMode() As TelIntSourceMode
                Get
                    Return _SourceMode
                End Get
                Set(ByVal value As TelIntSourceMode)
                    ' Constant voltage is signalled by a current of -1; constant current sends the
                    ' cached current, which Synchronize reads back the same way.
                    _SourceMode = value
                    Select Case value
                        Case TelIntSourceMode.Constant_Voltage
                            _App.HopSet("TelInt.Current") = -1
                        Case TelIntSourceMode.Constant_Current
                            _App.HopSet("TelInt.Current") = _SourceCurrent.ValueInMilliAmps
                    End Select
                End Set
            End Property


            Public Property ACImpedance() As Impedance Implements ITelephoneInterface.ACImpedance
                Get
                    ' Looks up the device code in the fixed list. An out-of-range code resets the
                    ' device to code 0, reports a minor exception and returns Resistive_600.
                    ' Example: code 5 with four entries triggers the reset.
                    Dim i = CInt(_App.HopGet("TelInt.LineImp", 0))
                    If i >= 0 AndAlso i < _Impedances.Count Then Return _Impedances(i)
                    _App.HopSet("TelInt.LineImp") = 0
                    _App.OnException(New aiDeviceException("Firmware has reported a non-sensical impedance setting " & i & ".Impedance is forced to defaults", ExceptionSeverity.Minor))
                    Return Impedance.Resistive_600
                End Get
                Set(ByVal value As Impedance)
                    ' Sends the list position of the first entry equal to the value; an impedance
                    ' not in the list raises NotSupportedException.
                    For Each i As Impedance In _Impedances
                        If i = value Then
                            _App.HopSet("TelInt.LineImp") = _Impedances.IndexOf(i)
                            Return
                        End If
                    Next
                    Throw New NotSupportedException("Impedance " & value & " is not installed in the AI-7280")
                End Set
            End Property

            ''' <summary>
            ''' Same code mapping and out-of-range handling as ACImpedance, on the balance setting.
            ''' </summary>
            Public Property Balance() As Impedance Implements ITelephoneInterface.Balance
                Get
                    Dim i = CInt(_App.HopGet("TelInt.Balance", 0))
                    If i >= 0 AndAlso i < _Impedances.Count Then Return _Impedances(i)
                    _App.HopSet("TelInt.Balance") = 0
                    _App.OnException(New aiDeviceException("Firmware has reported a non-sensical impedance setting " & i & ".Impedance is forced to defaults", ExceptionSeverity.Minor))
                    Return Impedance.Resistive_600
                End Get
                Set(ByVal value As Impedance)
                    For Each i As Impedance In _Impedances
                        If i = value Then
                            _App.HopSet("TelInt.Balance") = _Impedances.IndexOf(i)
                            Return
                        End If
                    Next
                    Throw New NotSupportedException("Impedance " & value & " is not installed in the AI-7280")
                End Set
            End Property

            Public Property OffHookCurrentThreshold() As DCCurrent
                Get
                    Return DCCurrent.InMilliAmps(_App.HopGet("TelInt.HookThreshold", 0))

                End Get
                Set(ByVal value As DCCurrent)
                    ' Both capability limits are checked before the value is written in milliamps.
                    With _App
                        If value < .Capabilities.OffHookCurrentThresholdMinimum Then _
                            Throw New ArgumentToLowException("Off hook threshold", value, .Capabilities.OffHookCurrentThresholdMinimum)
                        If value > .Capabilities.OffHookCurrentThresholdMaximum Then _
                            Throw New ArgumentToHighException("Off hook threshold", value, .Capabilities.OffHookCurrentThresholdMaximum)
                        .HopSet("TelInt.HookThreshold") = value.ValueInMilliAmps

                    End With
                End Set
            End Property
            Public ReadOnly Property Polarity() As Telephone_Line_Polarity
                Get
                    If _App.HopGet("TelInt.Reverse", 0) <> 0 Then Return Telephone_Line_Polarity.Reversed
                    Return Telephone_Line_Polarity.Normal
                End Get
            End Property
#End Region
            ''' <summary>
            ''' Immediate when AtTime is Nothing and no scheduled disconnect is pending. Otherwise
            ''' it schedules scheduler action 50 with parameter 1, defaulting to one second after
            ''' Now, sends the disconnect notification at once stamped with the scheduled time, and
            ''' marks the disconnect pending.
            ''' </summary>
            Public Sub Disconnect(ByVal AtTime As TimeStamp)
                If AtTime Is Nothing AndAlso _DisconnectState = SchedulableSignalGenerator.SignalGeneratorState.Inactive Then
                    Disconnect()
                    Return
                End If
                If AtTime Is Nothing Then
                    AtTime = _App.Time.Now + TimeInterval.InMilliseconds(1000)
                End If
                Dim RollCount As Integer = 0
                Dim TimerValue As Double = 0.0
                _App.Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
                With _App
                    .HopSet("Scheduler.AtCount", True) = RollCount
                    .HopSet("Scheduler.AtTimer", True) = TimerValue
                    .HopSet("Scheduler.Parameter", True) = 1
                    .HopSet("Scheduler.Action", True) = 50
                    .Release()
                End With
                _App.NotificationDelivery(New ActionNotification(Me._App, AtTime, ActionType.Telephone_Interface_Disconnected))
                _DisconnectState = SchedulableSignalGenerator.SignalGeneratorState.Pending_Transmission
            End Sub

            Private Sub DisconnectInterface() Implements IFXSTelephoneInterface.Disconnect
                Disconnect()
            End Sub
            ''' <summary>
            ''' Reads the previous OSI state, opens the interface and reads the timer in one batch.
            ''' A notification is sent only when the interface was connected before, so repeated
            ''' calls announce nothing new. Returns the device time of the change.
            ''' </summary>
            Public Function Disconnect() As TimeStamp
                With _App
                    Dim r = .Queue_HopGet("TelInt.OSI", 0, Nothing)
                    .HopSet("TelInt.OSI", True) = 1
                    Dim rTime = .Queue_HopGet("Timer.Slow", 0, Nothing)
                    .Release()
                    Dim Time = _App.Time.DeviceTimerToTimeStamp(rTime.Response)
                    If r.Response = 0 Then .NotificationDelivery(New ActionNotification(Me._App, Time, ActionType.Telephone_Interface_Disconnected))
                    Return Time
                End With

            End Function
            Public Sub Generate(ByVal OSI As OSI)
                Generate(OSI, Nothing)
            End Sub
            ''' <summary>
            ''' Schedules an open interval: scheduler action 50 with parameter 1 at AtTime, then the
            ''' same action with parameter 0 at AtTime plus the OSI duration. Each edge gets a local
            ''' notification. Example: AtTime T with a 250 ms OSI disconnects at T and reconnects at
            ''' T+250 ms. AtTime defaults to one second after Now.
            ''' </summary>
            Public Sub Generate(ByVal OSI As OSI, ByVal AtTime As TimeStamp)
                If OSI Is Nothing Then Throw New ArgumentNullException()
                If AtTime Is Nothing Then
                    AtTime = _App.Time.Now + TimeInterval.InMilliseconds(1000)
                End If
                Dim nTon As Integer = 0, fTon As Double = 0.0, nToff As Integer = 0, fToff As Double = 0.0
                Dim TimeOff As TimeStamp = AtTime + OSI.Duration
                _App.Time.TimeStampToRollCountAndTimerValue(AtTime, nTon, fTon)
                _App.Time.TimeStampToRollCountAndTimerValue(TimeOff, nToff, fToff)
                With _App
                    .HopSet("Scheduler.AtCount", True) = nTon
                    .HopSet("Scheduler.AtTimer", True) = fTon
                    .HopSet("Scheduler.Parameter", True) = 1
                    .HopSet("Scheduler.Action", True) = 50
                    .HopSet("Scheduler.AtCount", True) = nToff
                    .HopSet("Scheduler.AtTimer", True) = fToff
                    .HopSet("Scheduler.Parameter", True) = 0
                    .HopSet("Scheduler.Action", True) = 50
                    .Release()
                End With
                _App.LocallyTimeDelayedNotificationDelivery(New ActionNotification(Me._App, AtTime, ActionType.Telephone_Interface_Disconnected))
                _App.LocallyTimeDelayedNotificationDelivery(New ActionNotification(Me._App, TimeOff, ActionType.Telephone_Interface_Connected))
            End Sub
            ''' <summary>
            ''' Scheduled reconnect uses the same scheduler action as Disconnect with parameter 0;
            ''' the connected notification waits in the local queue until that time.
            ''' </summary>
            Public Sub Connect(ByVal AtTime As TimeStamp)
                If AtTime IsNot Nothing Then
                    Dim RollCount As Integer = 0
                    Dim TimerValue As Double = 0.0
                    _App.Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
                    With _App
                        .HopSet("Scheduler.AtCount", True) = RollCount
                        .HopSet("Scheduler.AtTimer", True) = TimerValue
                        .HopSet("Scheduler.Parameter", True) = 0
                        .HopSet("Scheduler.Action", True) = 50
                        .Release()
                    End With
                    _App.LocallyTimeDelayedNotificationDelivery(New ActionNotification(Me._App, AtTime, ActionType.Telephone_Interface_Connected))
                Else
                    Connect()
                End If
            End Sub

            Private Sub ConnectInterface() Implements IFXSTelephoneInterface.Connect
                Connect()
            End Sub
            ''' <summary>
            ''' Mirror of Disconnect(): clears OSI and notifies only when the interface was
            ''' disconnected before.
            ''' </summary>
            Public Function Connect() As TimeStamp
                With _App
                    Dim r = .Queue_HopGet("TelInt.OSI", 0, Nothing)
                    .HopSet("TelInt.OSI", True) = 0
                    Dim rTime = .Queue_HopGet("Timer.Slow", 0, Nothing)
                    .Release()
                    Dim Time = _App.Time.DeviceTimerToTimeStamp(rTime.Response)
                    If r.Response <> 0 Then .NotificationDelivery(New ActionNotification(Me._App, Time, ActionType.Telephone_Interface_Connected))
                    Return Time
                End With
            End Function
            ''' <summary>
            ''' The target is the opposite of the polarity read from the device now. Immediate
            ''' reversal writes it and timestamps from Timer.Slow in the same batch. A scheduled
            ''' reversal uses scheduler action 49 with the target as parameter and a local
            ''' notification.
            ''' </summary>
            Public Sub Reverse(ByVal AtTime As TimeStamp)
                Dim target = Me.Polarity
                If target = Telephone_Line_Polarity.Normal Then target = Telephone_Line_Polarity.Reversed Else target = Telephone_Line_Polarity.Normal

                If AtTime Is Nothing Then
                    With _App
                        .HopSet("TelInt.Reverse", True) = CInt(target)
                        Dim rTime = .Queue_HopGet("Timer.Slow", 0, Nothing)
                        .Release()
                        AtTime = Me._App.Time.DeviceTimerToTimeStamp(rTime.Response)
                        Me._App.NotificationDelivery(New SignalDetectedNotification(_App, AtTime, New DetectedLineReversal(AtTime, target)))
                    End With
                    Return
                End If
                Dim RollCount As Integer = 0
                Dim TimerValue As Double = 0.0
                _App.Time.TimeStampToRollCountAndTimerValue(AtTime, RollCount, TimerValue)
                With _App
                    .HopSet("Scheduler.AtCount", True) = RollCount
                    .HopSet("Scheduler.AtTimer", True) = TimerValue
                    .HopSet("Scheduler.Parameter", True) = CInt(target)
                    .HopSet("Scheduler.Action", True) = 49
                    .Release()
                End With
                _App.LocallyTimeDelayedNotificationDelivery(New SignalDetectedNotification(_App, AtTime, New DetectedLineReversal(AtTime, target)))
            End Sub
            Public Sub Reverse() Implements IFXSTelephoneInterface.Reverse
                Reverse(Nothing)
            End Sub
            Public ReadOnly Property IsDisconnected() As Boolean Implements IFXSTelephoneInterface.IsDisconnected
                Get
                    Return _IsDisconnected
                End Get
            End Property
            Public ReadOnly Property IsOffHook() As Boolean Implements ITelephoneInterface.IsOffHook
                Get
                    ' Comes from StatusManager's notification-driven flag, not from a device read.
                    Return _App.Status.IsOffHook
                End Get
            End Property
        End Class
#End Region

#Region " Size and endurance "
        ''' <summary>
        ''' Shared recording logic for AC and DC capture. It tracks a state, a rotary buffer
        ''' mirroring the device capture region, and the progress of a download. Subclasses drive
        ''' the device registers, while this class checks rates and sizes and reserves the shared
        ''' download resource.
        ''' </summary>
        Public MustInherit Class RecordingManager
            Inherits Obtaza.cyneLin.RecordingManager
            Protected Enum RecordingState
                Stopped
                FiniteRecording
                IndefiniteRecording
                Downloading
            End Enum

            Protected ReadOnly _App As AI7280_CO_Simulator
            Private _State As RecordingState = RecordingState.Stopped
            ''' <summary>
            ''' RecordingDepth is overridden with constants in both subclasses, so this initializer
            ''' gets the subclass depth even while construction is still running.
            ''' </summary>
            Private _RecordBuffer As New RecordingRotaryBuffer(0, Me.RecordingDepth - 1)
            Private _RecordingSampleRate As Frequency = Nothing
            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                _App = LinkedTo
            End Sub
            ''' <summary>
            ''' Callback for the polled capture index, used to move the buffer's write position.
            ''' </summary>
            Protected Sub CaptureIndexUpdate(ByVal Response As Object, ByVal ToCommand As Object)
                UpdateRecordIndex(Convert.ToInt32(Response))
            End Sub
            ''' <summary>
            ''' Only finite recordings use this: a remaining count of zero or less means the device
            ''' has finished, so the state returns to Stopped.
            ''' </summary>
            Protected Sub CaptureCountUpdate(ByVal Response As Object, ByVal ToCommand As Object)
                If _State <> RecordingState.FiniteRecording Then Return
                Dim i As Double = Convert.ToDouble(Response)
                If i <= 0 Then
                    _State = RecordingState.Stopped
                End If
            End Sub

            Protected Sub UpdateRecordIndex(ByVal Index As Integer)
                _RecordBuffer.UpdatePosition(Index)
            End Sub
            Protected Overrides Sub Shutdown()
                MyBase.Shutdown()
                _DownloadIndex = 0
                _DownloadCount = 0
            End Sub
            ''' <summary>
            ''' Resets the buffer to the full depth and marks recording stopped, since no capture
            ''' state is read back from the device.
            ''' </summary>
            Protected Overrides Sub Synchronize()
                _RecordBuffer = New RecordingRotaryBuffer(0, Me.RecordingDepth - 1)
                _State = RecordingState.Stopped
            End Sub
            Public Overrides ReadOnly Property IsRecording() As Boolean
                Get
                    Select Case _State
                        Case RecordingState.FiniteRecording, RecordingState.IndefiniteRecording
                            Return True
                        Case Else
                            Return False
                    End Select
                End Get
            End Property
            Public Overrides ReadOnly Property IsRecordingIndefinitely() As Boolean
                Get
                    Return _State = RecordingState.IndefiniteRecording
                End Get
            End Property


            ''' <summary>
            ''' Zero until a recording has set a positive sample rate.
            ''' </summary>
            Public Overrides ReadOnly Property RecordedSamples() As Integer
                Get
                    If _RecordBuffer Is Nothing OrElse _RecordingSampleRate Is Nothing OrElse _RecordingSampleRate.Value <= 0 Then Return 0
                    Return _RecordBuffer.ValidLength
                End Get
            End Property

            Public Overrides ReadOnly Property RecordedTime() As TimeInterval
                Get
                    If _RecordingSampleRate Is Nothing Then Return TimeInterval.InSeconds(0)
                    ' Sample count divided by rate. Example: 39062 AC samples at 19531.25 Hz is
                    ' about 2.0 s.
                    Return TimeInterval.InSeconds(RecordedSamples / _RecordingSampleRate.Value)
                End Get
            End Property
            Public Overrides Sub StopRecording()
                _State = RecordingState.Stopped
            End Sub
            ''' <summary>
            ''' Checks that the rate is within 1 Hz of a supported rate and that the count is
            ''' between 1 and the depth, then sets the buffer to
            ''' BufferBottom..BufferBottom+SampleCount-1 and the state. Example: 1000 samples from
            ''' bottom 0 gives 0 to 999. Device registers are written by the subclasses after this
            ''' returns.
            ''' </summary>
            Protected Overloads Sub StartRecording(ByVal SampleRate As Frequency, ByVal SampleCount As Integer, ByVal BufferBottom As Integer, ByVal Indefinite As Boolean)
                Dim bFound As Boolean = False
                For Each f In SupportedSampleRates
                    If Math.Abs(SampleRate.Value - f.Value) <= 1 Then
                        bFound = True
                        Exit For
                    End If
                Next
                If Not bFound Then
                    Throw New NotSupportedException("Sample rate " & SampleRate.ToString & " is not supported")
                End If
                If SampleCount <= 0 Then _
                    Throw New ArgumentException("Unable to start recording since the number of samples specified (" & SampleCount & ") is invalid.")
                If SampleCount > RecordingDepth() Then _
                    Throw New ArgumentToHighException("Number of samples ", SampleCount, RecordingDepth)

                _RecordBuffer = New RecordingRotaryBuffer(BufferBottom, BufferBottom + SampleCount - 1)
                _RecordBuffer.Start(BufferBottom)
                _RecordingSampleRate = SampleRate
                If Indefinite Then
                    _State = RecordingState.IndefiniteRecording
                Else
                    _State = RecordingState.FiniteRecording
                End If
            End Sub
            Private _DownloadIndex As Integer = 0
            Private _DownloadCount As Integer = 0
            Private _ReservationTicket As IReservationTicket = Nothing
            Friend Overloads Sub StartDownload(ByVal Stream As SampleWriter, ByVal Source As SupportScriptManager.DownloadSources, ByVal Blocksize As Integer, ByVal Interval As Double, ByVal CallWhenComplete As DownloadCompleteDelegate)
                ' The resource is reserved before anything else. The ticket is revoked in
                ' ReceivedDownloadSamples when a packet flagged as last arrives, or here when the
                ' download cannot be initiated.
                _ReservationTicket = _App.Support.DownloadResource.Reserve(Me)
                Try
                    ' The download starts at the oldest valid sample and covers the whole valid
                    ' length.
                    _DownloadIndex = Me._RecordBuffer.LeastRecent
                    _DownloadCount = Me._RecordBuffer.ValidLength
                    _State = RecordingState.Downloading
                    _App.Support.InitiateDownload(Source, _DownloadIndex, _RecordBuffer.Bottom, _RecordBuffer.Top, _DownloadCount, Blocksize, Interval)
                Catch ex As Exception
                    _State = RecordingState.Stopped
                    _DownloadCount = 0
                    _ReservationTicket.Revoke()
                    _ReservationTicket = Nothing
                    Throw ex
                Finally
                    ' Runs in Finally, so the base download starts on both paths, before a caught
                    ' exception propagates.
                    MyBase.StartDownload(Stream, CallWhenComplete)
                End Try

            End Sub
            ''' <summary>
            ''' Empty frames return at once, their Finished flag included. Otherwise the frame is
            ''' stamped with the recording rate and the download index advances, wrapping by the
            ''' buffer length past Top. Example: Top 999 and Length 1000, index 950 plus 100 samples
            ''' gives 1050, wrapped to 50. The base sees completion when the remaining count reaches
            ''' zero; the reservation is released on the packet's final flag.
            ''' </summary>
            Friend Overrides Sub ReceivedDownloadSamples(ByVal Finished As Boolean, ByRef Frame As SampleWriterFrame)
                If Frame.SampleCount <= 0 Then Return
                Frame.SampleRate = Me._RecordingSampleRate
                _DownloadIndex += Frame.SampleCount
                _DownloadCount -= Frame.SampleCount
                If _DownloadIndex > Me._RecordBuffer.Top Then
                    _DownloadIndex -= Me._RecordBuffer.Length
                End If
                MyBase.ReceivedDownloadSamples(_DownloadCount <= 0, Frame)
                If Finished Then
                    _ReservationTicket.Revoke()
                    _ReservationTicket = Nothing
                End If
            End Sub
        End Class
        ''' <summary>
        ''' AC voltage capture at one of two sample rates, selected by device mode 0 (high) or 1
        ''' (low).
        ''' </summary>
        Public Class ACRecordingManager : Inherits RecordingManager
            Public Shared ReadOnly HighSampleRate As Frequency = Frequency.InHz(39062.5)
            Public Shared ReadOnly LowSampleRate As Frequency = Frequency.InHz(19531.25)
            ''' <summary>
            ''' 16-bit samples spanning -10 to +10, matching the 10/32767 scale used when AC packets
            ''' are decoded.
            ''' </summary>
            Public Shared ReadOnly VoltageSampleFormat As New SampleFormatInfo(SampleSource.AC_Voltage, 16, 10.0, -10.0)
            Public Shared ReadOnly DefaultSampleRate As Frequency = LowSampleRate

            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                MyBase.New(LinkedTo)
            End Sub


            ''' <summary>
            ''' After the base reset, the device capture count and index are zeroed in one batch.
            ''' </summary>
            Protected Overrides Sub Synchronize()
                MyBase.Synchronize()
                With _App
                    .HopSet("ACCap.Count", True) = 0
                    .HopSet("ACCap.Index", True) = 0
                    .Release()
                End With
            End Sub
            ''' <summary>
            ''' Polls only while recording; the remaining count is read only for a finite recording.
            ''' </summary>
            Protected Overrides Sub QueueStatusCommands()
                If IsRecording Then
                    _App.Queue_HopGet("ACCap.Index", 0, AddressOf CaptureIndexUpdate)
                    If Not IsRecordingIndefinitely Then _App.Queue_HopGet("ACCap.Count", 0, AddressOf CaptureCountUpdate)
                End If
            End Sub
            Protected Overrides Sub ResetToDefaults()
                StopRecording()
            End Sub
            Public Overrides ReadOnly Property SampleRate() As Frequency
                Get
                    ' Mode 0 is the high rate and 1 the low rate; any other value is reported as a
                    ' minor exception and the default low rate is returned.
                    Dim v = _App.HopGet("ACCap.Mode", 0)
                    Select Case v
                        Case 0
                            Return HighSampleRate
                        Case 1
                            Return LowSampleRate
                        Case Else
                            _App.OnException(New aiDeviceException(TypeName(Me) & " received an unexpected value " & v & " for the recording mode. Default value returned for sample rate", ExceptionSeverity.Minor))
                            Return DefaultSampleRate
                    End Select

                End Get
            End Property

            Public Overrides ReadOnly Property SupportedSampleRates() As Frequency()
                Get
                    Return New Frequency() {LowSampleRate, HighSampleRate}
                End Get
            End Property
            Public Overrides ReadOnly Property SupportedFormats() As SampleFormatInfo()
                Get
                    Return New SampleFormatInfo() {VoltageSampleFormat}
                End Get
            End Property

            Public Overrides Function RecordingDepth() As Integer
                ' 14 * &H4000 = 229376 samples.
                Return 14 * &H4000
            End Function
            Public Overrides Sub StartRecordingIndefinitely()
                StartRecordingIndefinitely(LowSampleRate, RecordingDepth())
            End Sub
            ''' <summary>
            ''' Validation in the base StartRecording runs before any device write. The count is
            ''' zeroed, the index and loop end (HistoryLength - 1) and the mode are set, and a count
            ''' of -1 starts the open-ended capture. Example: HistoryLength 10000 sets RecLoopEnd
            ''' 9999.
            ''' </summary>
            Public Overloads Sub StartRecordingIndefinitely(ByVal SampleRate As Frequency, ByVal HistoryLength As Integer)
                Dim ep = HistoryLength - 1
                StartRecording(SampleRate, HistoryLength, 0, True)
                Dim Mode As Integer = SampleRateToMode(SampleRate)
                With _App
                    .HopSet("AcCap.Count", True) = 0
                    .HopSet("AcCap.Index", True) = 0
                    .HopSet("AcCap.RecLoopEnd", True) = ep
                    .HopSet("AcCap.Mode", True) = Mode
                    .HopSet("AcCap.Count", True) = -1
                    .Release()
                End With
            End Sub

            ''' <summary>
            ''' Parameterless StartRecording records indefinitely at the default rate over the full
            ''' depth.
            ''' </summary>
            Public Overrides Sub StartRecording()
                StartRecordingIndefinitely(DefaultSampleRate, RecordingDepth)
            End Sub
            ''' <summary>
            ''' Finite capture: the loop end is SampleCount - 1 and the count register gets
            ''' SampleCount, then the local write position is set to 1.
            ''' </summary>
            Public Overloads Sub StartRecording(ByVal SampleRate As Frequency, ByVal SampleCount As Integer)
                StartRecording(SampleRate, SampleCount, 0, False)
                Dim mode As Integer = SampleRateToMode(SampleRate)
                With _App
                    .HopSet("AcCap.Count", True) = 0
                    .HopSet("AcCap.Index", True) = 0
                    .HopSet("AcCap.RecLoopEnd", True) = SampleCount - 1
                    .HopSet("AcCap.Mode", True) = mode
                    .HopSet("AcCap.Count", True) = SampleCount
                    .Release()
                End With
                CaptureIndexUpdate(1, Nothing)
            End Sub
            ''' <summary>
            ''' Accepts rates within 1 Hz of either supported rate; anything else raises
            ''' NotSupportedException.
            ''' </summary>
            Private Function SampleRateToMode(ByVal SampleRate As Frequency) As Integer
                If Math.Abs(SampleRate.Value - LowSampleRate.Value) <= 1.0 Then Return 1
                If Math.Abs(SampleRate.Value - HighSampleRate.Value) <= 1.0 Then Return 0
                Throw New NotSupportedException("Sample rate " & SampleRate.Value & " is not supported")
            End Function

            ''' <summary>
            ''' A count of 0 stops the device. The final index is read in the same batch and applied
            ''' to the buffer before the base marks recording stopped.
            ''' </summary>
            Public Overrides Sub StopRecording()
                If Not IsRecording Then Return
                With _App
                    .HopSet("AcCap.Count", True) = 0
                    Dim r = .Queue_HopGet("AcCap.Index", 0, Nothing)
                    .Release()
                    Me.UpdateRecordIndex(r.Response)

                End With
                MyBase.StopRecording()
            End Sub
            ''' <summary>
            ''' Recording must be stopped and something recorded. Block size 1000 and interval 0.05
            ''' are passed to the script.
            ''' </summary>
            Public Overrides Sub StartDownload(ByVal Stream As SampleWriter, Optional ByVal CallWhenComplete As DownloadCompleteDelegate = Nothing)
                If IsRecording Then Throw New ResourceConflictException("Recording must be stopped before samples can be downloaded")
                If Me.RecordedSamples <= 0 Then Throw New ResourceConflictException("Cannot download samples. Nothing has been recorded")
                StartDownload(Stream, AI7280_CO_Simulator.SupportScriptManager.DownloadSources.ACCapture, 1000, 0.05, CallWhenComplete)
            End Sub
            Public Overrides Function ToString() As String
                Return "AC Recording Manager"
            End Function
        End Class
        Public Class DCRecordingManager : Inherits RecordingManager
            ''' <summary>
            ''' DC capture has a single fixed 1000 Hz rate.
            ''' </summary>
            Public Shared ReadOnly DefaultSampleRate As Frequency = Frequency.InHz(1000)

            ''' <summary>
            ''' 12-bit samples spanning ±204.7, matching the 0.1 scale applied to the signed 12-bit
            ''' values in DC packets.
            ''' </summary>
            Public Shared ReadOnly VoltageSampleFormat As New SampleFormatInfo(SampleSource.DC_Voltage, 12, 2047 / 10.0, -2047 / 10.0)
            Public Shared ReadOnly CurrentSampleFormat As New SampleFormatInfo(SampleSource.DC_Current, 12, 2047 / 10.0, -2047 / 10.0)

            Friend Sub New(ByVal LinkedTo As AI7280_CO_Simulator)
                MyBase.New(LinkedTo)
            End Sub

            Protected Overrides Sub Synchronize()
                MyBase.Synchronize()
                With _App
                    .HopSet("DCCap.Count", True) = 0
                    .HopSet("DCCap.Index", True) = 0
                    .Release()
                End With
            End Sub
            Protected Overrides Sub QueueStatusCommands()
                If IsRecording Then
                    _App.Queue_HopGet("DCCap.Index", 0, AddressOf CaptureIndexUpdate)
                    If Not IsRecordingIndefinitely Then _App.Queue_HopGet("DCCap.Count", 0, AddressOf CaptureCountUpdate)
                End If
            End Sub
            Protected Overrides Sub ResetToDefaults()
                StopRecording()
            End Sub

            Public Overrides Function RecordingDepth() As Integer
                ' 1024 * 16 + 1 = 16385 samples.
                Return 1024 * 16 + 1
            End Function

            Public Overrides ReadOnly Property SampleRate() As Frequency
                Get
                    Return DefaultSampleRate
                End Get
            End Property
            ''' <summary>
            ''' Unlike AC, no mode or loop end is written; the count is zeroed, the index reset and
            ''' -1 starts the open-ended capture.
            ''' </summary>
            Public Overrides Sub StartRecordingIndefinitely()
                StartRecording(DefaultSampleRate, RecordingDepth(), 0, True)
                With _App
                    .HopSet("DCCap.Count", True) = 0
                    .HopSet("DCCap.Index", True) = 0
                    .HopSet("DCCap.Count", True) = -1
                    .Release()
                End With
            End Sub
            Public Overrides Sub StartRecording()
                StartRecordingIndefinitely()
            End Sub
            ''' <summary>
            ''' Finite DC capture at the fixed rate, then the local write position is set to 1.
            ''' </summary>
            Public Overloads Sub StartRecording(ByVal SampleCount As Integer)
                StartRecording(DefaultSampleRate, SampleCount, 0, False)
                With _App
                    .HopSet("DCCap.Count", True) = 0
                    .HopSet("DCCap.Index", True) = 0
                    .HopSet("DCCap.Count", True) = SampleCount
                    .Release()
                End With
                CaptureIndexUpdate(1, Nothing)
            End Sub
            Public Overrides Sub StartDownload(ByVal Stream As SampleWriter, Optional ByVal CallWhenComplete As DownloadCompleteDelegate = Nothing)
                If IsRecording Then Throw New ResourceConflictException("Recording must be stopped before samples can be downloaded")
                If Me.RecordedSamples <= 0 Then Throw New ResourceConflictException("Cannot download samples. Nothing has been recorded")
                StartDownload(Stream, AI7280_CO_Simulator.SupportScriptManager.DownloadSources.DCCapture, 1000, 0.05, CallWhenComplete)
            End Sub
            ''' <summary>
            ''' Stops the device and reads the final index in the same batch, as the AC recorder
            ''' does.
            ''' </summary>
            Public Overrides Sub StopRecording()
                If Not IsRecording Then Return
                With _App
                    .HopSet("DCCap.Count", True) = 0
                    Dim r = .Queue_HopGet("DCCap.Index", 0, Nothing)
                    .Release()
                    Me.UpdateRecordIndex(r.Response)
                End With
                MyBase.StopRecording()
            End Sub
            Public Overrides ReadOnly Property SupportedSampleRates() As Frequency()
                Get
                    Return New Frequency() {DefaultSampleRate}
                End Get
            End Property
            Public Overrides ReadOnly Property SupportedFormats() As SampleFormatInfo()
                Get
                    Return New SampleFormatInfo() {VoltageSampleFormat, CurrentSampleFormat}
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return "DC Recording Manager"
            End Function
        End Class

        ''' <summary>
        ''' Tracks whether unbalanced-current protection has disconnected the interface. Synchronize
        ''' reads the state from the device, and OnErrorGetResponse updates it from error codes 1102
        ''' and 900.
        ''' </summary>
        Public Class ProtectionManager
            Implements IAppSupportObject
            Private _App As AI7280_CO_Simulator
            Private _IsUnbalanceProtected As Boolean = False
            Friend Sub New(ByVal App As AI7280_CO_Simulator)
                _App = App
            End Sub
            Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

            End Sub
            Private Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults

            End Sub
            Private Sub Shutdown() Implements IAppSupportObject.Shutdown

            End Sub
            Private Sub Synchronize() Implements IAppSupportObject.Synchronize
                With _App
                    .HopSet("System.SubIndex", True) = 76
                    Dim r = .Queue_HopGet("System.SubInteger", 0, Nothing)
                    .Release()
                    ' Protected only when the value read at SubIndex 76 is exactly 3.
                    _IsUnbalanceProtected = r.Response = 3
                End With
            End Sub

            Public ReadOnly Property IsProtected() As Boolean
                Get
                    Return _IsUnbalanceProtected
                End Get
            End Property
            ''' <summary>
            ''' Returns the same flag as IsProtected.
            ''' </summary>
            Public ReadOnly Property IsTelIntDisconnectedTemporarily() As Boolean
                Get
                    Return _IsUnbalanceProtected
                End Get
            End Property
            Friend Sub UnbalancedProtectionInvoked()
                _IsUnbalanceProtected = True
            End Sub
            Friend Sub UnbalancedProtectionCleared()
                _IsUnbalanceProtected = False
            End Sub

        End Class
#End Region

    End Class

End Namespace
