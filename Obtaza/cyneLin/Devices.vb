' Wraps features of a HALFirmwareDevice as support objects that each hold the device and implement
' the IAppSupportObject lifecycle. LineStateDetector takes line-state and signal notifications
' through NotificationDelivery, runs them through three independent detectors, and posts
' pulse-digit, flash and OSI detections back to the device. MeteringPulseDetector and
' EchoGenerator keep no settings locally; each property read or write becomes a firmware parameter
' access, and capability-dependent members need Synchronize to have loaded the capabilities first.
' AMModulator drives a pair of the device's tone generators as one signal and reserves both of
' them for the duration of any generation.
Imports System.Threading
Imports System.Reflection
Namespace cyneLin
  ''' <summary>
  ''' Each detection is posted through the device's NotificationDelivery stamped with the time of
  ''' the edge that opened it (first on-hook, flash start, Disconnected edge), not the edge that
  ''' completed it.
  ''' </summary>
  Public MustInherit Class LineStateDetector
    Implements IAppSupportObject, INotificationRecipient
    Protected _App As HALFirmwareDevice

#Region " Device Synchronization "
    Friend Sub New(ByVal App As HALFirmwareDevice)
      _App = App
    End Sub
    Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
      ' we have no status commands to queue, but because we don't cache 
      ' anything from the hardware, we have no need for refreshing a cache
    End Sub
    Private Sub Shutdown() Implements IAppSupportObject.Shutdown
      'nothing to shut down; we do not deal with events or notifications
    End Sub
    ''' <summary>
    ''' Edges are only collected after _LastPulseEdge has been set, so when it is Nothing the list
    ''' is already empty and skipping the clear changes nothing; _LastPulseEdge itself is kept for
    ''' later seeding.
    ''' </summary>
    Private Sub Synchronize() Implements IAppSupportObject.Synchronize
      If (_LastPulseEdge IsNot Nothing) Then
        'we won't bother trying to set up the pulse dialing digit detection
        _PulseEdges.Clear()
      End If
    End Sub
    ''' <summary>
    ''' Restores the same limits and enables that the field initializers give; _PulseTimeout and
    ''' in-progress state (collected pulse edges, flash and OSI start edges, flash state) are left
    ''' untouched.
    ''' </summary>
    Public Overridable Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
      _BreakIntervalMinimum = TimeInterval.InMilliseconds(55)
      _BreakIntervalMaximum = TimeInterval.InMilliseconds(75)
      _MakeIntervalMinimum = TimeInterval.InMilliseconds(30)
      _MakeIntervalMaximum = TimeInterval.InMilliseconds(45)
      _PulseEnable = True

      _LineFlashDurationMinimum = TimeInterval.InMilliseconds(100)
      _LineFlashDurationMaximum = TimeInterval.InSeconds(1)
      _FlashEnable = True

      _OSIDurationMinimum = TimeInterval.InMilliseconds(100)
      _OSIDurationMaximum = TimeInterval.InSeconds(1)
      _DetectOSI = True

    End Sub
#End Region

#Region " Pulse Digit Detection "
    ''' <summary>
    ''' The OSI window is measured from a Disconnected edge to the next line-state edge of any other
    ''' state.
    ''' </summary>
    Private _OSIDurationMinimum As TimeInterval = TimeInterval.InMilliseconds(100)
    Private _OSIDurationMaximum As TimeInterval = TimeInterval.InSeconds(1)
    Private _DetectOSI As Boolean = True
    Private _FirstOSIEdge As DetectedLineStateChange = Nothing

    Private _LineFlashDurationMinimum As TimeInterval = TimeInterval.InMilliseconds(100)
    Private _LineFlashDurationMaximum As TimeInterval = TimeInterval.InSeconds(1)
    Private _FlashEnable As Boolean = True
    ''' <summary>
    ''' Idle waits for an off-hook or in-use edge; Armed means the next on-hook edge may begin a
    ''' flash.
    ''' </summary>
    Private Enum FlashState
      Idle
      Armed
    End Enum
    Private _FlashState As FlashState = FlashState.Idle
    ''' <summary>
    ''' The off-hook-type state recorded when arming; a flash is reported only when the line returns
    ''' to exactly this state.
    ''' </summary>
    Private _FlashArmedState As Telephone_Line_State
    Private _FirstFlashEdge As DetectedLineStateChange = Nothing
    ''' <summary>
    ''' The break window times on-hook intervals (55 to 75 ms) and the make window times off-hook
    ''' intervals (30 to 45 ms) between successive pulse edges.
    ''' </summary>
    Private _BreakIntervalMinimum As TimeInterval = TimeInterval.InMilliseconds(55)
    Private _BreakIntervalMaximum As TimeInterval = TimeInterval.InMilliseconds(75)
    Private _MakeIntervalMinimum As TimeInterval = TimeInterval.InMilliseconds(30)
    Private _MakeIntervalMaximum As TimeInterval = TimeInterval.InMilliseconds(45)
    ''' <summary>
    ''' A DeviceTimeNotification more than this long after the last collected edge closes the digit;
    ''' it has no property and ResetToDefaults does not reset it.
    ''' </summary>
    Private _PulseTimeout As TimeInterval = TimeInterval.InSeconds(2)
    Private _PulseEnable As Boolean = True
    ''' <summary>
    ''' Alternating edges of the digit in progress, starting with the off-hook edge that preceded
    ''' the first break; trimmed so it never holds more than 22 entries.
    ''' </summary>
    Private _PulseEdges As New List(Of DetectedLineStateChange)
    ''' <summary>
    ''' The most recent line-state edge seen, collected or not; used to spot out-of-order times and
    ''' to seed a new collection.
    ''' </summary>
    Private _LastPulseEdge As DetectedLineStateChange = Nothing

    ''' <summary>
    ''' These four setters reject Nothing and accept any other value; minimum and maximum are
    ''' compared only when an edge is being timed.
    ''' </summary>
    Public Property PulseMakeMinimum() As TimeInterval
      Get
        Return _MakeIntervalMinimum
      End Get
      Set(ByVal value As TimeInterval)
        If value Is Nothing Then Throw New NullReferenceException()
        _MakeIntervalMinimum = value
      End Set
    End Property
    Public Property PulseMakeMaximum() As TimeInterval
      Get
        Return _MakeIntervalMaximum
      End Get
      Set(ByVal value As TimeInterval)
        If value Is Nothing Then Throw New NullReferenceException()
        _MakeIntervalMaximum = value
      End Set
    End Property
    Public Property PulseBreakMinimum() As TimeInterval
      Get
        Return _BreakIntervalMinimum
      End Get
      Set(ByVal value As TimeInterval)
        If value Is Nothing Then Throw New NullReferenceException
        _BreakIntervalMinimum = value
      End Set
    End Property
    Public Property PulseBreakMaximum() As TimeInterval
      Get
        Return _BreakIntervalMaximum
      End Get
      Set(ByVal value As TimeInterval)
        If value Is Nothing Then Throw New NullReferenceException
        _BreakIntervalMaximum = value
      End Set
    End Property
    Public Property DetectPulseDialing() As Boolean
      Get
        Return _PulseEnable
      End Get
      Set(ByVal value As Boolean)
        _PulseEnable = value
      End Set
    End Property
    ''' <summary>
    ''' Classifies the current interval by the parity of the collected edge count: an even count is
    ''' treated as make, an odd count as break.
    ''' </summary>
    Private Function IsMakeInterval() As Boolean
      Return ((_PulseEdges.Count Mod 2) = 0)
    End Function
    Private Function IsBreakInterval() As Boolean
      Return Not (IsMakeInterval())
    End Function
    ''' <summary>
    ''' Chooses through the public properties, by the same parity rule, which pulse limit applies to
    ''' the current interval.
    ''' </summary>
    Private Function MinimumPulseTimingLimit() As TimeInterval
      If (IsMakeInterval) Then
        Return PulseMakeMinimum
      Else
        Return PulseBreakMinimum
      End If
    End Function
    Private Function MaximumPulseTimingLimit() As TimeInterval
      If (IsMakeInterval) Then
        Return PulseMakeMaximum
      Else
        Return PulseBreakMaximum
      End If
    End Function
    ''' <summary>
    ''' A seeded digit ends off-hook with an odd count: three pulses give [off, on, off, on, off,
    ''' on, off] = 7 edges, and dropping the first leaves 6 (three breaks, three makes). The limit
    ''' of 21 therefore allows ten pulses. Even counts (line left on-hook) and single edges are
    ''' discarded, and the list is cleared in every case.
    ''' </summary>
    Private Sub MakeFinalDigitDetermination()
      If ((_PulseEdges.Count > 1) AndAlso _
      (_PulseEdges.Count <= 21) AndAlso _
      (_PulseEdges.Count Mod 2) = 1) Then
        'by this time we have collected the entire digit, (on-hook (break) 
        '(throw away the intial on-hook) & off-hook (make)) + n * (break & make)
        'creating a entire pulse digit
        _PulseEdges.RemoveAt(0)
        ' After RemoveAt, element 0 is the first on-hook edge, so the digit is timed from the
        ' start of its first break.
        _App.NotificationDelivery(New SignalDetectedNotification(_App, _PulseEdges(0).Time, New DetectedPulseDialingDigit(_PulseEdges)))
      End If
      _PulseEdges.Clear()
    End Sub

    ''' <summary>
    ''' Time notifications close a stalled digit; ringing or line reversal abort it; each line-state
    ''' edge is checked for order, alternation and interval length, and is then either collected,
    ''' used to close the digit, ignored, or used to seed a new collection.
    ''' </summary>
    Private Sub NotifyPulseDialingAlgorithm(ByVal Notification As Notification)
      'We need to detect pulse dialing as well as monitor for the timeout that indicates
      'that the pulse dialing has completed (return to self-transitional off-hook state)
      If TypeOf (Notification) Is DeviceTimeNotification Then
        With CType(Notification, DeviceTimeNotification)
          If (_PulseEdges.Count > 0) Then
            ' Compares raw Values, so the device time and _PulseTimeout must share a unit; e.g. an
            ' edge at 10 s and a tick at 12.5 s exceed 2 s and close the digit.
            If ((.Time - _PulseEdges.Item(_PulseEdges.Count - 1).Time).Value > _PulseTimeout.Value) Then
              MakeFinalDigitDetermination()
            End If
          End If
        End With
      ElseIf TypeOf (Notification) Is SignalNotification Then
        With CType(Notification, SignalNotification)
          Select Case .Signal.SignalType
            Case SignalType.LineReversal, SignalType.Ringing
              'if the line reversed then we cannot have a pulse set.
              _PulseEdges.Clear()
            Case Else
              ' Signals that are not line-state changes fall through here without touching the
              ' list or _LastPulseEdge.
              Dim Edge As DetectedLineStateChange = TryCast(.Signal, DetectedLineStateChange)
              If Edge IsNot Nothing Then
                'these are line state changes- either change to off-hook
                'meaning that the break interval is complete: OR - change to on-hook
                'meaning that the make interval is complete.                  

                If (_LastPulseEdge IsNot Nothing) AndAlso _
                (Edge.Time < _LastPulseEdge.Time) Then _PulseEdges.Clear()

                ' An edge whose device time is exactly zero resets collection but still becomes
                ' _LastPulseEdge below.
                If (Edge.Time.DeviceTime = 0.0) Then
                  _PulseEdges.Clear()
                Else
                  If (_PulseEdges.Count > 0) Then

                    ' Edges must alternate, so a valid new edge repeats the state two entries
                    ' back: with [off, on] collected, only an off-hook edge continues the series.
                    If Edge.State <> _PulseEdges(_PulseEdges.Count - 2).State Then
                      _PulseEdges.Clear()
                    Else
                      ' Timed from the last collected edge, not from _LastPulseEdge, so a rejected
                      ' short edge does not move the reference point.
                      Dim Duration As TimeInterval = Edge.Time - _PulseEdges(_PulseEdges.Count - 1).Time

                      Dim MaximumDuration As TimeInterval = Nothing
                      Dim MinimumDuration As TimeInterval = Nothing

                      ' An on-hook edge ends an off-hook (make) interval, and any other state ends
                      ' an on-hook (break) interval; e.g. on-hook at 100 ms then off-hook at 162
                      ' ms gives a 62 ms break, inside 55 to 75 ms, so it is collected.
                      If (Edge.State = Telephone_Line_State.On_Hook) Then
                        MaximumDuration = _MakeIntervalMaximum
                        MinimumDuration = _MakeIntervalMinimum
                      Else
                        MaximumDuration = _BreakIntervalMaximum
                        MinimumDuration = _BreakIntervalMinimum
                      End If

                      ' An interval shorter than the minimum neither joins the digit nor ends it;
                      ' the edge is dropped and the collection continues.
                      If ((Duration <= MaximumDuration) AndAlso _
                      (Duration >= MinimumDuration)) Then
                        'this is  a member of a series of edges that comprise a pulse digit
                        _PulseEdges.Add(Edge)
                        ' Once 22 edges are held the oldest is dropped, keeping the window at the
                        ' latest 21 edges plus the new one.
                        If (_PulseEdges.Count > 22) Then
                          'we are done with pulse collection
                          'so drop the first edge (the previous end of the last digit
                          _PulseEdges.RemoveAt(0)
                        End If

                      ElseIf (Duration.Value > MaximumDuration.Value) Then
                        'the pulse digit has timed out, therefore we need 

                        MakeFinalDigitDetermination()
                      End If
                    End If
                  End If

                  ' Also reached just after a clear or final determination, so the edge that ended
                  ' one series can start the next.
                  If (_PulseEdges.Count <= 0) Then
                    If (Edge.State = Telephone_Line_State.On_Hook) Then
                      'when we are not yet collecting pulses, it is assumed that it means that we 
                      'have yet to see an off-hook, look for the off-hook edge now
                      'If we see it and if the one before it was TL_Line_State.Off_Hook
                      'then we need to start a collection interval by injecting
                      'the last state edge into the collection stream
                      If (_LastPulseEdge IsNot Nothing) AndAlso _
                      ((_LastPulseEdge.State = Telephone_Line_State.Off_Hook) OrElse _
                      (_LastPulseEdge.State = Telephone_Line_State.In_Use)) Then
                        ' Seeds with the earlier off-hook-type edge and this on-hook edge, giving
                        ' two entries so that the first break can be timed when the following
                        ' off-hook edge arrives.
                        _PulseEdges.Add(_LastPulseEdge)
                        _PulseEdges.Add(Edge)
                      End If
                    End If
                  End If
                End If

                ' Updated for every line-state edge, including ones that cleared or were rejected.
                _LastPulseEdge = Edge
              End If
          End Select
        End With
      End If
    End Sub

