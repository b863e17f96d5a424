' Drives a device's ringing generator by reading and writing "Ring." hop values through the owning
' HALFirmwareDevice, and tracks in the inherited _State whether ringing is inactive, pending or
' active. Synchronize loads the capability limits that every Check method reads, along with the
' current enable state, so it has to run before any validated write. Generate validates the
' request, programs the signal through Update, and then either starts a pattern on the
' ringing-capable application or enables steady ringing directly. Pattern progress comes back
' through NotificationDelivery, which moves _State and passes the events on to the device as
' ringing events.
Option Strict On
Option Explicit On
Namespace cyneLin

    Public Class RingingGenerator
        Inherits SchedulableSignalGenerator
        Implements IAppSupportObject, INotificationRecipient

        Private _App As HALFirmwareDevice
        ''' <summary>
        ''' This refers to the same object as _App; the constructor refuses any device that does not
        ''' also implement IRingingCapableApplication.
        ''' </summary>
        Private _RingApp As IRingingCapableApplication
        ''' <summary>
        ''' Only Synchronize assigns this field, and CheckFrequency, CheckLevel and CheckDC
        ''' dereference it, so a validated write made before Synchronize fails with a
        ''' NullReferenceException.
        ''' </summary>
        Private _Capabilities As IRingGeneratorCapabilities
        '
        Friend Sub New(ByVal App As HALFirmwareDevice)
            MyBase.New("Ringing Generator")
            _App = App
            _RingApp = TryCast(_App, IRingingCapableApplication)
            If _RingApp Is Nothing Then
                Throw New System.NotSupportedException("This application does not support ringing")
            End If
        End Sub
        '
        Protected Overridable Sub Synchronize() Implements IAppSupportObject.Synchronize
            With _App
                _Capabilities = TryCast(_App.GetCapabilities(), IRingGeneratorCapabilities)
                If _Capabilities Is Nothing Then
                    Throw New System.NotSupportedException("This application does not list ringing generator capabilities")
                End If
                ' The read is queued and Release is called before its Response is examined; any
                ' nonzero value counts as ringing on.
                Dim IsOn = .Queue_HopGet("Ring.Enable", 0.0, Nothing)
                .Release()
                If IsOn.Response <> 0 Then
                    _State = SignalGeneratorState.Active
                Else
                    _State = SignalGeneratorState.Inactive
                End If
            End With
        End Sub
        '
        Protected Overridable Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
        End Sub
        '
        Public Overridable Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
            StopGenerator()
            ' The defaults of 60 Vrms, 22 Hz, 48 V DC and sinusoidal go through Update's range
            ' checks, so a device whose capabilities exclude them throws here after ringing has
            ' already been stopped.
            Update(SignalLevel.InVrms(60), Frequency.InHz(22), DCVoltage.InVolts(48), Waveshape.Sinusoiodal)
        End Sub
        '
        Protected Overridable Sub Shutdown() Implements IAppSupportObject.Shutdown
            StopGenerator()
        End Sub
        '
        Private _IsPatternActive As Boolean = False
        '
        Private Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            Dim ANotification = TryCast(Notification, ActionNotification)
            If ANotification Is Nothing Then
                Exit Sub
            End If
            ' Pattern generator events are acted on only while _IsPatternActive is True; that flag
            ' stays True after Pattern_Generator_Finished, and only the steady-ringing path of
            ' Generate sets it back to False.
            If _IsPatternActive Then
                Select Case ANotification.Action
                    Case ActionType.Pattern_Generator_Started
                        _State = SignalGeneratorState.Active
                        _App.NotificationDelivery(New ActionNotification(_App, ANotification.Time, ActionType.Ringing_Pattern_Started))
                    Case ActionType.Pattern_Generator_Finished
                        _State = SignalGeneratorState.Inactive
                        _App.NotificationDelivery(New ActionNotification(_App, ANotification.Time, ActionType.Ringing_Pattern_Stopped))
                End Select
            End If
        End Sub
        '
        Private Sub CheckFrequency(ByVal value As Frequency)
            ' Both limits are inclusive, so a frequency exactly equal to the maximum or the
            ' minimum passes.
            If value > _Capabilities.RingFrequencyMaximum Then
                Throw New ArgumentToHighException("Ring generator frequency ", value, _Capabilities.RingFrequencyMaximum)
            End If
            If value < _Capabilities.RingFrequencyMinimum Then
                Throw New ArgumentToLowException("Ring generator frequency", value, _Capabilities.RingFrequencyMinimum)
            End If
        End Sub
        '
        Private Sub CheckLevel(ByVal value As SignalLevel)
            ' The capabilities give no minimum level; the lower bound is zero Vrms, so 0 Vrms
            ' passes and anything above RingLevelMaximum throws.
            If value > _Capabilities.RingLevelMaximum Then
                Throw New ArgumentToHighException("Ring generator level ", value, _Capabilities.RingLevelMaximum)
            End If
            If value.ToVrms.Value < 0 Then
                Throw New System.ArgumentException(" Ring generator level  must be non-negative")
            End If
        End Sub
        '
        Private Sub CheckDC(ByVal value As DCVoltage)
            If value > _Capabilities.RingDCMaximum Then
                Throw New ArgumentToHighException("Ring generator DC bias ", value, _Capabilities.RingDCMaximum)
            End If
            If value < _Capabilities.RingDCMinimum Then
                Throw New ArgumentToLowException("Ring generator DC bias ", value, _Capabilities.RingDCMinimum)
            End If
        End Sub
        '
        Public Property Level() As SignalLevel
            Get
                Return SignalLevel.InVrms(_App.HopGet("Ring.Level", 0.0))
            End Get
            Set(ByVal value As SignalLevel)
                CheckLevel(value)
                ' Property setters write immediately without the queue flag, unlike Update, which
                ' queues several writes and sends them with a single Release.
                _App.HopSet("Ring.Level") = value.ToVrms.Value
            End Set
        End Property
        '
        Public Property DC() As DCVoltage
            Get
                Return DCVoltage.InVolts(_App.HopGet("Ring.DCLevel", 0.0))
            End Get
            Set(ByVal value As DCVoltage)
                CheckDC(value)
                _App.HopSet("Ring.DCLevel") = value.Value
            End Set
        End Property
        '
        Public Property Freq() As Frequency
            Get
                Return Frequency.InHz(_App.HopGet("Ring.Freq", 10.0))
            End Get
            Set(ByVal value As Frequency)
                CheckFrequency(value)
                _App.HopSet("Ring.Freq") = value.Value
            End Set
        End Property
        '
        Public Property Shape() As Waveshape
            Get
                ' Codes 0 to 2 are the built-in shapes and 3 is written for a custom shape; any
                ' code outside 0 to 2 returns the application's loaded custom waveshape, or a
                ' placeholder named Unknown waveshape when none is available.
                Select Case CType(_App.HopGet("Ring.Waveshape", 0.0), Integer)
                    Case 0
                        Return Waveshape.Sinusoiodal
                    Case 1
                        Return Waveshape.Triangular
                    Case 2
                        Return Waveshape.Square
                    Case Else
                        Dim CustomWaveshapeCapableApp = TryCast(_App, ICustomWaveshapeCapableApplication)
                        If TypeOf CustomWaveshapeCapableApp Is ICustomWaveshapeCapableApplication Then
                            Dim LoadedWaveshape As CustomWaveShape = CustomWaveshapeCapableApp.GetLoadedCustomWaveshape
                            If Not LoadedWaveshape Is Nothing Then
                                Return LoadedWaveshape
                            End If
                        End If
                        Return CustomWaveShape.Create("Unknown waveshape")
                End Select
            End Get
            Set(ByVal value As Waveshape)
                If value Is Nothing Then
                    Throw New System.NullReferenceException
                End If
                ' Is compares references, so only the shared Waveshape instances map to codes 0 to
                ' 2; any other object must be a CustomWaveShape or the setter throws.
                If value Is Waveshape.Sinusoiodal Then
                    _App.HopSet("Ring.Waveshape") = 0
                ElseIf value Is Waveshape.Triangular Then
                    _App.HopSet("Ring.Waveshape") = 1
                ElseIf value Is Waveshape.Square Then
                    _App.HopSet("Ring.Waveshape") = 2
                Else
                    Dim Custom = TryCast(value, CustomWaveShape)
                    If Custom Is Nothing Then
                        Throw New System.NotSupportedException("Cannot load unsupported waveshape " & value.ToString)
                    End If
                    Dim CustomWaveshapeCapableApp = TryCast(_App, ICustomWaveshapeCapableApplication)
                    If CustomWaveshapeCapableApp Is Nothing Then
                        Throw New System.NotSupportedException("This device is not yet capable of supporting custom waveshapes.")
                    End If
                    ' The shape is loaded before code 3 is written, so if loading throws, the
                    ' stored waveshape code stays unchanged.
                    CustomWaveshapeCapableApp.LoadCustomWaveshape(Custom)
                    _App.HopSet("Ring.Waveshape") = 3
                End If
            End Set
        End Property
        '
        Public Sub Update(ByVal Level As SignalLevel, ByVal Freq As Frequency, ByVal DC As DCVoltage, ByVal Shape As Waveshape)
            ' All three values are checked before anything is queued, so a bad argument leaves the
            ' device untouched; the shape is not checked, and an unsupported shape or an
            ' application without custom support leaves the stored waveshape code as it was
            ' instead of throwing.
            CheckLevel(Level)
            CheckFrequency(Freq)
            CheckDC(DC)
            With _App
                .HopSet("Ring.Level", True) = Level.ToVrms.Value
                .HopSet("Ring.DCLevel", True) = DC.Value
                .HopSet("Ring.Freq", True) = Freq.Value
                If Shape Is Waveshape.Sinusoiodal Then
                    .HopSet("Ring.Waveshape", True) = 0
                ElseIf Shape Is Waveshape.Triangular Then
                    .HopSet("Ring.Waveshape", True) = 1
                ElseIf Shape Is Waveshape.Square Then
                    .HopSet("Ring.Waveshape", True) = 2
                Else
                    Dim Custom = TryCast(Shape, CustomWaveShape)
                    If Not Custom Is Nothing Then
                        Dim Generic = TryCast(_App, ICustomWaveshapeCapableApplication)
                        If Not Generic Is Nothing Then
                            Generic.LoadCustomWaveshape(Custom)
                            .HopSet("Ring.Waveshape", True) = 3
                        End If
                    End If
                End If
                ' One Release sends all of the writes queued above together.
                .Release()
            End With
        End Sub
        '
        Public Sub Update(ByVal Signal As Ringing)
            With Signal
                Update(.Level, .Frequency, .DC, .Shape)
            End With
        End Sub
        '
        Public Sub Generate(ByVal Ring As Ringing, ByVal Pattern As ISignalPattern)
            Generate(Ring, Pattern, Nothing, Phase.InDegrees(0))
        End Sub
        '
        Public Sub Generate(ByVal Ring As Ringing, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp, ByVal StartingPhase As Phase)
            If _RingApp Is Nothing Then
                Throw New System.NotSupportedException("This application does not yet support ringing")
            End If
            ' The order matters: the hook and state checks come first, then conflicting functions
            ' are disabled and the signal is programmed, and only after that does ringing start.
            If _RingApp.IsOffHook Then
                Throw New ResourceConflictException("Cannot start ringing when the telephone interface is off hook")
            End If
            CheckIfWeCanStartTransmission()
            _RingApp.DisableThatWhichConflictsWithRinging()
            Update(Ring)
            ' With a pattern, _State stays Pending_Transmission until NotificationDelivery sees
            ' Pattern_Generator_Started; StartingPhase is handed over as a Double through CDbl.
            If Not Pattern Is Nothing Then
                _IsPatternActive = True
                ' The state stays pending until the pattern generator reports that it started;
                ' it is set first, as that report can arrive before the start call returns.
                _State = SignalGeneratorState.Pending_Transmission
                _RingApp.StartRingingPattern(CDbl(StartingPhase), Pattern, AtTime)
            Else
                With _App
                    ' Steady ringing expects no notification, so enable and phase are queued and
                    ' released together, and the state becomes Active at once.
                    .HopSet("Ring.Enable", True) = True
                    .HopSet("Ring.Phase", True) = StartingPhase.ValueInDegrees
                    .Release()
                End With
                _IsPatternActive = False
                _State = SignalGeneratorState.Active
            End If
        End Sub
        '
        Public Sub Generate(ByVal Ring As RingingBurst)
            ' The cast makes the call resolve to the overload taking an AtTime rather than another
            ' two-argument Generate.
            Generate(Ring, CType(Nothing, TimeStamp))
        End Sub
        '
        Public Sub Generate(ByVal Ring As RingingBurst, ByVal AtTime As TimeStamp)
            ' A burst becomes a one-interval Cadence, because the Cadence constructor pairs its
            ' single odd duration with a zero-millisecond off time.
            Generate(Ring, New Cadence("Single burst", Ring.Duration), AtTime, Phase.InDegrees(0))
        End Sub
        '
        Public Sub Generate(ByVal Ring As Ringing, ByVal StartingPhase As Phase)
            ' A Nothing pattern selects the steady-ringing branch of the main Generate.
            Generate(Ring, Nothing, Nothing, StartingPhase)
        End Sub
        '
        Public Sub Generate(ByVal Ring As Ringing)
            Generate(Ring, Phase.InDegrees(0))
        End Sub
        '
        Public Sub StopGenerator()
            ' For a pattern, the application is asked to stop and _State is left for the
            ' Pattern_Generator_Finished notification to change; steady ringing is switched off by
            ' an immediate Ring.Enable write and marked Inactive here.
            If _IsPatternActive AndAlso Not _RingApp Is Nothing Then
                _RingApp.StopRingingPattern()
            Else
                _App.HopSet("Ring.Enable") = False
                _State = SignalGeneratorState.Inactive
            End If
        End Sub
    End Class
End Namespace
