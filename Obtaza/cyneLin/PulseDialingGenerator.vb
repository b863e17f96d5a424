Namespace cyneLin
    ''' <summary>
    ''' Pulse dialing signal generator
    ''' </summary>
    Public Class PulseDialingGenerator
        Inherits SchedulableSignalGenerator
        Implements INotificationRecipient, IAppSupportObject

        Private _App As HALFirmwareDevice
        Private _PulseApp As IPulseDialingCapableApplication

        Friend Sub New(ByVal App As HALFirmwareDevice)
            MyBase.New("Pulse Dialing")
            _App = App
            _PulseApp = TryCast(App, IPulseDialingCapableApplication)
            ' Construction fails for applications without pulse dialing, so _PulseApp is never
            ' Nothing afterwards.
            If _PulseApp Is Nothing Then Throw New NotSupportedException("Application is not capable of generating pulse dialing digits")
        End Sub

        ''' <summary>
        ''' Schedules the generation of a digit at the specified time
        ''' </summary>
        ''' <param name="Digit">Digit to generate.</param>
        ''' <param name="AtTime">Time to start generating the digit.</param>
        ''' <remarks>If the AtTime parameter is Nothing, generation begins when the
        ''' Engine queue is next flushed. If the time is specifed, the generation
        ''' is started if and only if the current telephone status is Off-hook (i.e. <paramref name="AtTime"/> is Nothing).
        ''' generation will begin when the specified time is reached. 
        ''' If at that point the telephone interface is on-hook, the generation is not performed;</remarks>
        Public Sub Generate(ByVal Digit As PulseDialingDigit, ByVal AtTime As TimeStamp)
            CheckIfWeCanStartTransmission()
            With Digit
                ' Off-hook is checked only for an immediate start. A scheduled start is passed on
                ' without this check.
                If AtTime Is Nothing AndAlso Not _PulseApp.IsOffHook Then
                    Throw New ResourceConflictException("Cannot start pulse dialing when telephone interface is on hook.")
                End If
                'Configure generator
                ' State becomes Active only when the Started notification arrives, which can be
                ' before the start call returns.
                _State = SignalGeneratorState.Pending_Transmission
                _PulseApp.StartPulseDialing(.AverageMakeInterval, .AverageBreakInterval, .BreakIntervalCount, AtTime)
            End With
        End Sub

        Public Sub Generate(ByVal Digit As PulseDialingDigit)
            Generate(Digit, Nothing)
        End Sub

        Private Sub StartConfigurationSetting() Implements IAppSupportObject.QueueStatusCommands
        End Sub

        Private Sub ResetSignalGeneratorSettings() Implements IAppSupportObject.ResetToDefaults
        End Sub

        Private Sub Shutdown() Implements IAppSupportObject.Shutdown
        End Sub

        Private Sub CheckConfiguration() Implements IAppSupportObject.Synchronize
        End Sub

        Friend Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            Dim ANotification As ActionNotification = TryCast(Notification, ActionNotification)
            If ANotification Is Nothing Then Return
            Select Case ANotification.Action
                Case ActionType.Pulse_Dialing_Generator_Started : _State = SignalGeneratorState.Active
                Case ActionType.Pulse_Dialing_Generator_Stopped : _State = SignalGeneratorState.Inactive
            End Select

        End Sub
    End Class
End Namespace