#End Region

#Region " Flash Detection Algorithm "
    ''' <summary>
    ''' Both flash limit setters reject Nothing; the pair bounds the on-hook time from
    ''' _FirstFlashEdge to the return edge, inclusive at each end.
    ''' </summary>
    Public Property FlashDurationMaximum() As TimeInterval
      Get
        Return _LineFlashDurationMaximum
      End Get
      Set(ByVal value As TimeInterval)
        If value Is Nothing Then Throw New NullReferenceException()
        _LineFlashDurationMaximum = value
      End Set
    End Property
    Public Property FlashDurationMinimum() As TimeInterval
      Get
        Return _LineFlashDurationMinimum
      End Get
      Set(ByVal value As TimeInterval)
        If value Is Nothing Then Throw New NullReferenceException()
        _LineFlashDurationMinimum = value
      End Set
    End Property
    ''' <summary>
    ''' Gates only the posting of DetectedLineFlash; the flash state machine keeps tracking edges
    ''' while this is False.
    ''' </summary>
    Public Property DetectLineFlash() As Boolean
      Get
        Return (_FlashEnable)
      End Get
      Set(ByVal value As Boolean)
        _FlashEnable = value
      End Set
    End Property
    Private Sub ResetFlashDetector()
      _FlashState = FlashState.Idle
      _FirstFlashEdge = Nothing
    End Sub
    ''' <summary>
    ''' Ringing and line reversal reset the detector; otherwise an off-hook-type edge arms it, an
    ''' on-hook edge starts timing, and the return to the armed state ends timing and may post a
    ''' flash.
    ''' </summary>
    Private Sub NotifyFlashAlgorithm(ByVal N As Notification)
      If Not (TypeOf N Is SignalNotification) Then Exit Sub

      Dim SN As SignalNotification = CType(N, SignalNotification)
      Select Case SN.Signal.SignalType
        Case SignalType.LineReversal, SignalType.Ringing
          ResetFlashDetector()
        Case Else
          Dim Edge As DetectedLineStateChange = TryCast(SN.Signal, DetectedLineStateChange)
          If (Edge IsNot Nothing) Then
            'deal with possible flash state (any on-hook)
            Select Case _FlashState
              Case FlashState.Idle
                Select Case Edge.State
                  Case Telephone_Line_State.Off_Hook, Telephone_Line_State.In_Use
                    'off-hook events that do not follow on-hook events do not
                    'constitute a possible line flash state, therfore, only track
                    'off-hook events that are self-transitional
                    _FlashArmedState = Edge.State
                    _FlashState = FlashState.Armed
                  ' An on-hook edge while idle is ignored, so a flash must be preceded by an
                  ' off-hook or in-use edge.
                  Case Telephone_Line_State.On_Hook

                End Select
              Case FlashState.Armed
                If (_FirstFlashEdge Is Nothing) Then
                  If (Edge.State = Telephone_Line_State.On_Hook) Then
                    'start on-hook time
                    _FirstFlashEdge = Edge
                  Else
                    ' A second off-hook-type edge with no on-hook between drops to Idle; the next
                    ' such edge re-arms with its own state.
                    ResetFlashDetector()
                  End If

                Else
                  'the line is transitioning back to the last self-transitioned state
                  'the current state (that is not on-hook)
                  If (Edge.State = _FlashArmedState) AndAlso (_FlashEnable) Then
                    'the line has returned to the state prior to the last on-hook transition
                    'if we have seen the minimum On-Hook (flash) interval, then we have a 
                    'line flash and should notify it.
                    Dim FlashDuration As TimeInterval = Edge.Time - _FirstFlashEdge.Time
                    ' Example: on-hook at 5.00 s and return to the armed state at 5.30 s give 300
                    ' ms, inside the default 100 ms to 1 s, so a DetectedLineFlash is posted
                    ' carrying both edges.
                    If ((FlashDuration >= _LineFlashDurationMinimum) AndAlso _
                    (FlashDuration <= _LineFlashDurationMaximum)) Then
                      'the flash has (prior to this transition) already lasted the minimum interval
                      'we should post notification of the flash event so that it can be 
                      'detected if anyone is looking for it.  

                      'The line flash is indicated by the time of the 
                      'last line state event before the start of the line state change edge that 
                      'triggered the flash state to be armed.

                      _App.NotificationDelivery(New SignalDetectedNotification(_App, _FirstFlashEdge.Time, New DetectedLineFlash(_FirstFlashEdge, Edge)))


                    Else
                      'the flash is still seems to be on-going, but has (prior to this transition)
                      'already lasted longer than the maximum line flash interval.  It could be
                      'a hang-up.  No need to post a line flash signal.
                    End If

                  End If
                  ' Cleared whether or not a flash was posted, so each on-hook period is judged
                  ' once.
                  _FirstFlashEdge = Nothing

                  ' _FlashArmedState is not reassigned here; after a return to a different
                  ' off-hook-type state the detector stays armed for the earlier one.
                  Select Case Edge.State
                    Case Telephone_Line_State.Off_Hook, Telephone_Line_State.In_Use
                      'flashes are possible
                      _FlashState = FlashState.Armed
                    Case Else
                      _FlashState = FlashState.Idle
                  End Select
                End If
            End Select
          End If
      End Select
    End Sub
#End Region

#Region " OSI Detection "
    ''' <summary>
    ''' Gates only the posting of DetectedOSI; start edges are still tracked while this is False.
    ''' </summary>
    Public Property DetectOSI() As Boolean
      Get
        Return _DetectOSI
      End Get
      Set(ByVal value As Boolean)
        _DetectOSI = value
      End Set
    End Property
    Public Property OSIDurationMinimum() As TimeInterval
      Get
        Return _OSIDurationMinimum
      End Get
      Set(ByVal value As TimeInterval)
        If (value Is Nothing) Then Throw New NullReferenceException
        _OSIDurationMinimum = value
      End Set
    End Property
    Public Property OSIDurationMaximum() As TimeInterval
      Get
        Return _OSIDurationMaximum
      End Get
      Set(ByVal value As TimeInterval)
        If (value Is Nothing) Then Throw New NullReferenceException
        _OSIDurationMaximum = value
      End Set
    End Property
    ''' <summary>
    ''' A Disconnected edge starts timing, and the next line-state edge of any other state ends it
    ''' and is checked against the OSI window.
    ''' </summary>
    Private Sub NotifyOSIAlgorithm(ByVal N As Notification)
      Dim SN As SignalNotification = TryCast(N, SignalNotification)
      If SN Is Nothing Then Exit Sub

      Select Case SN.Signal.SignalType
        ' Only ringing discards a pending start edge; a line reversal leaves it in place.
        Case SignalType.Ringing
          _FirstOSIEdge = Nothing
        Case Else
          Dim LSC As DetectedLineStateChange = TryCast(SN.Signal, DetectedLineStateChange)
          If LSC Is Nothing Then Exit Sub

          ' Each Disconnected edge replaces the start, so repeated disconnects are timed from the
          ' latest one.
          If (LSC.State = Telephone_Line_State.Disconnected) Then
            _FirstOSIEdge = LSC
          Else
            If (_FirstOSIEdge Is Nothing) Then Exit Sub
            'a valid edge

            Dim Duration As TimeInterval = LSC.Time - _FirstOSIEdge.Time
            ' Example: Disconnected at 2.0 s, then off-hook at 2.4 s gives 400 ms, inside 100 ms
            ' to 1 s, so a DetectedOSI is posted with the 2.0 s time.
            If (_DetectOSI) AndAlso _
            (Duration >= OSIDurationMinimum) AndAlso _
            (Duration <= OSIDurationMaximum) Then
              'is this an edge to detect OSI (on-hook)?
              _App.NotificationDelivery(New SignalDetectedNotification(_App, _FirstOSIEdge.Time, New DetectedOSI(_FirstOSIEdge, LSC)))
            End If
            ' Cleared whether or not OSI was posted, so one disconnect yields at most one
            ' detection.
            _FirstOSIEdge = Nothing
          End If
      End Select

    End Sub

