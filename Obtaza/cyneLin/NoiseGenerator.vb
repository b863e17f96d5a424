' Drives a noise source on a HAL firmware device and tracks whether it is running. The constructor
' rejects devices that do not implement INoiseGeneratorCapableApplication. Synchronize loads the
' device's noise capabilities and sets the state from the "Noise.Enable" value. Generate checks
' that a transmission may start and that the level is within the device maximum, marks the state
' pending, and asks the device to start. Started and Stopped notifications then move the state to
' Active or Inactive. Synchronize must run before Generate, because CheckLevel reads the
' capabilities that Synchronize stores.
Namespace cyneLin
    ''' <summary>
    ''' Generates a white noise signal. 
    ''' </summary>
    Public Class NoiseGenerator
        Inherits SchedulableSignalGenerator
        Implements INotificationRecipient, IAppSupportObject

        Private _App As HALFirmwareDevice
        Private _NoiseApp As INoiseGeneratorCapableApplication
        ''' <summary>
        ''' Set only by Synchronize; CheckLevel reads its maximum noise level.
        ''' </summary>
        Private _Capabilities As INoiseGeneratorCapabilities

        Friend Sub New(ByVal LinkedTo As HALFirmwareDevice)
            MyBase.New("Noise Generator")
            _App = LinkedTo
            _NoiseApp = TryCast(LinkedTo, INoiseGeneratorCapableApplication)
            If _NoiseApp Is Nothing Then Throw New NotSupportedException("The application " & _App.ToString & " does not support noise generation!")
        End Sub

        Private Sub StartConfigurationSetting() Implements IAppSupportObject.QueueStatusCommands
            'Do Nothing
        End Sub

        ''' <summary>
        ''' Stops the generator and sets all defaults
        ''' </summary>
        Private Sub ResetSignalGeneratorSettings() Implements IAppSupportObject.ResetToDefaults
            ' Sends the stop request even when the generator is idle; no other settings are reset
            ' here.
            StopGenerator()
        End Sub

        Private Sub Shutdown() Implements IAppSupportObject.Shutdown
            'Nothing to do.
        End Sub

        Private Sub CheckConfiguration() Implements IAppSupportObject.Synchronize
            _Capabilities = TryCast(_App.GetCapabilities, INoiseGeneratorCapabilities)
            If _Capabilities Is Nothing Then Throw New NotSupportedException("The application " & _App.ToString & " does not list noise generator capabilities")
            ' A nonzero "Noise.Enable" counts as running. This resets _State from the device,
            ' independent of any notifications.
            If _App.HopGet("Noise.Enable", 0.0) <> 0 Then
                _State = SignalGeneratorState.Active
            Else
                _State = SignalGeneratorState.Inactive
            End If
        End Sub

        Friend Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            Dim ANotification As ActionNotification = TryCast(Notification, ActionNotification)
            If ANotification Is Nothing Then Return
            Select Case ANotification.Action
                Case ActionType.Noise_Generator_Started : _State = SignalGeneratorState.Active
                Case ActionType.Noise_Generator_Stopped : _State = SignalGeneratorState.Inactive
            End Select
        End Sub

        Public Sub Generate(ByVal Level As SignalLevel, ByVal AtTime As TimeStamp)
            CheckIfWeCanStartTransmission()
            ' The level is validated before the state changes, so a rejected level leaves the
            ' state untouched.
            CheckLevel(Level)
            ' Pending first: an immediate start reports itself before StartNoise returns.
            _State = SignalGeneratorState.Pending_Transmission
            _NoiseApp.StartNoise(Level, AtTime)
        End Sub

        Private Sub CheckLevel(ByVal Level As SignalLevel)
            ' Only the upper bound is enforced, and a level equal to the maximum passes. For
            ' example, with a maximum of 1 Vrms, 1 Vrms is accepted and 1.1 Vrms throws.
            If Level > _Capabilities.NoiseLevelMaximum Then Throw New ArgumentToHighException("Noise level", Level, _Capabilities.NoiseLevelMaximum)
        End Sub

        Public Sub Generate(ByVal Level As SignalLevel)
            Generate(Level, Nothing)
        End Sub

        Public Sub StopGenerator(ByVal AtTime As TimeStamp)
            ' No active check is made here. The state changes only when the Stopped notification
            ' arrives.
            _NoiseApp.StopNoise(AtTime)
        End Sub

        ''' <summary>
        ''' Stops the noise generator
        ''' </summary>
        Public Sub StopGenerator()
            StopGenerator(Nothing)
        End Sub

        ''' <summary>
        ''' Gets or Sets the noise level.
        ''' </summary>
        Public Overridable Property Level() As SignalLevel
            Get
                ' The device holds the level in Vrms, and 0.0 is used when no value is read.
                Return SignalLevel.InVrms(_App.HopGet("Noise.Level", 0.0))
            End Get
            Set(ByVal value As SignalLevel)
                _App.HopSet("Noise.Level") = value.ToVrms.Value
            End Set
        End Property

    End Class
End Namespace
