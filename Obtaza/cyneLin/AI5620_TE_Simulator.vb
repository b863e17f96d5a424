' Emulates a telephone terminal on a line: it goes on and off hook, presents AC impedances and
' ringer loads, runs tone, FSK, MF, noise, pattern and pulse-dialing generators, and detects line
' events. Property sets and method calls become named register writes and reads (HopSet, HopGet,
' Queue_HopGet), which Release sends as a batch. The outer class builds one helper object per
' subsystem in its constructor. Initialize then loads impedance data from the unit's file system,
' starts a device-side support script, synchronizes every support object found by reflection, and
' starts the timebase and periodic status packets. Script strings arrive through
' SupportScriptManager.OnAsyncString, which either delivers a notification directly or raises an
' InfoFetcher counter; the heartbeat later services that counter by reading capture records.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Obtaza.cyneLin.BaseClasses
Imports Obtaza.cyneLin.Channels
Imports Obtaza.cyneLin.BaseClasses.AI5620_PrimaryApplication
Imports Obtaza.cyneLin.FileSystems

Namespace cyneLin

  <AI5620_Primary_App("1.40", Nothing)>
  Public Class AI5620_TE_Simulator
    Inherits AI5620_PrimaryApplication
    Implements IFSKGeneratorCapableApplication
    Implements IMFGeneratorCapableApplication
    Implements INoiseGeneratorCapableApplication
    Implements ISignalPatternCapableApplication
    Implements IPulseDialingCapableApplication
    Implements ITimebaseCapableDevice

    ''' <summary>
    ''' Timebase shared by every scheduled action and by the notification builder. It converts
    ''' between TimeStamp values and the device's rollover count and timer, and OnStatusUpdate feeds
    ''' it from status packets.
    ''' </summary>
    Private ReadOnly _Time As FixedDeviceTimebaseManager
    Private ReadOnly _Wait As WaitUntilManager
    Private ReadOnly _DetectedSignals As DetectedSignalList
    Private ReadOnly _Protection As ProtectionManager
    ''' <summary>
    ''' Not ReadOnly because Open replaces it when the caller supplies its own channel; the default
    ''' instance reports channel errors through OnException.
    ''' </summary>
    Private _Channel As ChannelMarkII

    ''' <summary>
    ''' Friend helpers used by the nested classes. Support drives the device script, Fetcher pulls
    ''' capture records on heartbeats, and Notifier turns fetched data into notifications.
    ''' </summary>
    Friend ReadOnly Support As SupportScriptManager
    Friend ReadOnly Fetcher As InfoFetcher
    Friend ReadOnly Notifier As NotificationConstructor
    Friend ReadOnly _Status As StatusManager
    Friend ReadOnly _TelInt As TelephoneInterface
    Friend ReadOnly _Signals As SignalManager
    Friend ReadOnly _DigitalIO As DigitalIOManager
    Friend ReadOnly _Meter As MeterManager

    Friend ReadOnly _ToneA As ToneGenerator
    Friend ReadOnly _ToneB As ToneGenerator
    Friend ReadOnly _ToneC As ToneGenerator
    Friend ReadOnly _ToneD As ToneGenerator

    Friend ReadOnly _FSKGenerator As FSKGenerator
    Friend ReadOnly _NoiseGenerator As NoiseGenerator
    Friend ReadOnly _EchoGenerator As EchoGenerator
    Friend ReadOnly _MFGenerator As MFGenerator
    Friend ReadOnly _AMGenerator As AMModulator
    Friend ReadOnly _PatternGenerator As PatternGenerator
    Friend ReadOnly _PulseDialingGenerator As PulseDialingGenerator

    Friend ReadOnly _DTMFDetector As DTMFDetector
    Friend ReadOnly _FSKDetector As FSKDetector
    Friend ReadOnly _LineStateDetector As LineStateDetector
    Friend ReadOnly _MeteringPulseDetector As MeteringPulseDetector

    ''' <summary>
    ''' Private, so instances come from the Connect functions, which pass this type to the
    ''' connection helpers. Creation order matters in one place: _Time is built first because
    ''' NotificationConstructor receives Me.Time, which would still be Nothing if it were created
    ''' later.
    ''' </summary>
    Private Sub New()
      _Time = New FixedDeviceTimebaseManager(Me)
      _Wait = New WaitUntilManager(Me)
      _DetectedSignals = New DetectedSignalList(100)
      _Protection = New ProtectionManager(Me)
      _Channel = New ChannelMarkII(AddressOf OnException)

      Support = New SupportScriptManager(Me)
      Fetcher = New InfoFetcher(Me)
      Notifier = New NotificationConstructor(Me, Me.Time)
      _Status = New StatusManager(Me)
      _TelInt = New TelephoneInterface(Me)
      _Signals = New SignalManager(Me)
      _DigitalIO = New DigitalIOManager(Me)
      _Meter = New MeterManager(Me)

      ' The special function fixes each generator's extra role. ToneA carries FSK, which is why
      ' the FSK setup writes ToneA registers, and is the AM carrier. ToneB is the AM modulator,
      ' and ToneC and ToneD carry MF.
      _ToneA = New ToneGenerator(SignalMask.ToneA, ToneGenerator.SpecialFunction.FSK_Generator Or ToneGenerator.SpecialFunction.AM_Carrier, Me)
      _ToneB = New ToneGenerator(SignalMask.ToneB, ToneGenerator.SpecialFunction.AM_Modulator, Me)
      _ToneC = New ToneGenerator(SignalMask.ToneC, ToneGenerator.SpecialFunction.MF_Generator, Me)
      _ToneD = New ToneGenerator(SignalMask.ToneD, ToneGenerator.SpecialFunction.MF_Generator, Me)

      _FSKGenerator = New FSKGenerator(Me)
      _NoiseGenerator = New NoiseGenerator(Me)
      _EchoGenerator = New EchoGenerator(Me)
      _MFGenerator = New MFGenerator(Me)
      _AMGenerator = New AMModulator(Me)
      _PatternGenerator = New PatternGenerator(Me)
      _PulseDialingGenerator = New PulseDialingGenerator(Me)

      _DTMFDetector = New DTMFDetector(Me)
      _FSKDetector = New FSKDetector(Me)
      _LineStateDetector = New LineStateDetector(Me)
      _MeteringPulseDetector = New MeteringPulseDetector(Me)
    End Sub

    Public ReadOnly Property Time As FixedDeviceTimebaseManager
      Get
        Return _Time
      End Get
    End Property

    Public ReadOnly Property Wait As WaitUntilManager
      Get
        Return _Wait
      End Get
    End Property

    Public ReadOnly Property DetectedSignals As DetectedSignalList
      Get
        Return _DetectedSignals
      End Get
    End Property

    Public ReadOnly Property Protection As ProtectionManager
      Get
        Return _Protection
      End Get
    End Property

    Public ReadOnly Property Status As StatusManager
      Get
        Return _Status
      End Get
    End Property

    Public ReadOnly Property TelInt As TelephoneInterface
      Get
        Return _TelInt
      End Get
    End Property

    Public ReadOnly Property Signals As SignalManager
      Get
        Return _Signals
      End Get
    End Property

    Public ReadOnly Property DigitalIO As DigitalIOManager
      Get
        Return _DigitalIO
      End Get
    End Property

    Public ReadOnly Property Meter As MeterManager
      Get
        Return _Meter
      End Get
    End Property

    Public ReadOnly Property ToneA As ToneGenerator
      Get
        Return _ToneA
      End Get
    End Property

    Public ReadOnly Property ToneB As ToneGenerator
      Get
        Return _ToneB
      End Get
    End Property

    Public ReadOnly Property ToneC As ToneGenerator
      Get
        Return _ToneC
      End Get
    End Property

    Public ReadOnly Property ToneD As ToneGenerator
      Get
        Return _ToneD
      End Get
    End Property

    Public ReadOnly Property FSKGenerator As FSKGenerator
      Get
        Return _FSKGenerator
      End Get
    End Property

    Public ReadOnly Property NoiseGenerator As NoiseGenerator
      Get
        Return _NoiseGenerator
      End Get
    End Property

    Public ReadOnly Property EchoGenerator As EchoGenerator
      Get
        Return _EchoGenerator
      End Get
    End Property

    Public ReadOnly Property MFGenerator As MFGenerator
      Get
        Return _MFGenerator
      End Get
    End Property

    Public ReadOnly Property AMGenerator As AMModulator
      Get
        Return _AMGenerator
      End Get
    End Property

    Public ReadOnly Property PatternGenerator As PatternGenerator
      Get
        Return _PatternGenerator
      End Get
    End Property

    Public ReadOnly Property PulseDialingGenerator As PulseDialingGenerator
      Get
        Return _PulseDialingGenerator
      End Get
    End Property

    Public ReadOnly Property DTMFDetector As DTMFDetector
      Get
        Return _DTMFDetector
      End Get
    End Property

    Public ReadOnly Property FSKDetector As FSKDetector
      Get
        Return _FSKDetector
      End Get
    End Property

    Public ReadOnly Property LineState As LineStateDetector
      Get
        Return _LineStateDetector
      End Get
    End Property

    Public ReadOnly Property MeteringPulseDetector As MeteringPulseDetector
      Get
        Return _MeteringPulseDetector
      End Get
    End Property

    ''' <summary>
    ''' If the object returned is not this type, TryCast yields Nothing instead of throwing, and the
    ''' parameterless overload treats that as a signal to try the next medium.
    ''' </summary>
    Public Shared Function Connect(Medium As CommunicationMediumDescriptor) As AI5620_TE_Simulator
      Return TryCast(HALFirmwareDevice.ConnectToApplication(Medium, GetType(AI5620_TE_Simulator), 0), AI5620_TE_Simulator)
    End Function

    ''' <summary>
    ''' DirectCast throws, rather than returning Nothing, if the helper hands back an object of
    ''' another type.
    ''' </summary>
    Public Shared Function Connect(Serial As String) As AI5620_TE_Simulator
      'Connect is used instead of the constructor so that a supplied serial number can be checked against an
      'instrument firmware's reported serial number to ensure that the serial given identifies the instrument being
      'actualy connected to 
      Return DirectCast(aiDevice.Connect(Serial, GetType(AI5620_TE_Simulator)), AI5620_TE_Simulator)
    End Function

    ''' <summary>
    ''' Tries each available medium in turn and returns the first one that yields this application.
    ''' Returns Nothing when the list is empty or no medium matches. An exception from any medium
    ''' ends the search and propagates to the caller instead of moving on to the next medium.
    ''' </summary>
    Public Shared Function Connect() As AI5620_TE_Simulator
      For Each D In AI5620.AvailableCommunicationMediums
        Dim A As AI5620_TE_Simulator = Nothing
        Try
          A = Connect(D)
          If A IsNot Nothing Then Return A
        Catch ex As Exception
          If A IsNot Nothing Then A.Close()
          Throw ex
        End Try
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Base Open always receives a channel: the caller's if given, otherwise the internal one. A
    ''' supplied channel must be a ChannelMarkII because it is then cast and kept as _Channel; any
    ''' other type makes DirectCast throw after the base has already opened.
    ''' </summary>
    Friend Overrides Sub Open(Medium As CommunicationMedium, Optional CommunicationChannel As Channel = Nothing)
      MyBase.Open(Medium, IIf(CommunicationChannel Is Nothing, _Channel, CommunicationChannel))
      If CommunicationChannel IsNot Nothing Then
        _Channel = DirectCast(CommunicationChannel, ChannelMarkII)
      End If
    End Sub

    ''' <summary>
    ''' Order matters here. Base setup must succeed, so a corrupted state exits early. Impedances
    ''' are published before support objects synchronize. The script is started before
    ''' synchronization, and the timer registers are zeroed and released before Time.Start runs.
    ''' </summary>
    Protected Overrides Sub Initialize()
      MyBase.Initialize()
      If IsCorrupted Then Exit Sub

      'Read complex impedance information

      If FileSystem IsNot Nothing Then
        With FileSystem
          ' If the unit data file is missing, FixedImpedancesAvailable keeps the empty collection
          ' TelephoneInterface starts with, and the complex impedance selectors fall back to the
          ' built-in TBR-21 and German-ZR values in its getters.
          Dim UnitData As File = .Item(FileID.UnitParameterData)
          If UnitData IsNot Nothing Then
            ' Positions in this list matter: index 0 is impedance 1, index 1 is impedance 2 and
            ' index 2 is the optional third. TelephoneInterface turns a list index into device
            ' selector index + 1.
            Dim ImpList As New System.Collections.Generic.List(Of Impedance)
            Try
              ' Component values fall back to -1 when an item is absent. ComplexImpedance takes
              ' its arguments as name, R2, R1, C, which is not the order they are read in.
              Dim C = Capacitance.InFarads(UnitData.ItemValue(UPDIndex.Complex_Impedance1_C1, -1.0))
              Dim R1 = Resistance.InOhms(UnitData.ItemValue(UPDIndex.Complex_Impedance1_R1, -1.0))
              Dim R2 = Resistance.InOhms(UnitData.ItemValue(UPDIndex.Complex_Impedance1_R2, -1.0))
              Dim N = UnitData.ItemValue(UPDIndex.Complex_Impedance1_Name, "TBR-21")
              If N Is Nothing OrElse N.Length <= 0 Then N = "Unknown complex impedance"
              Dim ComPed = New ComplexImpedance(N, R2, R1, C)
              ' When the stored values equal the built-in TBR-21, the shared Impedance.TBR_21
              ' object is listed instead of the new copy, so callers comparing against that
              ' constant get the library instance back.
              If ComPed = Impedance.TBR_21 Then
                ImpList.Add(Impedance.TBR_21)
              Else
                ImpList.Add(ComPed)
              End If
            Catch ex As Exception
              ' Any failure still adds the default, so impedance 1 always occupies index 0 and
              ' impedance 2 stays at index 1. The error is reported as Minor and initialization
              ' continues.
              OnException(New aiDeviceException("Error reading complex impedance 1 information (TBR-21 assumed):" &
                                                ex.Message, ex, ExceptionSeverity.Minor))

              ImpList.Add(Impedance.TBR_21)
            End Try

            Try
              Dim C = Capacitance.InFarads(UnitData.ItemValue(UPDIndex.Complex_Impedance2_C1, -1.0))
              Dim R1 = Resistance.InOhms(UnitData.ItemValue(UPDIndex.Complex_Impedance2_R1, -1.0))
              Dim R2 = Resistance.InOhms(UnitData.ItemValue(UPDIndex.Complex_Impedance2_R2, -1.0))
              Dim N = UnitData.ItemValue(UPDIndex.Complex_Impedance2_Name, "German-ZR")
              If N Is Nothing OrElse N.Length <= 0 Then N = "Unknown complex impedance"
              Dim ComPed = New ComplexImpedance(N, R2, R1, C)
              If ComPed = Impedance.German_ZR Then
                ImpList.Add(Impedance.German_ZR)
              Else
                ImpList.Add(ComPed)
              End If
            Catch ex As Exception
              OnException(New aiDeviceException("Error reading complex impedance 2 information (German-ZR assumed):" &
                                                ex.Message, ex, ExceptionSeverity.Minor))

              ImpList.Add(Impedance.German_ZR)
            End Try

            ' The third impedance exists only when the unit data version is at least 3.0; if the
            ' version item is absent, the fallback 2.0 skips it. Unlike slots 1 and 2, a failed
            ' read adds nothing and leaves a two-entry list, so selector 3 later raises
            ' NotSupportedException in the ACImpedance and Balance getters.
            If UnitData.ItemValue(UPDIndex.Unit_Parameter_Data_Version, 2.0) >= 3.0 Then
              'Support Complex Impedance 3

              Try
                Dim C = Capacitance.InFarads(UnitData.ItemValue(UPDIndex.Complex_Impedance3_C1, -1.0))
                Dim R1 = Resistance.InOhms(UnitData.ItemValue(UPDIndex.Complex_Impedance3_R1, -1.0))
                Dim R2 = Resistance.InOhms(UnitData.ItemValue(UPDIndex.Complex_Impedance3_R2, -1.0))
                Dim N = UnitData.ItemValue(UPDIndex.Complex_Impedance3_Name, "Optional Impedance")
                If N Is Nothing OrElse N.Length <= 0 Then N = "Unknown complex impedance"
                Dim ComPed = New ComplexImpedance(N, R2, R1, C)
                ImpList.Add(ComPed)
              Catch ex As Exception
                OnException(New aiDeviceException("Error reading complex impedance 3 information ", ex, ExceptionSeverity.Minor))
              End Try
            End If

            'Publish the fixed impedances
            TelInt.FixedImpedancesAvailable = New ReadOnlyCollection(Of Impedance)(ImpList)
          End If
        End With
      End If

      Trace.Add("Starting AI-5620 Support script")
      Support.Initialize()

      Trace.Add("Synchronizing device state")
      ' Every instance field, public or not, whose current value implements IAppSupportObject is
      ' synchronized; the TryCast skips fields of other types and fields still holding Nothing.
      ' Adding a helper field that implements the interface is enough to include it here.
      ' Reflection does not promise a field order, so helpers must not depend on each other's
      ' synchronization order.
      For Each F In Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        Dim SupportObject As IAppSupportObject = TryCast(F.GetValue(Me), IAppSupportObject)
        If SupportObject Is Nothing Then Continue For
        SupportObject.Synchronize()
      Next

      Trace.Add("Initializing time base")
      ' The rollover interval is the device's TimerA rollover value divided by 5000; with the
      ' fallback of 524288 it comes to 104.8576.
      Time.RolloverInterval = HopGet("TimerA.Rollover", 524288.0) / 5000.0
      ' Both timer registers are zeroed in one batch, and the Release that follows sends them
      ' before the host timebase starts.
      HopSet("TimerA.Value", True) = 0
      HopSet("TimerA.RollCount", True) = 0

      Release()
      Time.Start()

      Trace.Add("Enabling status packets")
      ' Status packets are requested at an interval of 1/4, that is 0.25. Their arrival drives
      ' OnStatusUpdate, and the heartbeat starts only after the packets are enabled.
      HopSet("Status.Interval", True) = 1.0 / 4.0
      HopSet("Status.Enable", True) = True
      Release()
      StartHeartBeat(100, 10)

      Trace.Add("Initialization Complete")
    End Sub

    ''' <summary>
    ''' The device-level writes are queued and sent in one Release before the base reset runs. The
    ''' base class therefore works on a device whose playback gain, playback, FSK drop, capture and
    ''' Ext registers already hold these values.
    ''' </summary>
    Public Overrides Sub ResetToDefaultSettings()
      Trace.Add("Reseting instrument to default settings")

      HopSet("Signal.PlaybackGain", True) = 0
      HopSet("Playback.Active", True) = 0
      HopSet("FSKDrop.Clear", True) = 1
      HopSet("Capture.Enable", True) = 1
      HopSet("Ext.Active", True) = 0
      Release()

      MyBase.ResetToDefaultSettings()
    End Sub

    ''' <summary>
    ''' Support scripts are stopped first. Status packets are then disabled and the scheduler reset
    ''' in one batch, and only after that does the base shutdown run.
    ''' </summary>
    Protected Overrides Sub ShutDown()
      Support.Shutdown()
      HopSet("Status.Enable", True) = False
      HopSet("Scheduler.Reset", True) = 1
      Release()

      MyBase.ShutDown()
    End Sub

    ''' <summary>
    ''' Adds a System.ErrorGet query to each status batch. Its reply arrives later through
    ''' OnErrorGetResponse rather than being read here.
    ''' </summary>
    Protected Overrides Sub QueueStatusCommands()
      MyBase.QueueStatusCommands()
      Queue_HopGet("System.ErrorGet", 0.0, AddressOf OnErrorGetResponse)
    End Sub

    ''' <summary>
    ''' Replies that are not Double are ignored. Any exception from the conversion or from parsing
    ''' is swallowed, so a bad reply never disrupts status processing.
    ''' </summary>
    Private Sub OnErrorGetResponse(Response As Object, ToCommand As Object)
      If VarType(Response) <> VariantType.Double Then Exit Sub
      Try
        ParseErrorCodeResponse(Convert.ToInt32(Response))
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Synchronous counterpart of the queued query: HopGet waits for the error word and parses it
    ''' at once. The fallback 0.0 means no bits are set, so nothing is reported.
    ''' </summary>
    Protected Overrides Sub CheckSystemErrors()
      ParseErrorCodeResponse(Convert.ToInt32(HopGet("System.ErrorGet", 0.0)))
    End Sub

    ''' <summary>
    ''' Treats the error word as a bit set over bits 0 to 24 and raises one exception per set bit,
    ''' in ascending bit order. A code of 5 (bits 0 and 2) therefore reports two errors, and zero or
    ''' negative codes report nothing. OnErrorGetResponse and CheckSystemErrors pass no flag, so for
    ''' them the two special bits carry a sub-code of -1 rather than a fetched one.
    ''' </summary>
    Private Sub ParseErrorCodeResponse(ErrorCode As Int32, Optional AllowFetchOfSubCodes As Boolean = False)
      If ErrorCode <= 0 Then Exit Sub
      For K = 0 To 24
        ' In Visual Basic 2 ^ K is a Double, which is converted to Int32 here; for K up to 24 the
        ' result is exact.
        Dim Bv As Int32 = 2 ^ K
        If (ErrorCode And Bv) <> 0 Then
          'System.Ext_Hop requires special attention
          Select Case K
            Case SystemErrorException.ErrorInfo.Ext_Hop
              Dim SubCode As Int32 = -1
              If AllowFetchOfSubCodes Then
                ' The sub-code fetch selects sub-index 2 for this bit (3 for Arguments_Invalid)
                ' and queues a SubValue read behind that write. It releases both, then takes the
                ' reply at position 1, the one that follows the SubIndex write.
                HopSet("System.SubIndex", True) = 2
                HopGet("System.SubValue", 0.0, True)
                Release()
                SubCode = Convert.ToInt32(GetResponse(1, 0.0))
              End If

              OnException(SystemErrorException.FromErrorCode(K, SubCode))
            Case SystemErrorException.ErrorInfo.Arguments_Invalid
              Dim SubCode As Int32 = -1
              If AllowFetchOfSubCodes Then
                HopSet("System.SubIndex", True) = 3
                HopGet("System.SubValue", 0.0, True)
                Release()
                SubCode = Convert.ToInt32(GetResponse(1, 0.0))
              End If

              OnException(SystemErrorException.FromErrorCode(K, SubCode))
            Case Else
              ' Every other bit is reported with a sub-code of 0.
              OnException(SystemErrorException.FromErrorCode(K, 0))
          End Select
        End If
      Next
    End Sub

    ''' <summary>
    ''' Base processing runs first. The timebase is then advanced from the packet's TimerA value
    ''' before the status cache is refreshed, so anything reading Status afterwards sees the same
    ''' packet the timebase has absorbed.
    ''' </summary>
    Friend Overrides Sub OnStatusUpdate(S As StatusUpdate)
      MyBase.OnStatusUpdate(S)
      Time.TimerUpdate(S.Timer_A)
      Status.Update(S)
    End Sub

    ''' <summary>
    ''' Every asynchronous string goes to the support script manager, which names the trace entry
    ''' through the ByRef TraceName.
    ''' </summary>
    Friend Overrides Sub OnAsyncString(Contents As String, ByRef TraceName As String)
      Support.OnAsyncString(Contents, TraceName)
    End Sub

    Friend Overrides Sub OnFSKMessageData(ReferenceNumber As Integer, DataIndex As Integer, Data() As Byte)
      Notifier.FSKMessageData(ReferenceNumber, DataIndex, Data)
    End Sub

    ''' <summary>
    ''' Loads ToneA with the FSK space and mark parameters and fills device pattern memory with the
    ''' bit pattern. Starting the transmission is a separate scheduled call. Patterns longer than
    ''' the capability maximum are rejected before any register is touched.
    ''' </summary>
    Private Sub IFSKGeneratorCapableApplication_Configure(Pattern As BitPattern, Settings As FSKPhysicalSettings) Implements IFSKGeneratorCapableApplication.Configure
      If Pattern.BitCount > Capabilities.FSKTransmitterBitsMaximum Then Throw New ArgumentToHighException("FSK data pattern bit count", Pattern.BitCount, Capabilities.FSKTransmitterBitsMaximum)

      HopSet("ToneA.Freq", True) = Settings.SpaceFrequency.Value
      HopSet("ToneA.FreqMark", True) = Settings.MarkFrequency.Value
      HopSet("ToneA.Level", True) = Settings.SpaceLevel.ToVrms.Value
      HopSet("ToneA.LevelMark", True) = Settings.MarkLevel.ToVrms.Value
      HopSet("ToneA.BitTimeMark", True) = Settings.MarkBitDuration.Value
      HopSet("ToneA.BitTimeSpace", True) = Settings.SpaceBitDuration.Value
      ' Bit index, continuous mode and hold carrier are cleared and modulation is set to 1 on
      ' every configure, so no setting from an earlier pattern carries over.
      HopSet("ToneA.FSKBitIndex", True) = 0
      HopSet("ToneA.FSKContinuous", True) = 0
      HopSet("ToneA.FSKHoldCarrier", True) = 0
      HopSet("ToneA.Modulation", True) = 1
      HopSet("ToneA.WaveShape", True) = 0

      ' Data memory is cleared and the entry length set to 16 bits, and this batch is released
      ' before any pattern entries are added.
      HopSet("Data.Clear", True) = 1
      HopSet("Data.PatternLength", True) = 16
      Release()

      With Pattern
        ' Each 32-bit word goes out as two 16-bit entries, low half first. When BitCount is not a
        ' multiple of 32, the last word is held back for the tail handling below. Example: 40 bits
        ' in two words gives B = 8 and L = 0, so word 0 is sent as two full entries and only the
        ' low 8 bits of word 1 remain.
        Dim L = .WordCount - 1
        Dim B = .BitCount Mod 32
        If B > 0 Then L = .WordCount - 2
        For K = 0 To L
          Dim W = .GetWord(K)
          HopSet("Data.AddPattern", True) = W And &HFFFF
          HopSet("Data.AddPattern", True) = (W >> 16) And &HFFFF
          ' Sends the queue whenever ten or more commands are pending, which keeps each batch
          ' bounded for long patterns.
          If QueuedCommandCount() >= 10 Then Release()
        Next

        ' The length register is written just before the entry it should shorten. With B = 20, the
        ' low half goes out at the full 16 bits, the length becomes 4 and the high half carries
        ' the last 4 bits. With B = 8, the length becomes 8 and only the low half is sent.
        If B > 0 Then
          Dim LastWord = .GetWord(.WordCount - 1)
          If B >= 16 Then
            HopSet("Data.AddPattern", True) = LastWord And &HFFFF
            HopSet("Data.PatternLength", True) = B - 16
            HopSet("Data.AddPattern", True) = (LastWord >> 16) And &HFFFF
          Else
            HopSet("Data.PatternLength", True) = B
            HopSet("Data.AddPattern", True) = LastWord And &HFFFF
          End If
        End If

        Release()
      End With
    End Sub

    ''' <summary>
    ''' Schedules the FSK transmission set up by Configure. Without AtTime, the count and timer stay
    ''' at zero and are sent that way.
    ''' </summary>
    Private Sub IFSKGeneratorCapableApplication_Start(AtTime As TimeStamp) Implements IFSKGeneratorCapableApplication.Start
      Dim Count As Integer = 0
      Dim Timer As Double = 0
      If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

      HopSet("Scheduler.Action", True) = Scheduler_Action.Start_FSKGen
      HopSet("Scheduler.AtTimer", True) = Timer
      HopSet("Scheduler.AtCount", True) = Count
      Release()
    End Sub

    ''' <summary>
    ''' Symbols are written to MFGen.String in the same batch as the scheduler request, so the
    ''' string is in place when the start action is queued.
    ''' </summary>
    Private Sub IMFGeneratorCapableApplication_StartMFGenerator(Symbols As String, AtTime As TimeStamp) Implements IMFGeneratorCapableApplication.StartMFGenerator
      Dim Count As Integer = 0
      Dim Timer As Double = 0
      If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

      HopSet("MFGen.String", True) = Symbols
      HopSet("Scheduler.Action", True) = Scheduler_Action.Start_MFGen
      HopSet("Scheduler.AtTimer", True) = Timer
      HopSet("Scheduler.AtCount", True) = Count
      Release()
    End Sub

    ''' <summary>
    ''' Writes one symbol into the MF generator table as index/value pairs. Each symbol owns five
    ''' slots starting at SymbolIndex * 5 + 1: first frequency, second frequency, first level,
    ''' second level and on-time in milliseconds. The off-time has its own slot at SymbolIndex +
    ''' 1001. Example: symbol 2 uses slots 11 to 15 and off-time slot 1003.
    ''' </summary>
    Public Sub LoadSymbol(SymbolIndex As Integer, Symbol As MultiToneSignal, OnTime As TimeInterval, Optional offTime As TimeInterval = Nothing) Implements IMFGeneratorCapableApplication.LoadSymbol
      ' Only one or two tones are accepted. More than two raises NotSupportedException and none
      ' raises ArgumentException, both before any write.
      If Symbol.Tones.Count > 2 Then Throw New NotSupportedException("The AI-5620 MF generator is only supports up to 2 simultantous tones, not " & Symbol.Tones.Count & " as required by the signal specified")
      If Symbol.Tones.Count <= 0 Then Throw New ArgumentException("MF generator requires at least one valid tone in a tone definition")

      Dim Offset = ((SymbolIndex * 5) + 1S)
      HopSet("MFGen.Index", True) = Offset
      HopSet("MFGen.Value", True) = Symbol.Tones(0).Frequency
      HopSet("MFGen.Index", True) = Offset + 2
      HopSet("MFGen.Value", True) = Symbol.Tones(0).Level.ToVrms.Value
      If Symbol.Tones.Count >= 2 Then
        HopSet("MFGen.Index", True) = Offset + 1
        HopSet("MFGen.Value", True) = Symbol.Tones(1).Frequency
        HopSet("MFGen.Index", True) = Offset + 3
        HopSet("MFGen.Value", True) = Symbol.Tones(1).Level.ToVrms.Value
      Else
        ' A single-tone symbol zeroes the second level and leaves the second frequency slot
        ' untouched.
        HopSet("MFGen.Index", True) = Offset + 3
        HopSet("MFGen.Value", True) = 0
      End If
      HopSet("MFGen.Index", True) = Offset + 4S
      HopSet("MFGen.Value", True) = OnTime.ValueInMilliseconds
      ' The off-time slot is always selected, but its value is written only when offTime is
      ' supplied.
      HopSet("MFGen.Index", True) = (SymbolIndex + 1001S)
      If offTime IsNot Nothing Then HopSet("MFGen.Value", True) = offTime.ValueInMilliseconds

      Release()
    End Sub


    ''' <summary>
    ''' Level is converted to Vrms and sent in Scheduler.Parameter alongside the start action.
    ''' </summary>
    Private Sub INoiseGeneratorCapableApplication_StartNoise(Level As SignalLevel, AtTime As TimeStamp) Implements INoiseGeneratorCapableApplication.StartNoise
      Dim Count As Integer = 0
      Dim Timer As Double = 0
      If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

      HopSet("Scheduler.Action", True) = Scheduler_Action.Start_Noise
      HopSet("Scheduler.Parameter", True) = Level.ToVrms.Value
      HopSet("Scheduler.AtTimer", True) = Timer
      HopSet("Scheduler.AtCount", True) = Count
      Release()
    End Sub

    ''' <summary>
    ''' Stopping uses the same scheduler path, without a parameter.
    ''' </summary>
    Private Sub INoiseGeneratorCapableApplication_StopNoise(AtTime As TimeStamp) Implements INoiseGeneratorCapableApplication.StopNoise
      Dim Count As Integer = 0
      Dim Timer As Double = 0
      If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

      HopSet("Scheduler.Action", True) = Scheduler_Action.Stop_Noise
      HopSet("Scheduler.AtTimer", True) = Timer
      HopSet("Scheduler.AtCount", True) = Count
      Release()
    End Sub

    ''' <summary>
    ''' Converts the time and hands the work to the support script. The script takes the pattern
    ''' into its variables and schedules an interrupt rather than a direct generator action.
    ''' </summary>
    Private Sub ISignalPatternCapableApplication_StartPattern(Mask As SignalMask, Pattern As ISignalPattern, AtTime As TimeStamp) Implements ISignalPatternCapableApplication.StartPattern
      Dim Count As Integer = 0
      Dim Timer As Double = 0
      If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)
      Support.StartPattern(Mask, Pattern, Count, Timer)
    End Sub

    ''' <summary>
    ''' Forwards to the pattern process, which pokes the final state and then raises the stop flag.
    ''' </summary>
    Private Sub ISignalPatternCapableApplication_StopPattern(LeaveActive As Boolean) Implements ISignalPatternCapableApplication.StopPattern
      Support.StopPattern(LeaveActive)
    End Sub

    ''' <summary>
    ''' Reads the line state from the device on each call rather than from the StatusManager cache;
    ''' only Off_Hook counts, not In_Use.
    ''' </summary>
    Private Function IPulseDialingCapableApplication_IsOffHook() As Boolean Implements IPulseDialingCapableApplication.IsOffHook
      Return TelInt.LineState = Telephone_Line_State.Off_Hook
    End Function

    ''' <summary>
    ''' Make and break times are always written first. With AtTime, the pulse run is scheduled
    ''' through Scheduler.Parameter; without it, the count goes straight to Pulse.Count. The count
    ''' is doubled in both paths, matching TelephoneInterface.Generate, which writes 2 for a single
    ''' flash; 3 pulses become 6.
    ''' </summary>
    Private Sub IPulseDialingCapableApplication_StartPulseDialing(Make As TimeInterval, Break As TimeInterval, PulseCount As Integer, AtTime As TimeStamp) Implements IPulseDialingCapableApplication.StartPulseDialing
      HopSet("Pulse.Make", True) = Make.Value
      HopSet("Pulse.Break", True) = Break.Value

      If AtTime IsNot Nothing Then
        Dim Count As Integer = 0
        Dim Timer As Double = 0.001
        If AtTime IsNot Nothing Then Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

        HopSet("Scheduler.Action", True) = Scheduler_Action.Start_Pulse_Dialing
        HopSet("Scheduler.Parameter", True) = PulseCount * 2
        HopSet("Scheduler.AtTimer", True) = Timer
        HopSet("Scheduler.AtCount", True) = Count
      Else
        HopSet("Pulse.Count", True) = PulseCount * 2
      End If

      Release()
    End Sub

    ''' <summary>
    ''' Synchronous read of TimerA for the timebase interface.
    ''' </summary>
    Private Function ITimebaseCapableDevice_GetCurrentTimer() As Double Implements ITimebaseCapableDevice.GetCurrentTimer
      Return HopGet("TimerA.Value", 0.0)
    End Function

    ''' <summary>
    ''' Wraps two digital inputs and three outputs. Each enum getter reads the raw register and
    ''' returns the matching member, or falls back to the low or general-purpose default, so an
    ''' unknown device value never throws. Nothing is cached, so every property access is a device
    ''' round trip.
    ''' </summary>
    Public Class DigitalIOManager
      Implements IAppSupportObject

      Private _App As AI5620_TE_Simulator

      Friend Sub New(LinkedTo As AI5620_TE_Simulator)
        _App = LinkedTo
      End Sub

      Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
        'Nothing to do ... yet!
      End Sub

      ''' <summary>
      ''' Drives the outputs low and returns input A to general-purpose use. Synchronize does
      ''' nothing here, so no state is read back at startup.
      ''' </summary>
      Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
        OutputA = OutputAState.Output_Low
        OutputB = OutputBState.OutputLow
        OutputC = OutputCState.Output_Low
        InputAMode = InputAFunction.General_Purpose_Input
      End Sub

      Friend Sub Shutdown() Implements IAppSupportObject.Shutdown
        'Nothing to do, yet!
      End Sub

      Friend Sub Synchronize() Implements IAppSupportObject.Synchronize
        'Nothing to do ... yet!
      End Sub

      ''' <summary>
      ''' Both inputs are queued and sent in one Release, so a single round trip returns them.
      ''' Element 0 is input A and element 1 is input B; any non-zero reading is true.
      ''' </summary>
      Public Function GetDigitalInputs() As Boolean()
        With _App
          Dim INA = .Queue_HopGet("DIO.INA", 0.0, Nothing)
          Dim INB = .Queue_HopGet("DIO.INB", 0.0, Nothing)
          .Release()
          Return {(INA.Response <> 0), (INB.Response <> 0)}
        End With
      End Function

      Public ReadOnly Property InputA As Boolean
        Get
          Return _App.HopGet("DIO.INA", 0.0) <> 0
        End Get
      End Property

      Public Property InputAMode As InputAFunction
        Get
          Dim M = CInt(_App.HopGet("DIO.InAMode", 0.0))
          For Each V As InputAFunction In [Enum].GetValues(GetType(InputAFunction))
            If M = CInt(V) Then Return V
          Next
          Return InputAFunction.General_Purpose_Input
        End Get
        Set(value As InputAFunction)
          _App.HopSet("DIO.InAMode") = value
        End Set
      End Property

      Public ReadOnly Property InputB As Boolean
        Get
          Return _App.HopGet("DIO.INB", 0.0) <> 0
        End Get
      End Property

      Public Property OutputA As OutputAState
        Get
          Dim M = CInt(_App.HopGet("DIO.OutA", 0.0))
          For Each V As OutputAState In [Enum].GetValues(GetType(OutputAState))
            If M = CInt(V) Then Return V
          Next
          Return OutputAState.Output_Low
        End Get
        Set(value As OutputAState)
          _App.HopSet("DIO.OutA") = value
        End Set
      End Property

      Public Property OutputB As OutputBState
        Get
          Dim M = CInt(_App.HopGet("DIO.OutB", 0.0))
          For Each V As OutputBState In [Enum].GetValues(GetType(OutputBState))
            If M = CInt(V) Then Return V
          Next
          Return OutputBState.OutputLow
        End Get
        Set(value As OutputBState)
          _App.HopSet("DIO.OutB") = value
        End Set
      End Property

      Public Property OutputC As OutputCState
        Get
          Dim M = CInt(_App.HopGet("DIO.OutC", 0.0))
          For Each V As OutputCState In [Enum].GetValues(GetType(OutputCState))
            If M = CInt(V) Then Return V
          Next
          Return OutputCState.Output_Low
        End Get
        Set(value As OutputCState)
          _App.HopSet("DIO.OutC") = value
        End Set
      End Property

      Public Enum InputAFunction
        General_Purpose_Input
        Hook_Switch_Control
      End Enum

      Public Enum OutputAState
        Output_Low
        Output_High
        FSK_Decoder_Output
      End Enum

      Public Enum OutputBState
        OutputLow
        OutputHigh
        Ringing_Detect
      End Enum

      Public Enum OutputCState
        Output_Low
        Output_High
        Hookswitch_Status
      End Enum

    End Class

    ''' <summary>
    ''' Pulls capture records from the device on heartbeats. Script "S" messages only raise per-kind
    ''' counters. Each non-status heartbeat handles at most one record per kind whose counter is
    ''' positive: it reads the fields in one batch, notifies and decrements. A record is deleted at
    ''' the start of the next fetch of the same kind, and only if it had already ended, so an
    ''' ongoing record is read again.
    ''' </summary>
    Friend Class InfoFetcher
      Implements IHeartbeatRecipient

      Private _App As AI5620_TE_Simulator
      ''' <summary>
      ''' Pending fetch counts, one per capture kind. Script messages raise them and the heartbeat
      ''' lowers them, and the changes happen under _Lock.
      ''' </summary>
      Private _FetchDTMF As Integer = 0, _FetchRing As Integer = 0, _FetchCAS As Integer = 0, _FetchMP As Integer = 0
      ''' <summary>
      ''' Set after a fetch when the record read was complete, meaning its end time is not -1 and
      ''' the count is above zero. The next fetch of that kind deletes the record first.
      ''' </summary>
      Private _DeleteDTMF As Boolean = False, _DeleteRing As Boolean = False, _DeleteCAS As Boolean = False, _DeleteMP As Boolean = False
      Private _Lock As New Object

      Friend Sub New(App As AI5620_TE_Simulator)
        _App = App
      End Sub

      Public Sub FetchDTMF()
        SyncLock _Lock
          _FetchDTMF += 1
        End SyncLock
      End Sub

      Public Sub FetchRing()
        SyncLock _Lock
          _FetchRing += 1
        End SyncLock
      End Sub

      Public Sub FetchCAS()
        SyncLock _Lock
          _FetchCAS += 1
        End SyncLock
      End Sub

      Public Sub FetchMeteringPulse()
        SyncLock _Lock
          _FetchMP += 1
        End SyncLock
      End Sub

      ''' <summary>
      ''' Skipped on status frames. The counter checks outside the lock only decide whether there is
      ''' work; the decrement inside the lock checks for zero again. Example: two DTMF signals raise
      ''' _FetchDTMF to 2. The first beat reads a finished record, notifies and sets _DeleteDTMF;
      ''' the second beat deletes that record and then reads the next one.
      ''' </summary>
      Private Sub IHeartbeatRecipient_HeartBeat(Interval As Integer, StatusFrame As Boolean) Implements IHeartbeatRecipient.HeartBeat
        If StatusFrame Then Exit Sub

        If _FetchDTMF > 0 Then
          With _App
            ' The delete goes in the same batch, ahead of the Count query, so the count and fields
            ' read belong to the record after the deleted one.
            If _DeleteDTMF Then .HopSet("DTMFCap.Delete", True) = 1
            Dim Cnt = .Queue_HopGet("DTMFCap.Count", 0.0, Nothing)
            Dim HF = .Queue_HopGet("DTMFCap.HighFreq", -1.0, Nothing)
            Dim LF = .Queue_HopGet("DTMFCap.LowFreq", -1.0, Nothing)
            Dim HL = .Queue_HopGet("DTMFCap.HighLevel", -1.0, Nothing)
            Dim LL = .Queue_HopGet("DTMFCap.LowLevel", -1.0, Nothing)
            Dim ST = .Queue_HopGet("DTMFCap.StartTime", -1.0, Nothing)
            Dim ET = .Queue_HopGet("DTMFCap.StopTime", -1.0, Nothing)
            .Release()
            ' A count of zero sends no notification. A stop time of -1 marks a tone that has not
            ' ended, so the stop is passed as Nothing.
            If Cnt.Response > 0 Then
              Dim S As Nullable(Of Double)
              If ET.Response <> -1 Then S = ET.Response
              _App.Notifier.DTMF(ST.Response, S, Frequency.InHz(HF.Response), Frequency.InHz(LF.Response), SignalLevel.InVrms(HL.Response), SignalLevel.InVrms(LL.Response))
            End If

            SyncLock _Lock
              ' Only a finished record is marked for deletion; an unfinished one stays and is read
              ' again on the next DTMF fetch.
              _DeleteDTMF = (ET.Response <> -1 AndAlso Cnt.Response > 0)
              If _FetchDTMF > 0 Then _FetchDTMF -= 1
            End SyncLock

          End With
        End If


        If _FetchRing > 0 Then
          With _App
            If _DeleteRing Then .HopSet("RingCap.Delete", True) = 1
            Dim Cnt = .Queue_HopGet("RingCap.Count", 0.0, Nothing)
            Dim Lvl = .Queue_HopGet("RingCap.Level", -1.0, Nothing)
            Dim Freq = .Queue_HopGet("RingCap.Freq", -1.0, Nothing)
            Dim DC = .Queue_HopGet("RingCap.DC", -1.0, Nothing)
            Dim ST = .Queue_HopGet("RingCap.Start", -1.0, Nothing)
            Dim ET = .Queue_HopGet("RingCap.End", -1.0, Nothing)
            Dim Vmax = .Queue_HopGet("RingCap.VoltMax", -1.0, Nothing)
            Dim Vmin = .Queue_HopGet("RingCap.VoltMin", -1.0, Nothing)
            .Release()
            If Cnt.Response > 0 Then
              Dim S As Nullable(Of Double)
              ' For rings, any negative end time leaves the stop open, while the deletion test
              ' below checks only for -1.
              If ET.Response >= 0 Then S = ET.Response
              _App.Notifier.Ring(ST.Response, S, Frequency.InHz(Freq.Response), SignalLevel.InVrms(Lvl.Response), DCVoltage.InVolts(DC.Response))
            End If

            SyncLock _Lock
              _DeleteRing = (ET.Response <> -1 AndAlso Cnt.Response > 0)
              If _FetchRing > 0 Then _FetchRing -= 1
            End SyncLock

          End With
        End If

        If _FetchCAS > 0 Then
          With _App
            If _DeleteCAS Then .HopSet("CasCap.Delete", True) = 1
            Dim Cnt = .Queue_HopGet("CasCap.Count", 0.0, Nothing)
            Dim HF = .Queue_HopGet("CasCap.HighFreq", -1.0, Nothing)
            Dim LF = .Queue_HopGet("CasCap.LowFreq", -1.0, Nothing)
            Dim HL = .Queue_HopGet("CasCap.HighLevel", -1.0, Nothing)
            Dim LL = .Queue_HopGet("CasCap.LowLevel", -1.0, Nothing)
            Dim ST = .Queue_HopGet("CasCap.StartTime", -1.0, Nothing)
            Dim ET = .Queue_HopGet("CasCap.StopTime", -1.0, Nothing)
            .Release()
            If Cnt.Response > 0 Then
              ' CAS passes the end time through unchanged, even -1, and gives the low tone before
              ' the high one.
              _App.Notifier.CAS(ST.Response, ET.Response, Frequency.InHz(LF.Response), SignalLevel.InVrms(LL.Response), Frequency.InHz(HF.Response), SignalLevel.InVrms(HL.Response))
            End If

            SyncLock _Lock
              _DeleteCAS = (ET.Response <> -1 AndAlso Cnt.Response > 0)
              If _FetchCAS > 0 Then _FetchCAS -= 1
            End SyncLock

          End With
        End If


        If _FetchMP > 0 Then
          With _App
            ' Metering pulses use the same delete-then-read scheme under the MPCAP register names.
            If _DeleteMP Then .HopSet("MPCAP.Delete", True) = 1
            Dim Cnt = .Queue_HopGet("MPCAP.Count", 0.0, Nothing)
            Dim Freq = .Queue_HopGet("MPCAP.Freq", -1.0, Nothing)
            Dim Lvl = .Queue_HopGet("MPCAP.level", -1.0, Nothing)
            Dim ST = .Queue_HopGet("MPCAP.Start", -1.0, Nothing)
            Dim ET = .Queue_HopGet("MPCAP.End", -1.0, Nothing)
            .Release()
            If Cnt.Response > 0 Then
              Dim S As Nullable(Of Double)
              If ET.Response >= 0 Then S = ET.Response
              _App.Notifier.MeteringPulse(ST.Response, S, Frequency.InHz(Freq.Response), SignalLevel.InVrms(Lvl.Response))
            End If

            SyncLock _Lock
              _DeleteMP = (ET.Response <> -1 AndAlso Cnt.Response > 0)
              If _FetchMP > 0 Then _FetchMP -= 1
            End SyncLock

          End With
        End If
      End Sub
    End Class

    ''' <summary>
    ''' Device-specific thresholds layered on the shared line-state detector. Every property reads
    ''' or writes the device directly through _App, which comes from the base class.
    ''' </summary>
    Public Class LineStateDetector
      Inherits Global.Obtaza.cyneLin.LineStateDetector
      Friend Sub New(App As AI5620_TE_Simulator)
        MyBase.New(App)
      End Sub

      ''' <summary>
      ''' After the base reset, the thresholds are set to 0.5 mA and 2 V for disconnect, 1 mA
      ''' on-hook current, 10 mA off-hook current, 19 V in-use voltage and 21 V on-hook voltage.
      ''' </summary>
      Public Overrides Sub ResetToDefaults()
        MyBase.ResetToDefaults()

        ThresholdDisconnectCurrent = DCCurrent.InMilliAmps(0.5)
        ThresholdOffHookCurrent = DCCurrent.InMilliAmps(10)
        ThresholdOnHookCurrent = DCCurrent.InMilliAmps(1)
        ThresholdDisconnectVoltage = DCVoltage.InVolts(2)
        ThresholdInUseVoltage = DCVoltage.InVolts(19)
        ThresholdOnHookVoltage = DCVoltage.InVolts(21)
      End Sub

      Public Property ThresholdDisconnectVoltage As DCVoltage
        Get
          Return DCVoltage.InVolts(_App.HopGet("LineState.VDisconnect", 1.0))
        End Get
        Set(value As DCVoltage)
          _App.HopSet("LineState.VDisconnect") = value.Value
        End Set
      End Property

      Public Property ThresholdInUseVoltage As DCVoltage
        Get
          Return DCVoltage.InVolts(_App.HopGet("LineState.VInUse", 18.0))
        End Get
        Set(value As DCVoltage)
          _App.HopSet("LineState.VInUse") = value.Value
        End Set
      End Property

      Public Property ThresholdOnHookVoltage As DCVoltage
        Get
          Return DCVoltage.InVolts(_App.HopGet("LineState.VOnHook", 20.0))
        End Get
        Set(value As DCVoltage)
          _App.HopSet("LineState.VOnHook") = value.Value
        End Set
      End Property

      Public Property ThresholdDisconnectCurrent As DCCurrent
        Get
          Return DCCurrent.InMilliAmps(_App.HopGet("LineState.IDisconnect", 1.0))
        End Get
        Set(value As DCCurrent)
          ' Current thresholds are written with ValueInMilliAmps to match the InMilliAmps read in
          ' the getter; voltage thresholds use Value with InVolts.
          _App.HopSet("LineState.IDisconnect") = value.ValueInMilliAmps
        End Set
      End Property

      Public Property ThresholdOffHookCurrent As DCCurrent
        Get
          Return DCCurrent.InMilliAmps(_App.HopGet("LineState.IOffHook", 10.0))
        End Get
        Set(value As DCCurrent)
          _App.HopSet("LineState.IOffHook") = value.ValueInMilliAmps
        End Set
      End Property

      Public Property ThresholdOnHookCurrent As DCCurrent
        Get
          Return DCCurrent.InMilliAmps(_App.HopGet("LineState.IOnHook", 1.0))
        End Get
        Set(value As DCCurrent)
          _App.HopSet("LineState.IOnHook") = value.ValueInMilliAmps
        End Set
      End Property

    End Class

    ''' <summary>
    ''' Provides level, frequency and DC meters and the smoothing settings. Smoothing speeds are
    ''' cached in fields and matched to the device only in Synchronize. The getters return the
    ''' cache, so they reflect the device only after Synchronize or after a set through these
    ''' properties. Readings are always fetched live.
    ''' </summary>
    Public Class MeterManager
      Implements IAppSupportObject
      Implements IBridgedAndSeriesMeter
      Implements ISignalMeter

      Private _App As AI5620_TE_Simulator
      Private _ACMeasureSpeed As ACMeasurementSpeed = ACMeasurementSpeed.Medium
      Private _DCMeasureSpeed As DCMeasurementSpeed = DCMeasurementSpeed.No_Filtering

      Friend Sub New(LinkedTo As AI5620_TE_Simulator)
        _App = LinkedTo
      End Sub

      ''' <summary>
      ''' Reads both smoothing coefficients in one batch and picks the speed whose coefficient is
      ''' nearest. If the device value differs, it writes that coefficient back so the cache and
      ''' device agree. Example: a device AC value of 0.997 is 0.001 from Medium (0.998) and further
      ''' from the rest, so Medium is cached and 0.998 written. A DC value of 0.5 is likewise
      ''' nearest Medium (0.994).
      ''' </summary>
      Private Sub Synchronize() Implements IAppSupportObject.Synchronize

        With _App
          Dim SmoothingNow = .Queue_HopGet("Measure.Smoothing", 0.0, Nothing)
          Dim DCSmoothingNow = .Queue_HopGet("Measure.DCSmoothing", 0.0, Nothing)
          .Release()
          Dim MinDiff As Double = -1
          Dim BestSmooth As Double = -1
          Dim BestSpeed As ACMeasurementSpeed
          For Each S As ACMeasurementSpeed In [Enum].GetValues(GetType(ACMeasurementSpeed))
            Dim Sm = ACMeterSpeedToSmoothing(S)
            Dim D = Math.Abs(SmoothingNow.Response - Sm)
            ' BestSmooth below zero marks the first pass; no coefficient is negative, so the first
            ' candidate always takes it. The test is strictly less, so a tie keeps the earlier
            ' member.
            If BestSmooth < 0 OrElse D < MinDiff Then
              BestSmooth = Sm : MinDiff = D : BestSpeed = S
            End If
          Next
          _ACMeasureSpeed = BestSpeed

          If BestSmooth <> SmoothingNow.Response Then
            .HopSet("Measure.Smoothing", True) = ACMeterSpeedToSmoothing(_ACMeasureSpeed)
          End If

          MinDiff = -1
          BestSmooth = -1
          Dim BestDCSpeed As DCMeasurementSpeed
          For Each S As DCMeasurementSpeed In [Enum].GetValues(GetType(DCMeasurementSpeed))
            Dim Sm = DCMeterSpeedToSmoothing(S)
            Dim D = Math.Abs(DCSmoothingNow.Response - Sm)
            If BestSmooth < 0 OrElse D < MinDiff Then
              BestSmooth = Sm : MinDiff = D : BestDCSpeed = S
            End If
          Next
          _DCMeasureSpeed = BestDCSpeed

          If BestSmooth <> DCSmoothingNow.Response Then
            .HopSet("Measure.DCSmoothing", True) = DCMeterSpeedToSmoothing(BestDCSpeed)
          End If

          ' Sends whichever corrections were queued above.
          .Release()
        End With
      End Sub

      ''' <summary>
      ''' DC resets to Medium even though the field starts at No_Filtering. Clearing the notch bank
      ''' writes a notch count of 0.
      ''' </summary>
      Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
        AcMeasurementSpeed = ACMeasurementSpeed.Medium
        DCMeasurementSpeed = DCMeasurementSpeed.Medium
        NotchFilterBank = Nothing
      End Sub

      Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
        'Nothing to do at this time
      End Sub

      Private Sub Shutdown() Implements IAppSupportObject.Shutdown

      End Sub

      ''' <summary>
      ''' Larger coefficients go with the slower speed names. An unlisted value maps to the
      ''' Very_Fast coefficient.
      ''' </summary>
      Private Function ACMeterSpeedToSmoothing(Speed As ACMeasurementSpeed) As Double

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

      Public Property AcMeasurementSpeed As ACMeasurementSpeed
        Get
          Return _ACMeasureSpeed
        End Get
        Set(value As ACMeasurementSpeed)
          _ACMeasureSpeed = value
          _App.HopSet("Measure.Smoothing") = ACMeterSpeedToSmoothing(value)
        End Set
      End Property

      Public ReadOnly Property UnFilteredLevel As SignalLevel
        Get
          Return SignalLevel.InVrms(_App.HopGet("Measure.Level", 0.0))
        End Get
      End Property

      Public ReadOnly Property Level As SignalLevel Implements ISignalMeter.Level
        Get
          Return SignalLevel.InVrms(_App.HopGet("Measure.FilteredLevel", 0.0))
        End Get
      End Property

      Public ReadOnly Property NotchedLevel As SignalLevel
        Get
          Return SignalLevel.InVrms(_App.HopGet("Measure.NotchLevel", 0.0))
        End Get
      End Property

      ''' <summary>
      ''' The meter filter is the main filter bank whenever that bank sits before the meter; reading
      ''' returns Nothing when it is placed elsewhere. Setting Nothing clears the bank only if it is
      ''' in front of the meter, so a filter on another path is left alone. Setting a filter moves
      ''' the bank to the meter and loads it, replacing whatever filter was on the other path.
      ''' </summary>
      Public Property MeasurementFilter As IFilter
        Get
          If _App.Signals.MainFilterPosition <> FilterPosition.Before_Meter Then Return Nothing
          Return _App.Signals.MainFilterBank
        End Get
        Set(value As IFilter)
          With _App.Signals
            If value Is Nothing Then
              If .MainFilterPosition = FilterPosition.Before_Meter Then .MainFilterBank = Nothing
              Return
            End If
          End With
          _App.Signals.MainFilterPosition = FilterPosition.Before_Meter
          _App.Signals.MainFilterBank = value
        End Set
      End Property

      ''' <summary>
      ''' A separate notch bank of up to two notches. The getter reads the count and both
      ''' frequencies in one batch and rebuilds the filters: 1 gives a single notch, 2 a FilterBank
      ''' of two, and anything else Nothing.
      ''' </summary>
      Public Property NotchFilterBank As IFilter
        Get
          With _App
            Dim Number = .Queue_HopGet("Filter.NumNotch", 0.0, Nothing)
            Dim N1Freq = .Queue_HopGet("Filter.N1Freq", 1000.0, Nothing)
            Dim N2Freq = .Queue_HopGet("Filter.N2Freq", 1000.0, Nothing)
            .Release()

            Select Case CInt(Number.Response)
              Case 1
                Return Filter.Notch(Global.Obtaza.cyneLin.Frequency.InHz(N1Freq.Response))
              Case 2
                Return New FilterBank({Filter.Notch(Global.Obtaza.cyneLin.Frequency.InHz(N1Freq.Response)), Filter.Notch(Global.Obtaza.cyneLin.Frequency.InHz(N2Freq.Response))})
              Case Else
                Return Nothing
            End Select
          End With
        End Get
        Set(value As IFilter)
          ' Accepts Nothing, a NotchFilter, or a FilterBank of zero to two NotchFilter members.
          ' Anything else, including a one-member bank holding a non-notch filter, falls through
          ' to the final exception. In each batch the frequencies are written before the count.
          If value Is Nothing Then
            _App.HopSet("Filter.NumNotch") = 0
            Exit Property
          End If

          Dim NF As NotchFilter = TryCast(value, NotchFilter)
          If NF IsNot Nothing Then
            With _App
              .HopSet("Filter.N1Freq", True) = NF.CenterFrequency.Value
              .HopSet("Filter.NumNotch", True) = 1
              .Release()
            End With
            Exit Property
          End If

          Dim FB As FilterBank = TryCast(value, FilterBank)
          If FB IsNot Nothing Then
            ' More than two filters fail early, with a message giving the count.
            If FB.Filters.Count > 2 Then Throw New NotSupportedException("The filter specified contains " & FB.Filters.Count & " filters and the notch filter bank only supports up to 2 simultaneous filters")
            Select Case FB.Filters.Count
              Case 0
                _App.HopSet("Filter.NumNotch") = 0
                Exit Property
              Case 1
                NF = TryCast(FB.Filters(0), NotchFilter)
                If NF IsNot Nothing Then
                  With _App
                    .HopSet("Filter.N1Freq", True) = NF.CenterFrequency.Value
                    .HopSet("Filter.NumNotch", True) = 1
                    .Release()
                  End With
                  Exit Property
                End If
              Case 2
                Dim FirstNotch As NotchFilter = TryCast(FB.Filters(0), NotchFilter)
                Dim SecondNotch As NotchFilter = TryCast(FB.Filters(1), NotchFilter)
                If SecondNotch IsNot Nothing AndAlso FirstNotch IsNot Nothing Then
                  With _App
                    .HopSet("Filter.N1Freq", True) = FirstNotch.CenterFrequency.Value
                    .HopSet("Filter.N2Freq", True) = SecondNotch.CenterFrequency.Value
                    .HopSet("Filter.NumNotch", True) = 2
                    .Release()
                  End With
                  Exit Property
                End If
            End Select
          End If

          Throw New NotSupportedException("Filter " & value.ToString &
                                          " is not a filter type supported by the notch filter bank. At this time the notch filter bank supported a maximum of two second order Butternworth notch filters.")
        End Set
      End Property

      Public ReadOnly Property Frequency As Frequency
        Get
          Return Global.Obtaza.cyneLin.Frequency.InHz(_App.HopGet("Measure.Freq", 0.0))
        End Get
      End Property

      ''' <summary>
      ''' No_Filtering maps to 0, and the other coefficients rise with the slower names as in the AC
      ''' table.
      ''' </summary>
      Private Function DCMeterSpeedToSmoothing(Speed As DCMeasurementSpeed) As Double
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
      ''' Writes the device before the cache, the reverse of the AC setter.
      ''' </summary>
      Public Property DCMeasurementSpeed As DCMeasurementSpeed
        Get
          Return _DCMeasureSpeed
        End Get
        Set(value As DCMeasurementSpeed)
          _App.HopSet("Measure.DCSmoothing") = DCMeterSpeedToSmoothing(value)
          _DCMeasureSpeed = value
        End Set
      End Property

      Public ReadOnly Property Voltage As DCVoltage Implements IVoltageMeter.Voltage
        Get
          Return DCVoltage.InVolts(_App.HopGet("Measure.LineVoltage", 0.0))
        End Get
      End Property

      Public ReadOnly Property UnfilteredLineVoltage As DCVoltage
        Get
          Return DCVoltage.InVolts(_App.HopGet("Measure.LineVoltageFast", 0.0))
        End Get
      End Property

      Public ReadOnly Property Current As DCCurrent Implements ICurrentMeter.Current
        Get
          Return DCCurrent.InMilliAmps(_App.HopGet("Measure.LoopCurrent", 0.0))
        End Get
      End Property

      Public ReadOnly Property UnfilteredLoopCurrent As DCCurrent
        Get
          Return DCCurrent.InMilliAmps(_App.HopGet("Measure.LoopCurrent", 0.0))
        End Get
      End Property

      Public ReadOnly Property CommonModeVoltage As DCVoltage
        Get
          Return DCVoltage.InVolts(_App.HopGet("Measure.CmVoltage", 0.0))
        End Get
      End Property

      ''' <summary>
      ''' All seven readings are queued and fetched in one round trip, so they come from the same
      ''' batch rather than seven separate reads. The shorter overloads pass Nothing for outputs
      ''' they do not need; Visual Basic then copies those values into temporaries that are
      ''' discarded.
      ''' </summary>
      Public Sub GetMeasurements(<System.Runtime.InteropServices.Out()> ByRef UnFilteredLevel As SignalLevel, <System.Runtime.InteropServices.Out()> ByRef FilteredLevel As SignalLevel, <System.Runtime.InteropServices.Out()> ByRef Freq As Frequency,
                                 <System.Runtime.InteropServices.Out()> ByRef NotchLevel As SignalLevel, <System.Runtime.InteropServices.Out()> ByRef LineVoltage As DCVoltage, <System.Runtime.InteropServices.Out()> ByRef LoopCurrent As DCCurrent,
                                 <System.Runtime.InteropServices.Out()> ByRef CommonModeVoltage As DCVoltage)
        With _App
          Dim FLvl = .Queue_HopGet("Measure.FilteredLevel", 0.0, Nothing)
          Dim UFLvl = .Queue_HopGet("Measure.Level", 0.0, Nothing)
          Dim SFreq = .Queue_HopGet("Measure.Freq", 0.0, Nothing)
          Dim NL = .Queue_HopGet("Measure.NotchLevel", 0.0, Nothing)
          Dim LV = .Queue_HopGet("Measure.LineVoltage", 0.0, Nothing)
          Dim LC = .Queue_HopGet("Measure.LoopCurrent", 0.0, Nothing)
          Dim CMV = .Queue_HopGet("Measure.CMVoltage", 0.0, Nothing)
          .Release()
          UnFilteredLevel = SignalLevel.InVrms(UFLvl.Response)
          FilteredLevel = SignalLevel.InVrms(FLvl.Response)
          Freq = Global.Obtaza.cyneLin.Frequency.InHz(SFreq.Response)
          NotchLevel = SignalLevel.InVrms(NL.Response)
          LineVoltage = DCVoltage.InVolts(LV.Response)
          LoopCurrent = DCCurrent.InMilliAmps(LC.Response)
          CommonModeVoltage = DCVoltage.InVolts(CMV.Response)
        End With
      End Sub

      ''' <summary>
      ''' Signal-meter interface overload: only the filtered level and frequency are kept.
      ''' </summary>
      Public Sub GetMeasurements(ByRef FilteredLevel As SignalLevel, ByRef Freq As Frequency) Implements ISignalMeter.GetMeasurements
        GetMeasurements(Nothing, FilteredLevel, Freq, Nothing)
      End Sub

      Public Sub GetMeasurements(ByRef UnFilteredLevel As SignalLevel, ByRef FilteredLevel As SignalLevel, ByRef Freq As Frequency, ByRef NotchLevel As SignalLevel)
        GetMeasurements(UnFilteredLevel, FilteredLevel, Freq, NotchLevel, Nothing, Nothing, Nothing)
      End Sub

      ''' <summary>
      ''' DC-only overload; the level and frequency outputs are discarded.
      ''' </summary>
      Public Sub GetMeasurements(ByRef LineVoltage As DCVoltage, ByRef LoopCurrent As DCCurrent, ByRef CommonModeVoltage As DCVoltage)
        GetMeasurements(Nothing, Nothing, Nothing, Nothing, LineVoltage, LoopCurrent, CommonModeVoltage)
      End Sub

      Public Sub GetDCMeasurements(ByRef LineVoltage As DCVoltage, ByRef LoopCurrent As DCCurrent) Implements IBridgedAndSeriesMeter.GetDCMeasurements
        GetMeasurements(LineVoltage, LoopCurrent, Nothing)
      End Sub
    End Class

    ''' <summary>
    ''' Reads the device protection word on every access, and each Is property tests one bit: 1 is a
    ''' permanent telephone interface disconnect, 2 a temporary disconnect, 4 the ringing loads and
    ''' 8 the AC terminations. Example: a word of 6 reports a temporary disconnect and disconnected
    ''' ringing loads.
    ''' </summary>
    Public Class ProtectionManager
      Implements IAppSupportObject

      Private _App As AI5620_TE_Simulator

      Friend Sub New(App As AI5620_TE_Simulator)
        _App = App
      End Sub

      Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

      End Sub

      Private Sub Shutdown() Implements IAppSupportObject.Shutdown

      End Sub

      Private Sub Synchronize() Implements IAppSupportObject.Synchronize
      End Sub

      ''' <summary>
      ''' Does nothing when no protection bit is set. Otherwise it blocks the calling thread for one
      ''' second, then resets protection and reconnects the telephone interface in one batch.
      ''' </summary>
      Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
        If GetProtectionBits() = 0 Then Exit Sub
        Threading.Thread.Sleep(1000)

        With _App
          .HopSet("Protection.Reset", True) = 1
          .HopSet("TelInt.Disconnect", True) = 0
          .Release()
        End With
      End Sub

      Private Enum ProtectionBits
        TelephoneInterfaceDisconnectedPermanent = 1
        TelephoneInterfaceDisconnectedTemporarily = 2
        RingLoadsDisconnected = 4
        ACTerminationsDisconnected = 8
      End Enum

      Private Function GetProtectionBits() As Integer
        Return CInt(_App.HopGet("Protection.Status", 0.0))
      End Function

      Public ReadOnly Property IsProtected As Boolean
        Get
          Return GetProtectionBits() <> 0
        End Get
      End Property

      Public ReadOnly Property IsTelIntDisconnectedStatically As Boolean
        Get
          Return (GetProtectionBits() And ProtectionBits.TelephoneInterfaceDisconnectedPermanent) <> 0
        End Get
      End Property

      Public ReadOnly Property IsTelIntDisconnectedTemporarily As Boolean
        Get
          Return (GetProtectionBits() And ProtectionBits.TelephoneInterfaceDisconnectedTemporarily) <> 0
        End Get
      End Property

      Public ReadOnly Property AreRingingLoadsDisconnected As Boolean
        Get
          Return (GetProtectionBits() And ProtectionBits.RingLoadsDisconnected) <> 0
        End Get
      End Property

      Public ReadOnly Property IsACTerminationRemoved As Boolean
        Get
          Return (GetProtectionBits() And ProtectionBits.ACTerminationsDisconnected) <> 0
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Routes signals between the telephone interface, audio input and output, generators, detector
    ''' and meter. It also owns the main filter bank that MeterManager.MeasurementFilter uses. Enum
    ''' getters translate the raw register value back to a member and fall back to Off, or
    ''' Before_Meter, for unknown values.
    ''' </summary>
    Public Class SignalManager
      Implements IAppSupportObject

      Private _App As AI5620_TE_Simulator

      Friend Sub New(App As AI5620_TE_Simulator)
        _App = App
      End Sub

      Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

      End Sub

      ''' <summary>
      ''' The reset puts the main filter before the meter and then clears it.
      ''' </summary>
      Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
        AudioOutputGain = UnitlessQuantity.InAbsolute(0)
        AudioOutputSource = SignalSource.Off
        AudioInputGain = UnitlessQuantity.InAbsolute(0)
        DetectorSource = SignalSource.TelInt_Receive
        MeterSource = SignalSource.TelInt_Receive
        TelIntTransmitSource = TelIntSignalSource.Generators
        MainFilterPosition = FilterPosition.Before_Meter
        MainFilterBank = Nothing
      End Sub

      Private Sub Shutdown() Implements IAppSupportObject.Shutdown

      End Sub

      ''' <summary>
      ''' Synchronization only zeroes the playback gain; the routing is not read back.
      ''' </summary>
      Private Sub Synchronize() Implements IAppSupportObject.Synchronize
        With _App
          .HopSet("Signal.PlaybackGain", True) = 0
          .Release()
        End With
      End Sub

      Public Property AudioOutputSource As SignalSource
        Get
          Dim M = CInt(_App.HopGet("Signal.BNCOutSource", 0.0R))
          For Each V As SignalSource In [Enum].GetValues(GetType(SignalSource))
            If CInt(V) = M Then Return V
          Next
          Return SignalSource.Off
        End Get
        Set(value As SignalSource)
          _App.HopSet("Signal.BNCOutSource") = value
        End Set
      End Property

      Public Property AudioOutputGain As UnitlessQuantity
        Get
          Return UnitlessQuantity.InAbsolute(_App.HopGet("Signal.BNCOutGain", 0.0R))
        End Get
        Set(value As UnitlessQuantity)
          ' Gains are written as absolute ratios through ToAbsolute, matching InAbsolute in the
          ' getters.
          _App.HopSet("Signal.BNCOutGain") = value.ToAbsolute().Value
        End Set
      End Property

      Public Property AudioInputGain As UnitlessQuantity
        Get
          Return UnitlessQuantity.InAbsolute(_App.HopGet("Signal.BNCInGain", 0.0R))
        End Get
        Set(value As UnitlessQuantity)
          _App.HopSet("Signal.BNCInGain") = value.ToAbsolute().Value
        End Set
      End Property

      Public Property TelIntTransmitSource As TelIntSignalSource
        Get
          Dim M = CInt(_App.HopGet("Signal.TelIntSource", 0.0R))
          For Each V As TelIntSignalSource In [Enum].GetValues(GetType(TelIntSignalSource))
            If CInt(V) = M Then Return V
          Next
          Return TelIntSignalSource.Off
        End Get
        Set(value As TelIntSignalSource)
          _App.HopSet("Signal.TelIntSource") = value
        End Set
      End Property

      Public Property DetectorSource As SignalSource
        Get
          Dim M = CInt(_App.HopGet("Signal.DetectorSource", 0.0R))
          For Each V As SignalSource In [Enum].GetValues(GetType(SignalSource))
            If CInt(V) = M Then Return V
          Next
          Return SignalSource.Off
        End Get
        Set(value As SignalSource)
          ' The detector accepts only sources 0 to 5. Main_Filter_Output and Notched_Signal are
          ' rejected here, with the numeric value in the message, though AudioOutputSource accepts
          ' them.
          Select Case value
            Case SignalSource.Off, SignalSource.TelInt_Receive, SignalSource.TelInt_Receive_Hybrid, SignalSource.Audio_Input,
                 SignalSource.Generator, SignalSource.TelInt_Transmit

            Case Else
              Throw New ArgumentException(CInt(value) & " signal cannot be routed to the detector")
          End Select
          _App.HopSet("Signal.DetectorSource") = value
        End Set
      End Property

      Public Property MeterSource As SignalSource
        Get
          Dim M = CInt(_App.HopGet("Signal.MeterSource", 0.0R))
          For Each V As SignalSource In [Enum].GetValues(GetType(SignalSource))
            If CInt(V) = M Then Return V
          Next
          Return SignalSource.Off
        End Get
        Set(value As SignalSource)
          Select Case value
            Case SignalSource.Off, SignalSource.TelInt_Receive, SignalSource.TelInt_Receive_Hybrid, SignalSource.Audio_Input,
                 SignalSource.Generator, SignalSource.TelInt_Transmit

            Case Else
              Throw New ArgumentException(CInt(value) & " signal cannot be routed to the meter")
          End Select
          _App.HopSet("Signal.MeterSource") = value
        End Set
      End Property

      ''' <summary>
      ''' Position is stored as 0, 1 or 2, and an unknown device value reads as Before_Meter.
      ''' </summary>
      Public Property MainFilterPosition As FilterPosition
        Get
          Dim M = CInt(_App.HopGet("Filter.Position", 0.0))
          Select Case M
            Case 0 : Return FilterPosition.Before_Meter
            Case 1 : Return FilterPosition.Filtering_Audio_Input
            Case 2 : Return FilterPosition.Filtering_Noise_Generator
            Case Else : Return FilterPosition.Before_Meter
          End Select
        End Get
        Set(value As FilterPosition)
          Select Case value
            Case FilterPosition.Before_Meter : _App.HopSet("Filter.Position") = 0
            Case FilterPosition.Filtering_Audio_Input : _App.HopSet("Filter.Position") = 1
            Case FilterPosition.Filtering_Noise_Generator : _App.HopSet("Filter.Position") = 2
            Case Else : Throw New ArgumentException(value.ToString() & " is not a valid meter position")
          End Select
        End Set
      End Property

      ''' <summary>
      ''' Decodes Filter.Type back into filter objects from one batched read of the type and both
      ''' frequencies. Which frequency register feeds which filter depends on the type. Low-pass,
      ''' band-pass, single notch and the first dual notch use LoFreq; high-pass and the second dual
      ''' notch use HiFreq; types 7 to 11 use neither. Type 0 and unknown types give Nothing.
      ''' </summary>
      Public Property MainFilterBank As IFilter
        Get
          With _App
            Dim T = .Queue_HopGet("Filter.Type", 0.0, Nothing)
            Dim HiFreq = .Queue_HopGet("Filter.HiFreq", 1000.0, Nothing)
            Dim LoFreq = .Queue_HopGet("Filter.LoFreq", 1000.0, Nothing)
            .Release()
            Select Case CInt(T.Response)
              Case 0
                Return Nothing
              Case 1  'Low Pass 4th Order Butterworth
                Return Filter.ButterworthLowPass(Frequency.InHz(LoFreq.Response))
              Case 2  'High pass 4th Order Butterworth
                Return Filter.ButterworthHighPass(Frequency.InHz(HiFreq.Response))
              Case 3  'Band pass 4th order butterworth
                ' Type 3 rebuilds a high-pass at HiFreq and a low-pass at LoFreq, matching what
                ' LoadMultipleFiltersIntoMainBank writes for that type.
                Return New FilterBank({Filter.ButterworthHighPass(Frequency.InHz(HiFreq.Response)),
                                       Filter.ButterworthLowPass(Frequency.InHz(LoFreq.Response))})
              Case 4  '2nd order bandpass
                Return Filter.BandPass(Frequency.InHz(LoFreq.Response))
              Case 5  '2nd order notch
                Return Filter.Notch(Frequency.InHz(LoFreq.Response))
              Case 6  'Dual notch
                Return New FilterBank({Filter.Notch(Frequency.InHz(LoFreq.Response)), Filter.Notch(Frequency.InHz(HiFreq.Response))})
              Case 7 'Special DTMF Row Notch Filter
                Return Filter.DTMFRow()
              Case 8 'Special DTMF Column Notch Filter
                Return Filter.DTMFColumn()
              Case 9
                Return Filter.CMessage()
              Case 10
                Return Filter.AWeighting()
              Case 11
                Return Filter.O41Psophometric()
              Case Else
                Return Nothing
            End Select
          End With
        End Get
        Set(value As IFilter)
          ' Nothing clears the bank. A FilterBank goes to the multi-filter loader and any other
          ' filter to the single-filter loader, which throws for unsupported kinds.
          If value Is Nothing Then
            _App.HopSet("Filter.Type") = 0
          Else
            Dim FB As FilterBank = TryCast(value, FilterBank)
            If FB IsNot Nothing Then
              LoadMultipleFiltersIntoMainBank(FB)
            Else
              LoadSingleFilterIntoMainBank(value)
            End If
          End If
        End Set
      End Property

      ''' <summary>
      ''' Maps a bank onto the single main filter. Zero members clear it and one member is loaded as
      ''' a single filter. Two notches become type 6, the first at LoFreq and the second at HiFreq.
      ''' A 4th-order Butterworth low-pass plus high-pass, in either order, become type 3. Anything
      ''' else, including three or more members, throws.
      ''' </summary>
      Private Sub LoadMultipleFiltersIntoMainBank(Bank As FilterBank)
        If Bank.Filters.Count <= 0 Then
          _App.HopSet("Filter.Type") = 0
          Exit Sub
        End If

        Select Case Bank.Filters.Count
          Case 0
            _App.HopSet("Filter.Type") = 0
            Exit Sub
          Case 1
            LoadSingleFilterIntoMainBank(Bank.Filters(0))
            Exit Sub
          Case 2
            Dim AllNotch As Boolean = True
            For Each F In Bank.Filters
              If Not TypeOf F Is NotchFilter Then
                AllNotch = False
                Exit For
              End If
            Next

            If AllNotch Then
              Dim NF1 As NotchFilter, NF2 As NotchFilter
              Select Case Bank.Filters.Count
                Case 1
                  NF1 = DirectCast(Bank.Filters(0), NotchFilter)
                  With _App
                    .HopSet("Filter.Type", True) = 5
                    .HopSet("Filter.LoFreq", True) = NF1.CenterFrequency.Value
                    .Release()
                  End With
                  Exit Sub
                Case 2
                  NF1 = DirectCast(Bank.Filters(0), NotchFilter)
                  NF2 = DirectCast(Bank.Filters(1), NotchFilter)
                  With _App
                    .HopSet("Filter.Type", True) = 6
                    .HopSet("Filter.LoFreq", True) = NF1.CenterFrequency.Value
                    .HopSet("Filter.HiFreq", True) = NF2.CenterFrequency.Value
                    .Release()
                  End With
                  Exit Sub
              End Select
            End If

            ' Each member must be a 4th-order Butterworth low-pass or high-pass, and each kind may
            ' appear only once. The first member that breaks this ends the scan with LF or HF
            ' unset, so the combination is rejected. Example: {high-pass 300 Hz, low-pass 3400 Hz}
            ' writes type 3, LoFreq 3400 and HiFreq 300, while {low-pass, low-pass} is refused.
            Dim LF As LowPassFilter = Nothing, HF As HighPassFilter = Nothing

            For Each F In Bank.Filters
              Dim LP = TryCast(F, LowPassFilter)
              If LP IsNot Nothing Then
                If LF IsNot Nothing OrElse LP.Classification <> FilterClassification.Butterworth OrElse LP.Order <> 4 Then Exit For
                LF = LP
              Else
                Dim HP = TryCast(F, HighPassFilter)
                If HP IsNot Nothing Then
                  If HF IsNot Nothing OrElse HP.Classification <> FilterClassification.Butterworth OrElse HP.Order <> 4 Then Exit For
                  HF = HP
                Else
                  Exit For
                End If
              End If
            Next

            If HF IsNot Nothing AndAlso LF IsNot Nothing Then
              With _App
                .HopSet("Filter.Type", True) = 3
                .HopSet("Filter.LoFreq", True) = LF.CornerFrequency.Value
                .HopSet("Filter.HiFreq", True) = HF.CornerFrequency.Value
                .Release()
              End With
              Exit Sub
            End If
        End Select

        Throw New NotSupportedException("This device does not support this filter combination. " &
                                        "Presently it supports a combination of 2 notch filters, or forth order butterworth high and low pass filters")
      End Sub

      ''' <summary>
      ''' Tries each filter kind in turn with TryCast and writes its type code, plus one frequency
      ''' where the type needs it. A recognised kind with the wrong order or classification throws
      ''' at once instead of trying later kinds. A weighting filter of an unlisted subtype, and
      ''' every other type, reach the final exception.
      ''' </summary>
      Private Sub LoadSingleFilterIntoMainBank(value As IFilter)
        Dim LP = TryCast(value, LowPassFilter)
        If LP IsNot Nothing Then
          Select Case LP.Classification
            Case FilterClassification.Butterworth
              If LP.Order = 4 Then
                With _App
                  .HopSet("Filter.Type", True) = 1
                  .HopSet("Filter.LoFreq", True) = LP.CornerFrequency.Value
                  .Release()
                End With
                Exit Sub
              End If
          End Select

          Throw New NotSupportedException("Low pass filter " & LP.ToString & " is not supported. " &
                                          "Presently only 4th order Butterworth filters are available.")
        End If

        Dim HP = TryCast(value, HighPassFilter)
        If HP IsNot Nothing Then
          Select Case HP.Classification
            Case FilterClassification.Butterworth
              If HP.Order = 4 Then
                With _App
                  .HopSet("Filter.Type", True) = 2
                  .HopSet("Filter.HiFreq", True) = HP.CornerFrequency.Value
                  .Release()
                End With
                Exit Sub
              End If
          End Select

          Throw New NotSupportedException("High pass filter " & HP.ToString & " is not supported. " &
                                          "Presently only 4th order Butterworth filters are available.")
        End If

        ' A band pass writes its center frequency into LoFreq as type 4.
        Dim BP = TryCast(value, BandPassFilter)
        If BP IsNot Nothing Then
          Select Case BP.Classification
            Case FilterClassification.Butterworth
              If BP.Order = 4 Then
                With _App
                  .HopSet("Filter.Type", True) = 4
                  .HopSet("Filter.LoFreq", True) = BP.CenterFrequency.Value
                  .Release()
                End With
                Exit Sub
              End If
          End Select

          Throw New NotSupportedException("Band pass filter " & BP.ToString & " is not supported. " &
                                          "Presently only 4th order Butterworth filters are available.")
        End If

        Dim NP = TryCast(value, NotchFilter)
        If NP IsNot Nothing Then
          Select Case NP.Classification
            Case FilterClassification.Butterworth
              If NP.Order = 2 Then
                With _App
                  .HopSet("Filter.Type", True) = 5
                  .HopSet("Filter.LoFreq", True) = NP.CenterFrequency.Value
                  .Release()
                End With
                Exit Sub
              End If
          End Select

          Throw New NotSupportedException("Notch filter " & value.ToString & " is not supported. " &
                                          "Presently only 2th order Butterworth filters are available.")
        End If

        ' DTMF row and column filters have no frequency parameter, so only the type code is
        ' written.
        Dim RF = TryCast(value, DTMFRowFilter)
        If RF IsNot Nothing Then
          _App.HopSet("Filter.Type") = 7
          Exit Sub
        End If

        Dim CF = TryCast(value, DTMFColumnFilter)
        If CF IsNot Nothing Then
          _App.HopSet("Filter.Type") = 8
          Exit Sub
        End If

        Dim WF = TryCast(value, WeightingFilter)
        If WF IsNot Nothing Then
          Dim CM = TryCast(value, CMessageFilter)
          If CM IsNot Nothing Then
            _App.HopSet("Filter.Type") = 9
            Exit Sub
          End If

          Dim AW = TryCast(value, AWeightingFilter)
          If AW IsNot Nothing Then
            _App.HopSet("Filter.Type") = 10
            Exit Sub
          End If

          Dim PR = TryCast(value, O41PsosphometricFilter)
          If PR IsNot Nothing Then
            _App.HopSet("Filter.Type") = 11
            Exit Sub
          End If
        End If

        Throw New NotSupportedException("Filter " & value.Name & " is not currently supported by this device")
      End Sub
    End Class

    ''' <summary>
    ''' Caches the latest status readings. Update fills it on each status packet and Synchronize
    ''' seeds it at initialization. Its properties never touch the device; they reflect the last
    ''' packet or synchronization.
    ''' </summary>
    Public Class StatusManager
      Implements IAppSupportObject

      Private _App As AI5620_TE_Simulator

      Private _Level As SignalLevel = SignalLevel.InVrms(0)
      Private _FilteredLevel As SignalLevel = SignalLevel.InVrms(0)
      Private _Freq As Frequency = Frequency.InHz(0)
      Private _LineVoltage As DCVoltage = DCVoltage.InVolts(0)
      Private _LoopCurrent As DCCurrent = DCCurrent.InMilliAmps(0)
      Private _State As Telephone_Line_State = Telephone_Line_State.Disconnected
      Private _IsRingingDetected As Boolean = False,
              _IsVoltageProtectionActive As Boolean = False,
              _IsPowerProtectionActive As Boolean = False,
              _IsTransmitterClipping As Boolean = False,
              _IsReceiverClipping As Boolean = False

      Friend Sub New(App As AI5620_TE_Simulator)
        _App = App
      End Sub

      ''' <summary>
      ''' Called from OnStatusUpdate after the timebase has been advanced from the same packet.
      ''' </summary>
      Friend Sub Update(S As StatusUpdate)
        _Level = S.Measure_Level
        _FilteredLevel = S.Measure_FilteredLevel
        _Freq = S.Measure_Freq
        _LineVoltage = S.Measure_LineVoltage
        _LoopCurrent = S.Measure_LoopCurrent
        _State = S.LineState
        _IsTransmitterClipping = S.IsTransmitterClipping
        _IsReceiverClipping = S.IsReceiverClipping
        _IsRingingDetected = S.IsRingingDetected
      End Sub

      Public ReadOnly Property LineState As Telephone_Line_State
        Get
          Return _State
        End Get
      End Property

      Public ReadOnly Property UnfilteredLevel As SignalLevel
        Get
          Return _Level
        End Get
      End Property

      Public ReadOnly Property FilteredLevel As SignalLevel
        Get
          Return _FilteredLevel
        End Get
      End Property

      Public ReadOnly Property MeterFrequency As Frequency
        Get
          Return _Freq
        End Get
      End Property

      Public ReadOnly Property LineVoltage As DCVoltage
        Get
          Return _LineVoltage
        End Get
      End Property

      Public ReadOnly Property LoopCurrent As DCCurrent
        Get
          Return _LoopCurrent
        End Get
      End Property

      Public ReadOnly Property IsVoltageProtectionActive As Boolean
        Get
          Return _IsVoltageProtectionActive
        End Get
      End Property

      Public ReadOnly Property IsPowerProtectionActive As Boolean
        Get
          Return _IsPowerProtectionActive
        End Get
      End Property

      Public ReadOnly Property IsTransmitterClipping As Boolean
        Get
          Return _IsTransmitterClipping
        End Get
      End Property

      Public ReadOnly Property IsRingingDetected As Boolean
        Get
          Return _IsRingingDetected
        End Get
      End Property

      Public ReadOnly Property IsReceiverClipping As Boolean
        Get
          Return _IsReceiverClipping
        End Get
      End Property

      Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

      End Sub

      Private Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults

      End Sub

      Private Sub Shutdown() Implements IAppSupportObject.Shutdown
      End Sub

      ''' <summary>
      ''' One batched read seeds the cache before status packets start. Raw line state 0 to 3 maps
      ''' to Disconnected, In_Use, Off_Hook and On_Hook, and any other value to Disconnected.
      ''' </summary>
      Private Sub Synchronize() Implements IAppSupportObject.Synchronize
        With _App
          Dim L = .Queue_HopGet("Measure.Level", 0.0, Nothing)
          Dim FL = .Queue_HopGet("Measure.FilteredLevel", 0.0, Nothing)
          Dim F = .Queue_HopGet("Measure.Freq", 0.0, Nothing)
          Dim LV = .Queue_HopGet("Measure.LineVoltage", 0.0, Nothing)
          Dim LC = .Queue_HopGet("Measure.LoopCurrent", 0.0, Nothing)
          Dim LS = .Queue_HopGet("LineState.State", 0.0, Nothing)
          .Release()

          _Level = SignalLevel.InVrms(L.Response)
          _FilteredLevel = SignalLevel.InVrms(FL.Response)
          _Freq = Frequency.InHz(F.Response)
          _LineVoltage = DCVoltage.InVolts(LV.Response)
          _LoopCurrent = DCCurrent.InMilliAmps(LC.Response)
          Select Case CInt(LS.Response)
            Case 0 : _State = Telephone_Line_State.Disconnected
            Case 1 : _State = Telephone_Line_State.In_Use
            Case 2 : _State = Telephone_Line_State.Off_Hook
            Case 3 : _State = Telephone_Line_State.On_Hook
            Case Else : _State = Telephone_Line_State.Disconnected
          End Select

        End With
      End Sub
    End Class

    ''' <summary>
    ''' Owns the script that runs on the device. Initialize launches the main script from the
    ''' embedded resource as process 1 and attaches wrappers to processes 2 (pattern generator) and
    ''' 3 (FSK decoder). The host talks to the script by poking script variables and raising
    ''' interrupt flags; the script answers with colon-separated strings handled in OnAsyncString.
    ''' </summary>
    Friend Class SupportScriptManager
      Inherits SupportScript

      Private _App As AI5620_TE_Simulator
      Private _Notifier As MainProcess = Nothing
      Private _Pattern As PatternGeneratorProcess = Nothing
      Private _FSKDecoder As FSKDecoderProcess = Nothing

      ''' <summary>
      ''' Bit flags shared with the script. Int_StartPattern is raised through the scheduler and
      ''' Int_StopPattern through System.FlagSet.
      ''' </summary>
      Friend Enum InterruptAssignment
        Int_Event = &H1
        Int_Signal = &H2
        Int_StartPattern = &H4
        Int_StopPattern = &H8
        Int_MeTimer = &H100
        Int_Notify = &H200
      End Enum

      ''' <summary>
      ''' Process numbers: the main script is started as process 1, and the wrappers take processes
      ''' 2 and 3 from App.Scripting.
      ''' </summary>
      Friend Enum ProcessAssignment
        MainProcess = 1
        Pattern = 2
        FSK = 3
      End Enum

      Private Class MainProcess
        Inherits SupportScriptProcess
        Public Sub New(SupportingScript As SupportScriptManager, ScriptingProcessor As Scripting.ScriptProcessor)
          MyBase.New(SupportingScript, ScriptingProcessor)
        End Sub

      End Class

      Private Class FSKDecoderProcess
        Inherits SupportScriptProcess
        Public Sub New(SupportingScript As SupportScriptManager, ScriptingProcessor As Scripting.ScriptProcessor)
          MyBase.New(SupportingScript, ScriptingProcessor)
        End Sub

        Private Enum FSKDecoderVariables
          MinMarkTime = 1
          MinCSBytes
          MaxFramingErrors
          MinMessageBytes
        End Enum

        ''' <summary>
        ''' Pokes MinMarkTime and releases at once.
        ''' </summary>
        Friend Sub SetFSKDecoderSettings(MinMarkTime As TimeInterval)
          With _Processor
            .Poke(FSKDecoderVariables.MinMarkTime, True, "MinMarkTime") = MinMarkTime.Value
          End With
          _App.Release()
        End Sub
      End Class

      Private Class PatternGeneratorProcess
        Inherits SupportScriptProcess

        Private _Mask As SignalMask = SignalMask.Noise
        Public Sub New(SupportingScript As SupportScriptManager, ScriptingProcessor As Scripting.ScriptProcessor)
          MyBase.New(SupportingScript, ScriptingProcessor)
        End Sub

        Private Enum LocalVariable
          PatternCycleCount = 1
          PatternCadence
          PatternOnTime1
          PatternOffTime1
          PatternOnTime2
          PatternOffTime2
          PatternOnTime3
          PatternOffTime3
          PatternFinalState
          PatternMask
        End Enum

        ''' <summary>
        ''' Loads the pattern into script variables, then asks the scheduler to raise
        ''' Int_StartPattern at the given count and timer; the single final Release sends all pokes
        ''' and scheduler writes. A plain Cadence runs once and ends inactive, while a
        ''' RepeatingCadence supplies its own count and final state. Example: 400 on, 200 off, 400
        ''' on, 2000 off, repeated 5 times, pokes count 5, cadence 2 and the four times in
        ''' milliseconds.
        ''' </summary>
        Friend Sub StartPattern(Mask As SignalMask, Pattern As ISignalPattern, AtRollOverCount As Integer, AtTimer As Double)
          Dim Cnt As Integer, Cadence As Cadence, IsActiveAfter As Boolean

          With _Processor
            ' A Nothing pattern writes count 0, cadence 0 and an active final state.
            If Pattern IsNot Nothing Then
              Cnt = 1
              IsActiveAfter = False
              Cadence = TryCast(Pattern, Cadence)
              If Cadence Is Nothing Then
                Throw New NotSupportedException("Pattern " & TypeName(Pattern) & " is not supported in this context. Try " & GetType(Cadence).Name & " or " &
                                                GetType(RepeatingCadence).Name)
              Else
                Dim RC = TryCast(Cadence, RepeatingCadence)
                If RC IsNot Nothing Then
                  Cnt = RC.RepeatCount
                  IsActiveAfter = RC.IsActiveAfter
                End If

                ' More than three intervals are refused before any poke is queued; unused interval
                ' slots keep their earlier values.
                If Cadence.IntervalCount > 3 Then Throw New NotSupportedException("This pattern generator only supports up to 3 intervals.")
                .Poke(LocalVariable.PatternCycleCount, True, "Pattern Count") = Cnt
                .Poke(LocalVariable.PatternCadence, True, "Pattern Cadence") = Cadence.IntervalCount
                If Cadence.IntervalCount >= 1 Then
                  .Poke(LocalVariable.PatternOnTime1, True, "Pattern OnTime1") = Cadence.OnTime(0).ValueInMilliseconds
                  .Poke(LocalVariable.PatternOffTime1, True, "Pattern OffTime1") = Cadence.OffTime(0).ValueInMilliseconds
                  If Cadence.IntervalCount >= 2 Then
                    .Poke(LocalVariable.PatternOnTime2, True, "Pattern OnTime2") = Cadence.OnTime(1).ValueInMilliseconds
                    .Poke(LocalVariable.PatternOffTime2, True, "Pattern OffTime2") = Cadence.OffTime(1).ValueInMilliseconds
                    If Cadence.IntervalCount >= 3 Then
                      .Poke(LocalVariable.PatternOnTime3, True, "Pattern OnTime3") = Cadence.OnTime(2).ValueInMilliseconds
                      .Poke(LocalVariable.PatternOffTime3, True, "Pattern OffTime3") = Cadence.OffTime(2).ValueInMilliseconds
                    End If
                  End If
                End If

                .Poke(LocalVariable.PatternFinalState, True, "Pattern final state") = IsActiveAfter

              End If
            Else
              'Default Pattern
              .Poke(LocalVariable.PatternCycleCount, True, "Pattern Count") = 0
              .Poke(LocalVariable.PatternCadence, True, "Pattern Cadence") = 0
              .Poke(LocalVariable.PatternFinalState, True, "Pattern final state") = True
            End If
            .Poke(LocalVariable.PatternMask, True, "PatternMask") = Mask

            With _App
              .HopSet("Scheduler.Action", True) = Scheduler_Action.Raise_Interrupt
              .HopSet("Scheduler.Parameter", True) = InterruptAssignment.Int_StartPattern
              .HopSet("Scheduler.AtCount", True) = AtRollOverCount
              .HopSet("Scheduler.AtTimer", True) = AtTimer
            End With
            ' The mask is also kept locally, as well as being poked into the script.
            _Mask = Mask
          End With

          _App.Release()
        End Sub

        ''' <summary>
        ''' The final state is poked before the stop flag is set, so the script sees the requested
        ''' end state when it handles Int_StopPattern.
        ''' </summary>
        Friend Sub StopPattern(LeaveActive As Boolean)
          _Processor.Poke(LocalVariable.PatternFinalState, True, "Pattern final state") = LeaveActive
          With _App
            .HopSet("System.FlagSet", True) = InterruptAssignment.Int_StopPattern
            .Release()
          End With
        End Sub
      End Class

      ''' <summary>
      ''' Base for the process wrappers, giving each one the application and the manager.
      ''' </summary>
      Protected MustInherit Class SupportScriptProcess
        Inherits SupportScript.SupportProcess
        Protected _App As AI5620_TE_Simulator
        Protected _Manager As SupportScriptManager = Nothing

        Public Sub New(SupportingScript As SupportScriptManager, ScriptingProcessor As Scripting.ScriptProcessor)
          MyBase.New(SupportingScript, ScriptingProcessor)
          _App = SupportingScript._App
          _Manager = SupportingScript
        End Sub

      End Class

      Friend Sub New(App As AI5620_TE_Simulator)
        MyBase.New(App)
        _App = App
      End Sub

      ''' <summary>
      ''' Fails with a critical exception if the main script does not start. The application's
      ''' Initialize calls this before support objects synchronize.
      ''' </summary>
      Friend Overrides Sub Initialize()
        Dim Proc = _App.Scripting.RunScript(ProcessAssignment.MainProcess, My.Resources.ai5620SupportScript)
        If Proc Is Nothing Then Throw New aiDeviceException("Unable to launch support script", ExceptionSeverity.Critical)

        _Notifier = New MainProcess(Me, Proc)

        _Pattern = New PatternGeneratorProcess(Me, _App.Scripting(ProcessAssignment.Pattern))
        _FSKDecoder = New FSKDecoderProcess(Me, _App.Scripting(ProcessAssignment.FSK))
      End Sub

      ''' <summary>
      ''' Stops all scripts; the application's ShutDown calls this first.
      ''' </summary>
      Friend Overrides Sub Shutdown()
        _App.Scripting.StopAllScripts(False)
      End Sub

      Friend Sub StartPattern(Mask As SignalMask, Pattern As ISignalPattern, AtRollOverCount As Integer, AtTimer As Double)
        _Pattern.StartPattern(Mask, Pattern, AtRollOverCount, AtTimer)
      End Sub

      Friend Sub StopPattern(LeaveActive As Boolean)
        _Pattern.StopPattern(LeaveActive)
      End Sub

      ''' <summary>
      ''' Decodes one script message. The first colon-separated token selects the kind: Startup, E
      ''' (event), S (signal ready) or FSK. Numbers are parsed with the invariant culture, so a dot
      ''' decimal point works under any locale. A parse error, a short message or a failing
      ''' notification is caught and reported through OnException as a critical
      ''' CommunicationException, not thrown to the channel.
      ''' </summary>
      Friend Sub OnAsyncString(Contents As String, ByRef TraceName As String)
        Try
          Dim Tokens() As String = Split(Contents, ":")

          If Tokens.Length <= 0 Then Throw New CommunicationException("Not enough tokens within script message", Nothing, ExceptionSeverity.Critical)
          Select Case Tokens(0)
            ' Startup reports the initial line state, stamped with the timebase epoch. Codes 1 to
            ' 3 map to In_Use, Off_Hook and On_Hook, and anything else to Disconnected.
            Case "Startup"
              If Tokens.Length < 2 Then Throw New CommunicationException("Not enough tokens in startup message", Nothing, ExceptionSeverity.Critical)
              'Startup notification
              Dim T = CInt(Double.Parse(Tokens(1), CultureInfo.InvariantCulture))
              Dim S As Telephone_Line_State
              Select Case T
                Case 1 : S = Telephone_Line_State.In_Use
                Case 2 : S = Telephone_Line_State.Off_Hook
                Case 3 : S = Telephone_Line_State.On_Hook
                Case Else : S = Telephone_Line_State.Disconnected
              End Select
              _App.NotificationDelivery(New SignalDetectedNotification(_App, _App.Time.Epoch, New DetectedLineStateChange(_App.Time.Epoch, S)))
              TraceName = "Script startup notification " & CInt(S)

            Case "E"
              ' Events carry a type, a device timer value and an event value. Example:
              ' "E:2:12.5:0" becomes an off-hook notification at the TimeStamp for device timer
              ' 12.5.
              If Tokens.Length < 4 Then Throw New CommunicationException("Not enough tokens within event message", Nothing, ExceptionSeverity.Critical)
              Dim EventType As Double = Double.Parse(Tokens(1), CultureInfo.InvariantCulture)
              Dim TimeStamp As TimeStamp = _App.Time.DeviceTimerToTimeStamp(Double.Parse(Tokens(2), CultureInfo.InvariantCulture))
              Dim EventValue As Double = Double.Parse(Tokens(3), CultureInfo.InvariantCulture)
              Select Case EventType
                Case 0  'Disconnect
                  TraceName = "Disconnect notification " & TimeStamp
                  _App.NotificationDelivery(New SignalDetectedNotification(_App, TimeStamp, New DetectedLineStateChange(TimeStamp,
                                                                                                                        Telephone_Line_State.Disconnected)))
                Case 1  'In-Use
                  TraceName = "In use notification " & TimeStamp
                  _App.NotificationDelivery(New SignalDetectedNotification(_App, TimeStamp, New DetectedLineStateChange(TimeStamp,
                                                                                                                        Telephone_Line_State.In_Use)))
                Case 2  'Off-Hook
                  TraceName = "Off hook notification " & TimeStamp
                  _App.NotificationDelivery(New SignalDetectedNotification(_App, TimeStamp, New DetectedLineStateChange(TimeStamp,
                                                                                                                        Telephone_Line_State.Off_Hook)))
                Case 3  'On-Hook
                  TraceName = "On hook notification " & TimeStamp
                  _App.NotificationDelivery(New SignalDetectedNotification(_App, TimeStamp, New DetectedLineStateChange(TimeStamp,
                                                                                                                        Telephone_Line_State.On_Hook)))
                Case 4
                  'Line Reversal
                  Dim L As Telephone_Line_Polarity = Telephone_Line_Polarity.Normal
                  ' A negative value means reversed polarity; zero or positive means normal.
                  If EventValue < 0 Then L = Telephone_Line_Polarity.Reversed
                  TraceName = "Line Reversal " & CInt(L) & " @ " & TimeStamp
                  _App.NotificationDelivery(New SignalDetectedNotification(_App, TimeStamp, New DetectedLineReversal(TimeStamp, L)))
                ' Types 5 and 6, and any unlisted type, deliver nothing and leave TraceName as it
                ' was passed in.
                Case 5
                Case 6
                ' Codes 100 to 109 are protection events; each sets the action, the persistence
                ' (Fixed, Temporary or Conditional) and the message.
                Case 100  'Pri-Voltage Protection Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Telephone_Interface_Disconnected,
                                                                       ProtectionPersistence.Fixed,
                                                                       "Extremely high line voltages detected on the telephone interface. " &
                                                                       "The telephone interface circuitry has been disconnected."))
                Case 101 'Pri-Current Protection Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Telephone_Interface_Disconnected,
                                                                       ProtectionPersistence.Fixed,
                                                                       "Excessive loop current has been detected in the telephone interface. " &
                                                                       "The telephone interface circuitry has been disconnected."))
                Case 102 'Power 600R TelInt Disconnect Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Telephone_Interface_Disconnected,
                                                                       ProtectionPersistence.Temporary,
                                                                       "Excessive power dissipation has been detected in the 600 Ω fixed termination. " &
                                                                       "The telephone interface circuitry has been temporarily disconnected."))
                Case 103 'Power Off Hook TelInt Disconnect Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Telephone_Interface_Disconnected,
                                                                       ProtectionPersistence.Temporary,
                                                                       "Excessive power dissipation has been detected within the telephone interface while off hook. " &
                                                                       "The telephone interface circuitry has been temporarily disconnected."))
                Case 104 'Power TelInt Disconnect Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Telephone_Interface_Disconnected,
                                                                       ProtectionPersistence.Temporary,
                                                                       "Excessive power dissipation has been detected within the telephone interface. " &
                                                                       "The telephone interface circuitry has been temporarily disconnected."))
                Case 105 'Power Ringing Load Disconnect Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Ringing_Loads_Disconnected,
                                                                       ProtectionPersistence.Conditional,
                                                                       "Excessive RMS voltages have been detected within the ringing load circuitry. " &
                                                                       "The ringing loads have been disconnected from the telephone interface until this high voltage condition is removed."))
                Case 106 'DC Over-Voltage Protection Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Fixed_And_AC_Terminations_Disconnected,
                                                                       ProtectionPersistence.Conditional,
                                                                       "High DC voltages have been detected by the telephone interface. " &
                                                                       "The AC termination and ringing load circuits have been disconnected from the telephone interface until this condition is removed."))
                Case 107 'AC Termination Power Disconnect Activate
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.AC_Terminations_Disconnected,
                                                                       ProtectionPersistence.Temporary,
                                                                       "Excessive power dissipation has detected within the AC termination circuitry. " &
                                                                       "The AC termination circuitry has been temporarily disconnected from the telephone interface."))
                Case 108 'Created by power over-dissipation within TelInt with noload (shorted) condition
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Telephone_Interface_Disconnected,
                                                                       ProtectionPersistence.Fixed,
                                                                       "Excessive power dissipation has been detected within the telephone interface with no loads applied. " &
                                                                       "This may indicate damage to the instrument! The telephone interface circuitry has been disconnected."))
                Case 109 'Short-Circuit Relay Current Protection Activated
                  TraceName = "Protection Notification"
                  _App.NotificationDelivery(New ProtectionNotification(_App, TimeStamp, ProtectiveAction.Telephone_Interface_Disconnected,
                                                                       ProtectionPersistence.Fixed,
                                                                       "Excessive current draw has been detected through the short circuit relay. " &
                                                                       "The telephone interface circuitry has been disconnected."))
                Case 200 'TelInt connected/disconnect action
                  ' For 200 and 201, a non-zero value means disconnected or off hook, and zero
                  ' means the opposite.
                  If EventValue <> 0 Then
                    _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Telephone_Interface_Disconnected))
                    TraceName = "Telephone interface disconnected @" & TimeStamp
                  Else
                    _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Telephone_Interface_Connected))
                    TraceName = "Telephone interface connected @" & TimeStamp
                  End If
                Case 201 'TelInt on-hook/off-hook action
                  If EventValue <> 0 Then
                    _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Telephone_Interface_Went_OffHook))
                    TraceName = "Telephone interface taken off hook @" & TimeStamp
                  Else
                    _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Telephone_Interface_Went_OnHook))
                    TraceName = "Telephone interface placed on hook @" & TimeStamp
                  End If
                Case 202 'Noise generator start action
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Noise_Generator_Started))
                  TraceName = "Noise Generator Started @" & TimeStamp
                Case 203 'Noise generator stop action
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Noise_Generator_Stopped))
                  TraceName = "Noise Generator Stopped @" & TimeStamp
                Case 204 'Pulse dialing started
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Pulse_Dialing_Generator_Started))
                  TraceName = "Pulse Dialing Generator Started @" & TimeStamp
                Case 205 'Pulse dialing completed
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Pulse_Dialing_Generator_Stopped))
                  TraceName = "Pulse Dialing Generator Completed @" & TimeStamp
                Case 206 'MF generator started
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.MF_Generator_Started))
                  TraceName = "MF Generator Started @" & TimeStamp
                Case 207 'MF generator completed
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.MF_Generator_Completed))
                  TraceName = "MF Generator Stopped @" & TimeStamp
                Case 208 'FSK generator started
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.FSK_Generator_Started))
                  TraceName = "FSK Generator Started @" & TimeStamp
                Case 209 'FSK generator finished
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.FSK_Generator_Finished))
                  TraceName = "FSK Generator Stopped @" & TimeStamp
                Case 500 'Pattern generator started
                  _App.NotificationDelivery(New ActionNotification(_App, TimeStamp, ActionType.Pattern_Generator_Started))
                  TraceName = "Pattern Generator Started @" & TimeStamp
                Case 501  'Pattern completed
                  ' A non-zero value becomes the Boolean passed to PatternCompleteNotification.
                  _App.NotificationDelivery(New PatternCompleteNotification(_App, TimeStamp, (EventValue <> 0)))
                  TraceName = "Pattern Generator Completed @" & TimeStamp
                Case Else
              End Select
            Case "S"
              TraceName = "Signal notification:"
              ' Letters are independent, so "S:DR" queues both a DTMF and a ring fetch. The
              ' records are read later on heartbeats, not here.
              If Tokens.Count > 1 Then
                If Tokens(1).Contains("D") Then
                  _App.Fetcher.FetchDTMF()
                  TraceName &= "DTMF "
                End If
                If Tokens(1).Contains("R") Then
                  _App.Fetcher.FetchRing()
                  TraceName &= "RING "
                End If
                If Tokens(1).Contains("C") Then
                  _App.Fetcher.FetchCAS()
                  TraceName &= "CAS "
                End If
                If Tokens(1).Contains("M") Then
                  _App.Fetcher.FetchMeteringPulse()
                  TraceName &= "Metering Pulse "
                End If
              End If

            Case "FSK"
              'Double integrity check
              If Tokens.Length < 6 Then Throw New CommunicationException("Malformed FSK message notification: too few tokens", Nothing, ExceptionSeverity.Critical)
              ' Six tokens are needed: reference number, timer, mark index, message length and
              ' byte count follow the kind.
              Dim ReferenceNumber As Integer = CInt(Double.Parse(Tokens(1), CultureInfo.InvariantCulture))
              Dim Timer As Double = Double.Parse(Tokens(2), CultureInfo.InvariantCulture)
              Dim MarkIndex As Integer = CInt(Double.Parse(Tokens(3), CultureInfo.InvariantCulture))
              Dim MessageLength As Double = Double.Parse(Tokens(4), CultureInfo.InvariantCulture)
              Dim ByteCount As Integer = CInt(Double.Parse(Tokens(5), CultureInfo.InvariantCulture))

              'here you only have the ability to extract the start time of the message. though a changes in the underlying script could
              'possibly give you the exact marks and checksumes
              TraceName = "FSK Message notification [ Ref#=" & ReferenceNumber & " Bytes=" & ByteCount & " MarkIndex=" & MarkIndex & "]"
              _App.Notifier.FSKMessage(ReferenceNumber, Timer, MessageLength, MarkIndex, ByteCount)
          End Select

        Catch ex As Exception
          _App.OnException(New CommunicationException("Error decoding script message", ex, ExceptionSeverity.Critical))
        End Try
      End Sub

    End Class

    ''' <summary>
    ''' Controls the line side: connection, hook state, AC and balance impedance, DC resistances,
    ''' ringer load and fixed termination. Most properties read or write the device on each access.
    ''' The exceptions are the installed complex impedance list, set once during initialization, and
    ''' the pending-disconnect state. Immediate actions return a TimeStamp built from TimerA, read
    ''' in the same batch as the action.
    ''' </summary>
    Public Class TelephoneInterface
      Implements IAppSupportObject
      Implements IFXOTelephoneInterface

      Private _App As AI5620_TE_Simulator
      Private _ComplexImpedances As New ReadOnlyCollection(Of Impedance)(New List(Of Impedance))
      Private _DisconnectState As SchedulableSignalGenerator.SignalGeneratorState = SchedulableSignalGenerator.SignalGeneratorState.Inactive

      Friend Sub New(App As AI5620_TE_Simulator)
        _App = App
      End Sub

      Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands

      End Sub

      ''' <summary>
      ''' The reset connects the interface before putting it on hook. It also sets on-hook
      ''' resistance to the maximum, which the setter stores as 0.
      ''' </summary>
      Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
        ACImpedance = Impedance.Resistive_600
        Balance = Impedance.Resistive_600
        ACTerminationMode = ACTerminationSetting.Connected_OffHook
        ACTerminationBandwidth = TerminationBandwidth.Normal
        HighGainMuteTx = False
        Connect()
        GoOnHook()
        OffHookDCResistance = Resistance.InOhms(150)
        OnHookDCResistance = _App.Capabilities.OnHookDCResistanceMaximum
        FastSettle = False
        RingerLoad = 0
        FixedTermination = FixedTerminationValue.None
      End Sub

      Private Sub Shutdown() Implements IAppSupportObject.Shutdown

      End Sub

      ''' <summary>
      ''' Synchronization writes ACTermDischarge = 1 and reads nothing back.
      ''' </summary>
      Private Sub Synchronize() Implements IAppSupportObject.Synchronize
        With _App
          .HopSet("TelInt.ACTermDischarge", True) = 1
          .Release()
        End With
      End Sub

      ''' <summary>
      ''' Set only from the application's Initialize. Order is significant because list index + 1 is
      ''' the device selector.
      ''' </summary>
      Public Property FixedImpedancesAvailable As ReadOnlyCollection(Of Impedance)
        Get
          Return _ComplexImpedances
        End Get
        Friend Set(value As ReadOnlyCollection(Of Impedance))
          _ComplexImpedances = value
        End Set
      End Property

      Public ReadOnly Property LineState As Telephone_Line_State Implements ITelephoneInterface.LineState
        Get
          Select Case CInt(_App.HopGet("Linestate.State", 0.0))
            Case 0 : Return Telephone_Line_State.Disconnected
            Case 1 : Return Telephone_Line_State.In_Use
            Case 2 : Return Telephone_Line_State.Off_Hook
            Case 3 : Return Telephone_Line_State.On_Hook
            Case Else : Return Telephone_Line_State.Disconnected
          End Select
        End Get
      End Property

      ''' <summary>
      ''' Takes the immediate path only when no time is given and no scheduled disconnect is
      ''' pending. Otherwise it goes through the scheduler, with zero count and timer if AtTime is
      ''' Nothing, and records the disconnect as pending.
      ''' </summary>
      Public Sub Disconnect(AtTime As TimeStamp)
        If AtTime Is Nothing AndAlso _DisconnectState = SchedulableSignalGenerator.SignalGeneratorState.Inactive Then
          Disconnect()
          Exit Sub
        End If

        Dim Count As Integer = 0
        Dim Timer As Double = 0
        If AtTime IsNot Nothing Then _App.Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

        With _App
          .HopSet("Scheduler.Action", True) = Scheduler_Action.Disconnect_TelInt
          .HopSet("Scheduler.AtTimer", True) = Timer
          .HopSet("Scheduler.AtCount", True) = Count
          .Release()
        End With

        _DisconnectState = SchedulableSignalGenerator.SignalGeneratorState.Pending_Transmission
      End Sub

      ''' <summary>
      ''' Reads the prior disconnect state, sets it and reads TimerA in one batch, so the stamp
      ''' comes from after the write. A notification is raised only when the interface was connected
      ''' before, so repeated calls do not duplicate it.
      ''' </summary>
      Public Function Disconnect() As TimeStamp

        With _App
          Dim WasDisconnected = .Queue_HopGet("TelInt.Disconnect", 0.0, Nothing)
          .HopSet("TelInt.Disconnect", True) = 1
          Dim C = .Queue_HopGet("TimerA.Value", 0.0, Nothing)
          .Release()
          Dim Stamp = .Time.DeviceTimerToTimeStamp(C.Response)
          If WasDisconnected.Response = 0 Then
            .NotificationDelivery(New ActionNotification(_App, Stamp, ActionType.Telephone_Interface_Disconnected))
          End If
          Return Stamp
        End With

      End Function

      Public Sub Connect(AtTime As TimeStamp)
        Dim Count As Integer = 0
        Dim Timer As Double = 0
        If AtTime IsNot Nothing Then _App.Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

        With _App
          .HopSet("Scheduler.Action", True) = Scheduler_Action.Connect_Telint
          .HopSet("Scheduler.AtTimer", True) = Timer
          .HopSet("Scheduler.AtCount", True) = Count
          .Release()
        End With
      End Sub

      ''' <summary>
      ''' No notification is raised here, unlike Disconnect.
      ''' </summary>
      Public Function Connect() As TimeStamp

        With _App
          .HopSet("TelInt.Disconnect", True) = 0
          Dim C = .Queue_HopGet("TimerA.Value", 0.0, Nothing)
          .Release()
          Return .Time.DeviceTimerToTimeStamp(C.Response)
        End With

      End Function

      Public Sub GoOffHook(AtTime As TimeStamp)
        Dim Count As Integer = 0
        Dim Timer As Double = 0
        If AtTime IsNot Nothing Then _App.Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

        With _App
          .HopSet("Scheduler.Action", True) = Scheduler_Action.Go_Off_Hook
          .HopSet("Scheduler.AtTimer", True) = Timer
          .HopSet("Scheduler.AtCount", True) = Count
          .Release()
        End With
      End Sub

      ''' <summary>
      ''' The interface members discard the returned TimeStamp.
      ''' </summary>
      Private Sub IFXOTelephoneInterface_GoOffHook() Implements IFXOTelephoneInterface.GoOffHook
        GoOffHook()
      End Sub

      Public Function GoOffHook() As TimeStamp
        With _App
          .HopSet("TelInt.OffHook", True) = 1
          Dim C = .Queue_HopGet("TimerA.Value", 0.0, Nothing)
          .Release()
          Return .Time.DeviceTimerToTimeStamp(C.Response)
        End With
      End Function

      Public Sub GoOnHook(AtTime As TimeStamp)
        Dim Count As Integer = 0
        Dim Timer As Double = 0
        If AtTime IsNot Nothing Then _App.Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)

        With _App
          .HopSet("Scheduler.Action", True) = Scheduler_Action.Go_On_Hook
          .HopSet("Scheduler.AtCount", True) = Count
          .HopSet("Scheduler.AtTimer", True) = Timer
          .Release()
        End With
      End Sub

      Private Sub IFXOTelephoneInterface_GoOnHook() Implements IFXOTelephoneInterface.GoOnHook
        GoOnHook()
      End Sub

      Public Function GoOnHook() As TimeStamp
        With _App
          .HopSet("TelInt.OffHook", True) = 0
          Dim C = .Queue_HopGet("TimerA.Value", 0.0, Nothing)
          .Release()
          Return .Time.DeviceTimerToTimeStamp(C.Response)
        End With
      End Function

      Public Sub Generate(Flash As LineFlash)
        Generate(Flash, Nothing)
      End Sub

      ''' <summary>
      ''' A flash is a single break: Pulse.Break takes the flash duration and the pulse count is 2.
      ''' The count is either scheduled through Scheduler.Parameter or written directly when no time
      ''' is given; Pulse.Make keeps its earlier value.
      ''' </summary>
      Public Sub Generate(Flash As LineFlash, AtTime As TimeStamp)

        Dim Count As Integer = 0
        Dim Timer As Double = 0

        With _App
          .HopSet("Pulse.Break", True) = Flash.Duration.Value
          If AtTime IsNot Nothing Then
            .Time.TimeStampToRollCountAndTimerValue(AtTime, Count, Timer)
            .HopSet("Scheduler.Action", True) = Scheduler_Action.Start_Pulse_Dialing
            .HopSet("Scheduler.Parameter", True) = 2
            .HopSet("Scheduler.AtTimer", True) = Timer
            .HopSet("Scheduler.AtCount", True) = Count
          Else
            .HopSet("Pulse.Count", True) = 2
          End If
          .Release()
        End With
      End Sub

      ''' <summary>
      ''' Any non-zero register value counts as disconnected.
      ''' </summary>
      Public ReadOnly Property IsDisconnected As Boolean
        Get
          Return _App.HopGet("Telint.Disconnect", 0.0) <> 0
        End Get
      End Property

      Public ReadOnly Property IsOffHook As Boolean Implements ITelephoneInterface.IsOffHook
        Get
          Return _App.HopGet("Telint.OffHook", 0.0) <> 0
        End Get
      End Property

      Public Property FastSettle As Boolean
        Get
          Return _App.HopGet("TelInt.FastSettle", 0.0) <> 0
        End Get
        Set(value As Boolean)
          _App.HopSet("TelInt.FastSettle") = value
        End Set
      End Property

      ''' <summary>
      ''' The device code skips 3, so REN values above 2 are stored one higher. Example: REN 3 is
      ''' written as 4 and a stored 4 reads back as 3, while REN 1 and 2 are stored as they are.
      ''' </summary>
      Public Property RingerLoad As Double  'REN
        Get
          Dim R = _App.HopGet("TelInt.RingLoad", 0.0)
          If R > 2 Then R -= 1
          Return R
        End Get
        Set(value As Double)
          With _App

            ' A non-zero load must appear in Capabilities.AvailableRingingLoads, compared exactly,
            ' or NotSupportedException is thrown; 0 is always accepted.
            If value <> 0 Then
              For Each ARL In .Capabilities.AvailableRingingLoads
                If ARL = value Then
                  If value > 2 Then value += 1
                  _App.HopSet("TelInt.RingLoad") = value
                  Exit Property
                End If
              Next
              Throw New NotSupportedException("Ringing load of " & value & " REN is not supported by this device")
            Else
              _App.HopSet("TelInt.RingLoad") = 0
            End If
          End With
        End Set
      End Property

      ''' <summary>
      ''' Selector 0 is resistive and uses the separate ACResistance value. Selectors 1 and 2 return
      ''' the installed list entries, or the built-in TBR-21 and German-ZR when the list is short.
      ''' Any higher selector needs a third installed entry or throws.
      ''' </summary>
      Public Property ACImpedance As Impedance Implements ITelephoneInterface.ACImpedance
        Get
          With _App
            Dim ACImpVal = .Queue_HopGet("Telint.ACResistance", 600.0, Nothing)
            Dim ImpSel = .Queue_HopGet("TelInt.ACImpedance", 0.0, Nothing)
            .Release()

            Select Case CInt(ImpSel.Response)
              Case 0
                Return ResistiveImpedance.InOhms(ACImpVal.Response)
              Case 1
                If _ComplexImpedances.Count >= 1 Then Return _ComplexImpedances(0)
                Return Impedance.TBR_21
              Case 2
                If _ComplexImpedances.Count >= 2 Then Return _ComplexImpedances(1)
                Return Impedance.German_ZR
              Case Else
                If _ComplexImpedances.Count >= 3 Then Return _ComplexImpedances(2)
                Throw New NotSupportedException("Optional impedance not available")
            End Select

          End With
        End Get
        Set(value As Impedance)
          ' Nothing throws NullReferenceException. A resistive value must lie within the
          ' capability limits and is written with selector 0 in one batch. Any other impedance
          ' must equal an installed entry, whose list index plus one becomes the selector;
          ' otherwise NotSupportedException is thrown.
          With _App
            If value Is Nothing Then Throw New NullReferenceException
            Dim R As ResistiveImpedance = TryCast(value, ResistiveImpedance)
            If R IsNot Nothing Then
              If R.Resistance > .Capabilities.ACResistanceMaximum Then Throw New ArgumentToHighException("Resistive AC impedance",
                                                                                                          value, .Capabilities.ACResistanceMaximum)
              If R.Resistance < .Capabilities.ACResistanceMinimum Then Throw New ArgumentToLowException("Resistve AC impedance",
                                                                                                         value, .Capabilities.ACResistanceMinimum)
              .HopSet("Telint.ACResistance", True) = R.Resistance
              .HopSet("TelInt.ACImpedance", True) = 0
              .Release()

            Else
              For Each C In _ComplexImpedances
                If C = value Then
                  .HopSet("TelInt.ACImpedance") = _ComplexImpedances.IndexOf(value) + 1
                  Exit Property
                End If
              Next
              Throw New NotSupportedException("Impedance " & value.Name & " is not installed")
            End If
          End With
        End Set
      End Property

      ''' <summary>
      ''' Mirrors ACImpedance using the BalanceRes and Balance registers, with the same selector
      ''' scheme and the same resistive limits.
      ''' </summary>
      Public Property Balance As Impedance Implements ITelephoneInterface.Balance
        Get
          With _App
            Dim ACImpVal = .Queue_HopGet("Telint.BalanceRes", 600.0, Nothing)
            Dim ImpSel = .Queue_HopGet("TelInt.Balance", 0.0, Nothing)
            .Release()

            Select Case CInt(ImpSel.Response)
              Case 0
                Return ResistiveImpedance.InOhms(ACImpVal.Response)
              Case 1
                If _ComplexImpedances.Count >= 1 Then Return _ComplexImpedances(0)
                Return Impedance.TBR_21
              Case 2
                If _ComplexImpedances.Count >= 2 Then Return _ComplexImpedances(1)
                Return Impedance.German_ZR
              Case Else
                If _ComplexImpedances.Count >= 3 Then Return _ComplexImpedances(2)
                Throw New NotSupportedException("Optional impedance not available")
            End Select
          End With
        End Get
        Set(value As Impedance)
          With _App
            If value Is Nothing Then Throw New NullReferenceException
            Dim R As ResistiveImpedance = TryCast(value, ResistiveImpedance)
            If R IsNot Nothing Then
              If R.Resistance > .Capabilities.ACResistanceMaximum Then Throw New ArgumentToHighException("Resistive balance impedance",
                                                                                                          value, .Capabilities.ACResistanceMaximum)
              If R.Resistance < .Capabilities.ACResistanceMinimum Then Throw New ArgumentToLowException("Resistve balance impedance",
                                                                                                         value, .Capabilities.ACResistanceMinimum)
              .HopSet("Telint.BalanceRes", True) = R.Resistance
              .HopSet("TelInt.Balance", True) = 0
              .Release()

            Else
              For Each C In _ComplexImpedances
                If C = value Then
                  .HopSet("TelInt.Balance") = _ComplexImpedances.IndexOf(value) + 1
                  Exit Property
                End If
              Next
              Throw New NotSupportedException("Impedance " & value.Name & " is not installed")
            End If
          End With
        End Set
      End Property

      ''' <summary>
      ''' Unknown device values read as Disconnected.
      ''' </summary>
      Public Property ACTerminationMode As ACTerminationSetting
        Get
          Dim X = CInt(_App.HopGet("TelInt.AcTermMode", 0.0))
          For Each V As ACTerminationSetting In [Enum].GetValues(GetType(ACTerminationSetting))
            If CInt(V) = X Then Return V
          Next
          Return ACTerminationSetting.Disconnected
        End Get
        Set(value As ACTerminationSetting)
          _App.HopSet("TelInt.AcTermMode") = CDbl(value)
        End Set
      End Property

      ''' <summary>
      ''' Any non-zero device value counts as Wideband; setting an unlisted enum value writes
      ''' nothing.
      ''' </summary>
      Public Property ACTerminationBandwidth As TerminationBandwidth
        Get
          Select Case CInt(_App.HopGet("TelInt.AcTermWideBand", 0.0))
            Case 0 : Return TerminationBandwidth.Normal
            Case Else : Return TerminationBandwidth.Wideband
          End Select
        End Get
        Set(value As TerminationBandwidth)
          Select Case value
            Case TerminationBandwidth.Normal : _App.HopSet("TelInt.AcTermWideBand") = 0
            Case TerminationBandwidth.Wideband : _App.HopSet("TelInt.AcTermWideBand") = 1
          End Select
        End Set
      End Property

      ''' <summary>
      ''' The limits come from Capabilities and are checked before writing.
      ''' </summary>
      Public Property OffHookDCResistance As Resistance
        Get
          Return Resistance.InOhms(_App.HopGet("Telint.OffHkDCRes", 50.0))
        End Get
        Set(value As Resistance)
          With _App
            If value < .Capabilities.OffHookDCResistanceMinimum Then Throw New ArgumentToLowException("Off hook DC resistance", value,
                                                                                                       .Capabilities.OffHookDCResistanceMinimum)
            If value > .Capabilities.OffHookDCResistanceMaximum Then Throw New ArgumentToHighException("Off hook DC resistance", value,
                                                                                                        .Capabilities.OffHookDCResistanceMaximum)
            _App.HopSet("Telint.OffHkDCRes") = value.Value
          End With
        End Set
      End Property

      Public Sub SetMaximumOnHookDCResistance()
        OnHookDCResistance = _App.Capabilities.OnHookDCResistanceMaximum
      End Sub

      ''' <summary>
      ''' A stored 0 means the maximum on-hook resistance; other stored values are kilohms. Setting
      ''' exactly the maximum writes 0 and skips the programmable range check. Any other value must
      ''' lie within the programmable range.
      ''' </summary>
      Public Property OnHookDCResistance As Resistance
        Get
          Dim R As Double = _App.HopGet("Telint.OnHkDCRes", 5000.0)
          If R = 0 Then Return _App.Capabilities.OnHookDCResistanceMaximum
          Return Resistance.InKilohms(R)
        End Get
        Set(value As Resistance)
          With _App
            If value = .Capabilities.OnHookDCResistanceMaximum Then
              _App.HopSet("Telint.OnHkDCRes") = 0
            Else
              If value < .Capabilities.OnHookProgrammableDCResistanceMinimum Then Throw New ArgumentToLowException("On hook DC resistance", value,
                                                                                                           .Capabilities.OnHookProgrammableDCResistanceMinimum)
              If value > .Capabilities.OnHookProgrammableDCResistanceMaximum Then Throw New ArgumentToHighException("On hook DC resistance", value,
                                                                                                           .Capabilities.OnHookProgrammableDCResistanceMaximum)
              _App.HopSet("Telint.OnHkDCRes") = value.ValueInKilohms
            End If
          End With
        End Set
      End Property

      ''' <summary>
      ''' Writes the same flag to receive gain and transmit mute together; the getter reads only
      ''' RXGain.
      ''' </summary>
      Public Property HighGainMuteTx As Boolean
        Get
          Return _App.HopGet("TelInt.RXGain", 0.0) <> 0
        End Get
        Set(value As Boolean)
          With _App
            .HopSet("TelInt.RXGain") = value
            .HopSet("TelInt.TxMute") = value
            .Release()
          End With
        End Set
      End Property

      ''' <summary>
      ''' Stored as 1 for a short circuit and 2 for 600 Ω; any other value reads as None.
      ''' </summary>
      Public Property FixedTermination As FixedTerminationValue
        Get
          Select Case CInt(_App.HopGet("TelInt.Termination", 0.0))
            Case 1
              Return FixedTerminationValue.Short_Circuit
            Case 2
              Return FixedTerminationValue.Resistive_600R
            Case Else
              Return FixedTerminationValue.None
          End Select
        End Get
        Set(value As FixedTerminationValue)
          _App.HopSet("TelInt.Termination") = CDbl(value)
        End Set
      End Property
    End Class

    ''' <summary>
    ''' Listed in the same order as the ACMeterSpeedToSmoothing table, from the smallest coefficient
    ''' to the largest.
    ''' </summary>
    Public Enum ACMeasurementSpeed
      Very_Fast = 0
      Medium = 1
      Slow = 2
      Very_Slow = 3
    End Enum

    ''' <summary>
    ''' ACTerminationMode writes the numeric value directly.
    ''' </summary>
    Public Enum ACTerminationSetting
      Disconnected = 0
      Connected_OffHook = 1
      Connected_OnHook = 2
      Connected = 3
    End Enum

    Public Enum DCMeasurementSpeed
      No_Filtering = 0
      Medium = 1
      Slow = 2
      Very_Slow = 3
    End Enum

    ''' <summary>
    ''' MainFilterPosition writes these as 0, 1 and 2.
    ''' </summary>
    Public Enum FilterPosition
      Before_Meter
      Filtering_Audio_Input
      Filtering_Noise_Generator
    End Enum

    Public Enum FixedTerminationValue
      None = 0
      Short_Circuit = 1
      Resistive_600R = 2
    End Enum

    ''' <summary>
    ''' Value 6 is not defined, so a device reading of 6 maps back to Off in the getters. Values 7
    ''' and 8 are accepted only by AudioOutputSource.
    ''' </summary>
    Public Enum SignalSource
      Off = 0
      TelInt_Receive = 1
      TelInt_Receive_Hybrid = 2
      Audio_Input = 3
      Generator = 4
      TelInt_Transmit = 5
      Main_Filter_Output = 7
      Notched_Signal = 8
    End Enum

    ''' <summary>
    ''' The TelIntTransmitSource getter falls back to Off for unknown values.
    ''' </summary>
    Public Enum TelIntSignalSource
      Off = 0
      Generators = 1
      Audio_Input = 2
      Generators_AudioInput = 3
    End Enum

    Public Enum TerminationBandwidth
      Normal = 0
      Wideband = 1
    End Enum

  End Class

End Namespace