#End Region

    ''' <summary>
    ''' Every notification reaches all three detectors in this fixed order, and each keeps its own
    ''' state.
    ''' </summary>
    Private Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
      NotifyPulseDialingAlgorithm(Notification)
      NotifyFlashAlgorithm(Notification)
      NotifyOSIAlgorithm(Notification)
    End Sub

  End Class

  ''' <summary>
  ''' Each setting is a firmware parameter read or written on access; nothing is cached, which is
  ''' why QueueStatusCommands does nothing.
  ''' </summary>
  Public Class MeteringPulseDetector
    Implements IAppSupportObject
    Private _app As HALFirmwareDevice

    Friend Sub New(ByVal App As HALFirmwareDevice)
      _app = App
    End Sub
    ''' <summary>
    ''' The setter requires a value above zero and no higher than the capability maximum; the check
    ''' reads _Capabilities, which only Synchronize assigns.
    ''' </summary>
    Public Property FrequencyTollerance() As Double
      Get
        Return _app.HopGet("MeterPulse.FreqTol", 1)
      End Get
      Set(ByVal value As Double)
        If (value <= 0) Then Throw New ArgumentException("Frequency tolerance must be greater than zero")
        If value > _Capabilities.MeteringPulseFrequencyToleranceMaximum Then Throw New ArgumentToHighException("Frequency tolerance", value, _Capabilities.MeteringPulseFrequencyToleranceMaximum)
        _app.HopSet("MeterPulse.FreqTol") = value
      End Set
    End Property
    ''' <summary>
    ''' Stored in the firmware as Vrms; the -35 dBV default set by ResetToDefaults converts to about
    ''' 17.8 mV.
    ''' </summary>
    Public Property LevelThreshold() As SignalLevel
      Get
        Return SignalLevel.InVrms(_app.HopGet("MeterPulse.MinLevel", 0.01))
      End Get
      Set(ByVal value As SignalLevel)
        If (value Is Nothing) Then Throw New ArgumentNullException()
        'Firmware currently allows a range of 0 - 100 mV for 
        'this threshold - this will be revised
        _app.HopSet("MeterPulse.MinLevel") = value.ToVrms.Value
      End Set
    End Property
    Public ReadOnly Property TemplateCount() As Integer
      Get
        Return _Capabilities.MeteringPulseTemplatesMaximum
      End Get
    End Property
    ''' <summary>
    ''' Selects the template slot with a flagged HopSet, queues the value read, and reads the
    ''' response only after Release.
    ''' </summary>
    Default Public Property TemplateFrequency(ByVal Index As Integer) As Frequency
      Get
        If Index < 0 Or Index >= TemplateCount() Then Throw New IndexOutOfRangeException()
        With _app
          .HopSet("MeterPulse.FreqIndex", True) = Index
          Dim R As INumericResponse = .Queue_HopGet("Meterpulse.FreqValue")
          .Release()
          ' A non-positive stored value marks an empty slot and maps to Nothing, matching the
          ' setter, which writes 0 for Nothing.
          If (R.Response <= 0) Then Return Nothing
          Return Frequency.InHz(R.Response)
        End With
      End Get
      Set(ByVal value As Frequency)
        If Index < 0 Or Index >= TemplateCount() Then Throw New IndexOutOfRangeException()
        With _app
          .HopSet("MeterPulse.FreqIndex", True) = Index
          If (value Is Nothing) Then
            .HopSet("MeterPulse.FreqValue", True) = 0
          Else
            ' Non-empty frequencies must lie within the capability minimum and maximum, inclusive.
            If value < _Capabilities.MeteringPulseFrequencyMinimum Then Throw New ArgumentToLowException("Metering pulse template frequency", value, _Capabilities.MeteringPulseFrequencyMinimum)
            If value > _Capabilities.MeteringPulseFrequencyMaximum Then Throw New ArgumentToHighException("Metering pulse template frequency", value, _Capabilities.MeteringPulseFrequencyMaximum)
            .HopSet("MeterPulse.FreqValue", True) = value.Value
          End If
          .Release()
        End With
      End Set
    End Property

    Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
    End Sub
    ''' <summary>
    ''' Slots 0 and 1 get 12 and 16 kHz and any further slots are emptied; this needs Synchronize
    ''' first because TemplateCount and the setters read _Capabilities.
    ''' </summary>
    Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
      LevelThreshold = SignalLevel.IndBV(-35)
      For i As Integer = 0 To TemplateCount - 1
        Select Case i
          Case 0
            TemplateFrequency(i) = Frequency.InkHz(12)
          Case 1
            TemplateFrequency(1) = Frequency.InkHz(16)
          Case Else
            TemplateFrequency(i) = Nothing
        End Select
      Next
      _app.HopSet("MeterPulse.Enable") = True
    End Sub
    ''' <summary>
    ''' Assigned only in Synchronize; stays Nothing until then.
    ''' </summary>
    Private _Capabilities As IMeterPulseDetectorCapabilities
    Private Sub Shutdown() Implements IAppSupportObject.Shutdown
    End Sub
    ''' <summary>
    ''' Fails with NotSupportedException when the device reports no metering-pulse capabilities;
    ''' otherwise it turns detection on.
    ''' </summary>
    Private Sub Synchronize() Implements IAppSupportObject.Synchronize
      _Capabilities = TryCast(_app.GetCapabilities, IMeterPulseDetectorCapabilities)

      If (_Capabilities Is Nothing) Then Throw New NotSupportedException("Application " & _app.ToString & " does not support metering pulse detection")

      _app.HopSet("MeterPulse.Enable") = True

    End Sub

  End Class

  ''' <summary>
  ''' Presents a carrier tone generator and a modulating tone generator as a single reservable
  ''' signal generator; while it runs, it holds reservation tickets on both generators.
  ''' </summary>
  Public Class AMModulator
    Inherits SchedulableSignalGenerator
    Implements IReservableResource
    Implements IAppSupportObject


    Private _App As HALFirmwareDevice
    Private _Carrier As ToneGenerator = Nothing
    Private _Modulator As ToneGenerator = Nothing
    ''' <summary>
    ''' Tickets this object holds on the carrier and modulator generators, kept apart from its own
    ''' _Resource ticket.
    ''' </summary>
    Private _Reservations As New List(Of IReservationTicket)
    Private _Tones As New List(Of ToneGenerator)
    Friend Sub New(ByVal LinkedTo As HALFirmwareDevice)
      MyBase.New("AM Modulator")
      _App = LinkedTo

      ' Scans the device's instance fields by reflection; the first generator found flagged for
      ' each role is used, in whatever order GetFields returns them.
      For Each FI As FieldInfo In _App.GetType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Dim TG As ToneGenerator = TryCast(FI.GetValue(_App), ToneGenerator)
        If Not (TG Is Nothing) Then
          ' Because of ElseIf, a generator flagged for both roles is taken only as the modulator.
          If ((TG.SpecialPurpose And ToneGenerator.SpecialFunction.AM_Modulator) <> ToneGenerator.SpecialFunction.None) Then
            If (_Modulator Is Nothing) Then _Modulator = TG
          ElseIf ((TG.SpecialPurpose And ToneGenerator.SpecialFunction.AM_Carrier) <> ToneGenerator.SpecialFunction.None) Then
            If (_Carrier Is Nothing) Then _Carrier = TG
          End If
        End If
      Next


      If (_Carrier Is Nothing OrElse _Modulator Is Nothing) Then Throw New NotSupportedException("The application " & LinkedTo.ToString & " does not support AM modulation")
      _Tones.Add(_Modulator)
      _Tones.Add(_Carrier)

    End Sub

    ''' <summary>
    ''' Returns a new array, modulator first then carrier, so callers cannot change _Tones.
    ''' </summary>
    Friend ReadOnly Property Generators() As ToneGenerator()
      Get
        Return _Tones.ToArray
      End Get
    End Property

    ''' <summary>
    ''' The public members return quietly while the modulator is reserved; a holder must use the
    ''' Friend overloads that take a requestor.
    ''' </summary>
    Public Sub Update(ByVal Tone As AMTone)
      If IsReserved Then Exit Sub
      _Carrier.Update(Me, Tone, True)
      _Modulator.Update(Me, Tone, True)
      _App.Release()
    End Sub
    ''' <summary>
    ''' Starts both carrier and modulation at 0 degrees.
    ''' </summary>
    Public Sub Generate(ByVal Tone As AMTone)
      Generate(Tone, Phase.InDegrees(0), Phase.InDegrees(0))
    End Sub
    Public Sub Generate(ByVal Tone As AMTone, ByVal StartingCarrierPhase As Phase, ByVal StartingModulationPhase As Phase)
      If IsReserved Then Exit Sub
      Generate(Me, Tone, StartingCarrierPhase, StartingModulationPhase)
    End Sub
    ''' <summary>
    ''' Stops the carrier then the modulator in one Release, and drops the generator tickets; an
    ''' inactive generator is left alone.
    ''' </summary>
    Public Sub StopGenerator()
      If IsReserved Then Exit Sub
      If Me._State = SignalGeneratorState.Inactive Then Exit Sub
      _Carrier.StopGenerator(Me, True)
      _Modulator.StopGenerator(Me, True)
      _App.Release()
      RevokeResourceReservations()
      _State = SignalGeneratorState.Inactive
    End Sub
    ''' <summary>
    ''' With Queue True the commands wait for a later Release by the caller; with False they are
    ''' sent here.
    ''' </summary>
    Friend Sub Update(ByVal Requestor As Object, ByVal Tone As AMTone, ByVal Queue As Boolean)
      CheckReservation(Requestor)
      If Not AreResourcesReserved Then ReserveResources()
      _Carrier.Update(Me, Tone, Queue)
      _Modulator.Update(Me, Tone, Queue)
      If Not Queue Then _App.Release()
    End Sub
    ''' <summary>
    ''' Order matters: reservation checks, then generator reservation, then queued tone settings and
    ''' starts, all sent together by one Release before the state becomes Active.
    ''' </summary>
    Friend Sub Generate(ByVal Requestor As Object, ByVal Tone As AMTone, ByVal StartingCarrierPhase As Phase, ByVal StartingModulationPhase As Phase)
      CheckIfWeCanStartTransmission()
      CheckReservation(Requestor)
      If Not AreResourcesReserved Then ReserveResources()
      Update(Me, Tone, True)
      _Carrier.Generate(Me, StartingCarrierPhase, True)
      _Modulator.Generate(Me, StartingModulationPhase, True)
      _App.Release()
      _State = SignalGeneratorState.Active
    End Sub
    ''' <summary>
    ''' Stops the modulator before the carrier and requires both generator tickets; they are kept
    ''' while a holder still has the modulator reserved.
    ''' </summary>
    Friend Sub StopGenerator(ByVal Requestor As Object)
      If (_State = SignalGeneratorState.Inactive) Then Exit Sub
      CheckReservation(Requestor)
      If Not AreResourcesReserved Then Throw New ResourceConflictException("unable to stop AM modulator: resources are not reserved properly")
      _Modulator.StopGenerator(Me, True)
      _Carrier.StopGenerator(Me, True)
      _App.Release()
      If Not IsReserved Then RevokeResourceReservations()
      _State = SignalGeneratorState.Inactive
    End Sub
    ''' <summary>
    ''' Revoking this resource's ticket calls OnRevoke.
    ''' </summary>
    Private _Resource As New ReservableResource("AM Modulator", AddressOf OnRevoke)
    Public ReadOnly Property IsReserved() As Boolean Implements IReservableResource.IsReserved
      Get
        Return _Resource.IsReserved
      End Get
    End Property
    ''' <summary>
    ''' If reserving either tone generator fails, every generator ticket taken so far and the AM
    ''' modulator's own ticket are revoked before the exception is rethrown.
    ''' </summary>
    Friend Function Reserve(ByVal OnBehalfOf As Object) As IReservationTicket
      Dim Result As IReservationTicket = Nothing
      Try
        Result = _Resource.Reserve(OnBehalfOf)
        If Not AreResourcesReserved() Then ReserveResources()
        Return Result
      Catch ex As Exception
        RevokeResourceReservations()
        If Result IsNot Nothing Then Result.Revoke()
        Throw ex
      End Try
    End Function
    ''' <summary>
    ''' These private interface members forward to the Friend methods of the same name.
    ''' </summary>
    Private Function _Reserve(ByVal OnBehalfOf As Object) As IReservationTicket Implements IReservableResource.Reserve
      Return Reserve(OnBehalfOf)
    End Function
    Private ReadOnly Property ResourceName() As String
      Get
        Return (_Resource.ResourceName)
      End Get
    End Property
    Private Sub CheckReservation(ByVal Requestor As Object)
      ' As ToneGenerator: a reserved modulator accepts calls only from its holder, an unreserved
      ' one only from itself.
      If Requestor Is Nothing Then Throw New System.NullReferenceException
      If IsReserved Then
        If Not _Resource.IsReservedBy(Requestor) Then Throw New ResourceConflictException(Requestor.ToString & " cannot modify " & ResourceName & " because it is reserved by " & _Resource.ReservedBy)
      ElseIf Not Requestor Is Me Then
        Throw New ResourceConflictException(ResourceName & " cannot be manipulated by " & Requestor.ToString)
      End If
    End Sub
    Friend Function TryReserve(ByVal OnBehalfOf As Object) As IReservationTicket
      Return _Resource.TryReserve(OnBehalfOf)
    End Function
    Private Function _TryReserve(ByVal OnBehalfOf As Object) As IReservationTicket Implements IReservableResource.TryReserve
      Return TryReserve(OnBehalfOf)
    End Function
    ''' <summary>
    ''' While Active the generator tickets are kept so a running tone is not cut off; in any other
    ''' state they are released.
    ''' </summary>
    Private Sub OnRevoke()
      Select Case _State
        Case SignalGeneratorState.Active
        Case Else
          RevokeResourceReservations()
      End Select
    End Sub
    ''' <summary>
    ''' Revokes every ticket and empties the list, so a second call with nothing held does nothing.
    ''' </summary>
    Private Sub RevokeResourceReservations()
      For Each IRT As IReservationTicket In _Reservations
        IRT.Revoke()
      Next
      _Reservations.Clear()
    End Sub
    ''' <summary>
    ''' True only when both generators exist and each reports this object as its holder.
    ''' </summary>
    Private ReadOnly Property AreResourcesReserved() As Boolean
      Get
        If _Carrier Is Nothing OrElse Not _Carrier.IsReservedBy(Me) OrElse _
        _Modulator Is Nothing OrElse Not _Modulator.IsReservedBy(Me) Then
          Return False
        End If
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Reserves the carrier before the modulator, refusing one held by someone else; if either step
    ''' fails, any ticket already taken, such as the carrier's, is revoked before rethrowing.
    ''' </summary>
    Private Sub ReserveResources()
      Try
        If (_Carrier Is Nothing OrElse _Modulator Is Nothing) Then Throw New NotSupportedException("The application " & _App.ToString & " is not capable of AM modulation")

        If (_Carrier.IsReserved AndAlso Not _Carrier.IsReservedBy(Me)) Then Throw New ResourceConflictException("Cannot reserve AM carrier tone generator: Already reserved by " & _Carrier.ReservedBy)
        _Reservations.Add(_Carrier.Reserve(Me))
        If (_Modulator.IsReserved AndAlso Not _Modulator.IsReservedBy(Me)) Then Throw New ResourceConflictException("Cannot reserve AM modulator tone generator: Already reserved by " & _Modulator.ReservedBy)
        _Reservations.Add(_Modulator.Reserve(Me))
      Catch ex As Exception
        RevokeResourceReservations()
        Throw ex
      End Try
    End Sub
    Friend Function IsReservedBy(ByVal Obj As Object) As Boolean
      Return _Resource.IsReservedBy(Obj)
    End Function
    Private Function _IsReservedBy(ByVal Obj As Object) As Boolean Implements IReservableResource.IsReservedBy
      Return IsReservedBy(Obj)
    End Function
    Public ReadOnly Property ReservedBy() As String Implements IReservableResource.ReservedBy
      Get
        Return _Resource.ReservedBy
      End Get
    End Property
    Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
      'nothing needed here -  there are no queriable properties
      'for the AM modulator -- however, we still are obliged to 
      'support this interface
    End Sub
    ''' <summary>
    ''' Drops generator tickets and marks the state Inactive without sending any stop command to the
    ''' generators.
    ''' </summary>
    Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
      RevokeResourceReservations()
      _State = SignalGeneratorState.Inactive
    End Sub
    Private Sub Shutdown() Implements IAppSupportObject.Shutdown
      'no notification-delivering events
      'or timers in AM Modulator -- this
      'might change in the future.
      'no shutdown needed for now
    End Sub
    Private Sub Synchronize() Implements IAppSupportObject.Synchronize
      'nothing to synchronize with the hardware
      'our state is synonamous - if neither tone has a reservation
    End Sub

  End Class

  ''' <summary>
  ''' Holds an echo tap's delay and gain, set once in the constructor; neither value is checked for
  ''' Nothing.
  ''' </summary>
  Public Class Echo
    Private _Delay As TimeInterval
    Private _Gain As UnitlessQuantity
    Public Sub New(ByVal Delay As TimeInterval, ByVal Gain As UnitlessQuantity)
      _Delay = Delay
      _Gain = Gain
    End Sub
    Public ReadOnly Property Delay() As TimeInterval
      Get
        Return _Delay
      End Get
    End Property
    Public ReadOnly Property Gain() As UnitlessQuantity
      Get
        Return _Gain
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Programs echo taps and the echo enable flag through firmware parameters; TapCount and the tap
  ''' accessors need Synchronize to have loaded _Capabilities.
  ''' </summary>
  Public Class EchoGenerator
    Inherits SchedulableSignalGenerator
    Implements IAppSupportObject

    Private _App As HALFirmwareDevice

    Friend Sub New(ByVal LinkedTo As HALFirmwareDevice)
      MyBase.New("Echo generator")
      _App = LinkedTo
    End Sub

    ''' <summary>
    ''' Disables the echo, then writes zero gain to every tap through an empty Update.
    ''' </summary>
    Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
      'stop the echo generator
      StopGenerator()
      'remove all existing echos
      Update(New Echo() {})
    End Sub

    Friend Sub Shutdown()
      'nothing to reset (no events or timers owned - 
      'other than accessing the SignalGeneratorNotification event
      'no external instances are permitted to access
    End Sub
    Private Sub _Shutdown() Implements IAppSupportObject.Shutdown
      Shutdown()
    End Sub
    Private _Capabilities As IEchoCapabilities 'device capabilities object
    ''' <summary>
    ''' Fails with NotSupportedException when echo capabilities are missing, then sets the state
    ''' from the firmware's Echo.Enable flag so it matches the hardware.
    ''' </summary>
    Friend Sub Synchronize()
      _Capabilities = TryCast(_App.GetCapabilities, IEchoCapabilities)

      If (_Capabilities Is Nothing) Then Throw New NotSupportedException("Application " & _App.ToString & " does not support echo generation")
      If _App.HopGet("Echo.Enable", 0) <> 0 Then
        _State = SignalGeneratorState.Active
      Else
        _State = SignalGeneratorState.Inactive
      End If
    End Sub
    Private Sub _Synchronize() Implements IAppSupportObject.Synchronize
      Synchronize()
    End Sub
    Friend Sub QueueStatusCommands()
    End Sub
    Private Sub _QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
      QueueStatusCommands()
    End Sub
    Public ReadOnly Property TapCount() As Integer
      Get
        Return (_Capabilities.EchoTapsMaximum)
      End Get
    End Property
    ''' <summary>
    ''' Firmware taps are numbered from 1, so TapIndex 0 selects Echo.index 1; delay is read in
    ''' milliseconds and gain as an absolute ratio.
    ''' </summary>
    Public Function GetEcho(ByVal TapIndex As Integer) As Echo
      If TapIndex < 0 Or TapIndex >= TapCount Then Throw New IndexOutOfRangeException()
      With _App
        .HopSet("Echo.index", True) = TapIndex + 1
        Dim DelayReq As INumericResponse = .Queue_HopGet("Echo.Delay")
        Dim GainReq As INumericResponse = .Queue_HopGet("Echo.Gain")
        .Release()
        Return New Echo(TimeInterval.InMilliseconds(DelayReq.Response), UnitlessQuantity.InAbsolute(GainReq.Response))
      End With
    End Function
    ''' <summary>
    ''' A Nothing tap writes only zero gain, leaving its old delay in the firmware; each call is
    ''' sent with its own Release.
    ''' </summary>
    Public Sub SetEcho(ByVal TapIndex As Integer, ByVal Tap As Echo)
      If TapIndex < 0 Or TapIndex >= TapCount Then Throw New IndexOutOfRangeException()
      With _App
        .HopSet("Echo.index", True) = TapIndex + 1

        If (Tap IsNot Nothing) Then
          .HopSet("Echo.Delay", True) = Tap.Delay.ValueInMilliseconds
          .HopSet("Echo.Gain", True) = Tap.Gain.ToAbsolute.Value
        Else
          'if the supplied Tap is null, then
          'we blank the current node (will be overwritten eventually)
          .HopSet("Echo.Gain", True) = 0
        End If
        .Release()
      End With

    End Sub
    ''' <summary>
    ''' Writes given echoes to the first taps and blanks the rest; e.g. with four taps and two
    ''' echoes, taps 0 and 1 are set and 2 and 3 get zero gain. An empty array blanks all taps.
    ''' </summary>
    Public Sub Update(ByVal Echos As Echo())
      If (Echos Is Nothing) Then Throw New NullReferenceException()
      If (Echos.Length > TapCount) Then Throw New NotSupportedException("This echo generator cannot only support up to " & TapCount & " echos, not the " & Echos.Count & " requested")
      For i As Integer = 0 To TapCount - 1
        If i < Echos.Length Then SetEcho(i, Echos(i)) Else SetEcho(i, Nothing)
      Next
    End Sub

    ''' <summary>
    ''' Generate and StopGenerator write the enable flag without the queue flag and then update the
    ''' state to match.
    ''' </summary>
    Public Sub Generate()
      _App.HopSet("Echo.Enable") = 1
      _State = SignalGeneratorState.Active
    End Sub
    Public Sub StopGenerator()
      _App.HopSet("Echo.Enable") = 0
      _State = SignalGeneratorState.Inactive
    End Sub
  End Class

End Namespace
