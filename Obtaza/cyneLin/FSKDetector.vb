' Wraps the device's FSK receiver: the level threshold is a Vrms value read from and written to
' FSK.LevelThreshold, and reset and synchronize both switch FSK.Enable on.
Namespace cyneLin
Public Class FSKDetector
    Implements IAppSupportObject

    Private _App As HALFirmwareDevice

    Friend Sub New(ByVal App As HALFirmwareDevice)
        _App = App
    End Sub

    Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
    End Sub

    Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
        ' Unlike Synchronize, a reset also puts the threshold back to -40 dBV.
        Me.LevelThreshold = SignalLevel.IndBV(-40)
        _App.HopSet("FSK.Enable") = 1
    End Sub

    Friend Sub Synchronize() Implements IAppSupportObject.Synchronize
        With _App
            .HopSet("FSK.Enable") = 1
        End With
    End Sub

    Friend Sub Shutdown() Implements IAppSupportObject.Shutdown
        'Nothing to do here
    End Sub

    'FSK reciever theshold
    Public Property LevelThreshold() As SignalLevel
        Get
            Return SignalLevel.InVrms(_App.HopGet("FSK.LevelThreshold", 0D))
        End Get
        Set(ByVal value As SignalLevel)
            _App.HopSet("FSK.LevelThreshold") = value.ToVrms.Value
        End Set
    End Property

End Class
End Namespace
