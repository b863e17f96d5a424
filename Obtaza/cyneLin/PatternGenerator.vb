Namespace cyneLin
    ''' <summary>
    ''' Schedules generators to produce any generic multi-tone or
    ''' complex modulated signal
    ''' </summary>
    Public Class PatternGenerator
        Inherits SchedulableSignalGenerator
        Implements INotificationRecipient, IAppSupportObject

        Private _App As HALFirmwareDevice
        Private _SignalApp As ISignalPatternCapableApplication
        ''' <summary>
        ''' Every tone generator found on the application, whether or not another generator holds
        ''' it.
        ''' </summary>
        Private _Tones As New List(Of ToneGenerator)
        Private _AM As AMModulator = Nothing
        ''' <summary>
        ''' True between the Started and Finished notifications. StopPattern uses it to choose
        ''' between asking the firmware to stop and releasing resources locally.
        ''' </summary>
        Private _IsPatternActive As Boolean = False

        ''' <summary>
        ''' List of all reservations held
        ''' </summary>
        Private _Reservations As New List(Of IReservationTicket)

        ''' <summary>
        ''' Tone Generators reserved by this generator
        ''' </summary>
        Private _Reserved As New List(Of ToneGenerator)

        Friend Sub New(ByVal App As HALFirmwareDevice)
            MyBase.New("Pattern Generator")
            _App = App
            _SignalApp = TryCast(App, ISignalPatternCapableApplication)
            If _SignalApp Is Nothing Then Throw New NotSupportedException("Application is not capable of signal pattern generation")

            'Get list of available tones
            For Each Fld As Reflection.FieldInfo In _App.GetType.GetFields(Reflection.BindingFlags.Instance + _
                Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic)
                ' Every ToneGenerator field becomes a candidate for reservation. If several
                ' AMModulator fields exist, the last one read is used.
                Dim Value As Object = Fld.GetValue(_App)
                Dim TG As ToneGenerator = TryCast(Value, ToneGenerator)
                If TG IsNot Nothing Then _Tones.Add(TG)
                Dim AM As AMModulator = TryCast(Value, AMModulator)
                If AM IsNot Nothing Then _AM = AM
            Next
        End Sub

        ''' <overloads>
        ''' Generates a repeating pattern
        ''' </overloads>
        ''' <summary>
        ''' Starts repetitive generation of the specified tone
        ''' </summary>
        ''' <param name="Signal">Signal to be repeated.</param>
        ''' <param name="Pattern">Pattern to repeat the tone.</param>
        ''' <remarks>This method reserves a tone generator if required to generate the tone</remarks>
        Public Sub Generate(ByVal Signal As ISignal, ByVal Pattern As ISignalPattern)
            Generate(Signal, Pattern, Nothing)
        End Sub

        ''' <summary>
        ''' Schedules the generation of the specified signal and pattern at the specified time.
        ''' </summary>
        ''' <param name="Signal">Signal to be repeated.</param>
        ''' <param name="Pattern">Pattern to repeat the signal.</param>
        ''' <param name="AtTime">Time at which to start the repeating pattern</param>
        ''' <remarks>This method reserves tone generators as required to generate the pattern</remarks>
        Public Sub Generate(ByVal Signal As ISignal, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp)
            ' Null is rejected explicitly before dispatching on the signal type.
            If Signal Is Nothing Then Throw New NullReferenceException
            Dim TS As MultiToneSignal = TryCast(Signal, MultiToneSignal)
            If TS IsNot Nothing Then
                Generate(TS, Pattern, AtTime)
                Return
            End If
            Dim AM As AMTone = TryCast(Signal, AMTone)
            If AM IsNot Nothing Then
                Generate(AM, Pattern, AtTime)
                Return
            End If
            Throw New NotSupportedException("Signal " & Signal.ToString & " is not supported by the pattern generator")
        End Sub

        Public Sub Generate(ByVal Signal As MultiToneSignal, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp)
            ' A missing or toneless signal returns without reserving anything, but only after the
            ' start check.
            CheckIfWeCanStartTransmission()
            If Signal Is Nothing Then Return
            If Signal.Tones.Count <= 0 Then Return
            Try
                ' Reserves one free generator per tone. Each is stopped before its tone is loaded
                ' and before the pattern starts.
                Dim Tones() As ToneGenerator = ReserveToneGenerators(Signal.Tones.Count)

                For TC As Integer = 0 To Signal.Tones.Count - 1
                    Tones(TC).StopGenerator(Me, True)
                    Tones(TC).Update(Me, Signal.Tones(TC), False)
                Next

                Generate(Tones, Pattern, AtTime)

            Catch e As Exception
                ' Any failure, not only a conflict, revokes every reservation held, including ones
                ' from earlier calls, and is rethrown as ResourceConflictException.
                ReleaseReservations()
                Throw New ResourceConflictException("Unable to generate " & Signal.Name & " pattern:" & e.Message)
            End Try
        End Sub

        Public Sub Generate(ByVal Signal As MultiToneSignal, ByVal Pattern As ISignalPattern)
            Generate(Signal, Pattern, Nothing)
        End Sub

        ''' <summary>
        ''' Generates the specified AM tone signal pattern and pattern
        ''' </summary>
        Public Sub Generate(ByVal AmSignal As AMTone, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp)
            CheckIfWeCanStartTransmission()
            Try
                If _AM Is Nothing Then Throw New NotSupportedException("This application (" & _App.ToString & ") does not support AM modulation")
                ' The AM modulator is reserved once and reused on later calls while this generator
                ' holds it.
                If _AM.IsReserved Then
                    If Not _AM.IsReservedBy(Me) Then Throw New ResourceConflictException("Cannot generate AM signals: AM generator is reserved by " & _AM.ReservedBy)
                Else
                    _Reservations.Add(_AM.Reserve(Me))
                End If
                _AM.Update(Me, AmSignal, False)
                Generate(_AM.Generators, Pattern, AtTime)
            Catch e As Exception
                ' A failure on this path leaves the reservations in place.
                Throw New ResourceConflictException("Unable to generate " & AmSignal.Name & " pattern:" & e.Message)
            End Try
        End Sub

        Public Sub Generate(ByVal AmSignal As AMTone, ByVal Pattern As ISignalPattern)
            Generate(AmSignal, Pattern, Nothing)
        End Sub

        Private Sub Generate(ByVal Tones() As ToneGenerator, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp)
            CheckIfWeCanStartTransmission()
            'Get active tone Mask
            If Tones Is Nothing Then Return
            If Tones.Length <= 0 Then Return
            ' The firmware takes one mask for all generators, and each generator contributes its
            ' own bits. Example: masks of 1 and 4 give a pattern mask of 5.
            Dim Mask As SignalMask = SignalMask.None
            For Each CurGen As ToneGenerator In Tones
                Mask = Mask Or CurGen.Mask
            Next

            ' Active and the pattern flag are set only by the Started notification, which can arrive
            ' before StartPattern returns.
            _State = SignalGeneratorState.Pending_Transmission
            _SignalApp.StartPattern(Mask, Pattern, AtTime)
        End Sub

        Private Sub Generate(ByVal Tones() As ToneGenerator, ByVal Pattern As ISignalPattern)
            Generate(Tones, Pattern, Nothing)
        End Sub

        ''' <summary>
        ''' Stops any current repetitive pattern.
        ''' </summary>
        Public Sub StopGenerator()
            StopPattern(False)
        End Sub

        ''' <summary>
        ''' Stops any current repetitive pattern.
        ''' </summary>
        ''' <param name="LeaveSignalsActive">Indicates if generating tones should be retained for one pattern cycle</param>
        Public Sub StopPattern(ByVal LeaveSignalsActive As Boolean)
            ' A running or pending pattern is only asked to stop. Its reservations are released when the
            ' Finished notification arrives.
            If _IsPatternActive OrElse _State = SignalGeneratorState.Pending_Transmission Then
                _SignalApp.StopPattern(LeaveSignalsActive)
            Else
                ' Nothing has started and nothing is held, so there is nothing to undo.
                If _Reserved.Count = 0 AndAlso _Reservations.Count = 0 Then Return
                'Release any generators that have been turned off.
                For Each Gen As ToneGenerator In _Reserved
                    ' Generators left on after a pattern that reported IsActiveAfter are stopped
                    ' here before their reservations are revoked.
                    Gen.StopGenerator(Me, True)
                Next
                _App.Release()
                ReleaseReservations()
                _State = SignalGeneratorState.Inactive
            End If
        End Sub

        Private Sub ReleaseReservations()
            ' Revokes the tickets for both the tone generators and the AM modulator. _Reserved is
            ' cleared with them so the two lists stay in step.
            For Each Reservation As IReservationTicket In _Reservations
                Reservation.Revoke()
            Next
            _Reservations.Clear()
            _Reserved.Clear()
        End Sub

        ''' <summary>
        ''' Attempts to reserve the specified number of tone generators
        ''' that are not already reserved
        ''' </summary>
        ''' <param name="Count">Number of generators to reserve.</param>
        ''' <exception cref="ResourceConflictException">Cannot reserve the requested number of generators.</exception>
        Private Function ReserveToneGenerators(ByVal Count As Integer) As ToneGenerator()
            ' All or nothing: either Count generators are reserved or none are.
            If Count <= 0 Then Throw New ArgumentException("Count must be positive")
            Dim NewReservations As New List(Of IReservationTicket)
            Dim NewReserved As New List(Of ToneGenerator)
            'Try to reserve the requested number of generators
            For Each TG As ToneGenerator In _Tones
                ' Generators already reserved, even by this generator, are skipped, so every call
                ' takes fresh generators.
                If TG.IsReserved Then Continue For
                ' TryReserve can still fail. Nothing means move on to the next generator.
                Dim Res As IReservationTicket = TG.TryReserve(Me)
                If Res Is Nothing Then Continue For
                NewReservations.Add(Res)
                NewReserved.Add(TG)
                If NewReserved.Count >= Count Then Exit For
            Next

            'verify the correct number of generators reserved
            If NewReserved.Count < Count Then
                'No, release reservations and get out
                For Each Rez As IReservationTicket In NewReservations
                    Rez.Revoke()
                Next
                Throw New ResourceConflictException("Unable to reserve " & Count & " tone generators, they may be in use by other generators.")
            End If

            'OK. Finally save locally and return
            _Reservations.AddRange(NewReservations.ToArray)
            _Reserved.AddRange(NewReserved.ToArray)
            Return NewReserved.ToArray
        End Function


        Private Sub StartConfigurationSetting() Implements IAppSupportObject.QueueStatusCommands
        End Sub

        Private Sub ResetSignalGeneratorSettings() Implements IAppSupportObject.ResetToDefaults
            ' Stops the pattern and drops every reservation without waiting for a notification.
            _SignalApp.StopPattern(False)
            ReleaseReservations()
        End Sub

        Private Sub Shutdown() Implements IAppSupportObject.Shutdown
            _SignalApp.StopPattern(False)
            ReleaseReservations()
        End Sub

        Private Sub CheckConfiguration() Implements IAppSupportObject.Synchronize
            ' Synchronize only resets the state. Held reservations are kept.
            _State = SignalGeneratorState.Inactive
        End Sub

        Friend Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            Dim ANotification As ActionNotification = TryCast(Notification, ActionNotification)
            If ANotification Is Nothing Then Return

            Select Case ANotification.Action
                Case ActionType.Pattern_Generator_Started
                    _State = SignalGeneratorState.Active
                    _IsPatternActive = True
                Case ActionType.Pattern_Generator_Finished
                    _IsPatternActive = False
                    Dim IsActiveAfter As Boolean = False
                    Dim AppData As PatternCompleteNotification = TryCast(ANotification, PatternCompleteNotification)
                    ' Without completion data the generator is treated as stopped. When signals
                    ' stay on afterwards, the reservations are kept until StopPattern releases
                    ' them.
                    If AppData IsNot Nothing Then IsActiveAfter = AppData.IsActiveAfter
                    If Not IsActiveAfter Then
                        _State = SignalGeneratorState.Inactive
                        ReleaseReservations()
                    End If
            End Select
        End Sub

    End Class

End Namespace
