' Exposes the device's DTMF receiver as typed properties. Each getter and setter reads or writes a
' named device value through the linked HALFirmwareDevice, converting between raw numbers and
' SignalLevel or Frequency. ResetToDefaults and Synchronize both switch detection on, write the
' frequency tolerance and then call Release. Only ResetToDefaults also rewrites the level
' threshold, and QueueStatusCommands and Shutdown do nothing.
Namespace cyneLin
Public Class DTMFDetector
    Implements IAppSupportObject

    Private _App As HALFirmwareDevice
    ''' <summary>
    ''' Written unchanged to DTMF.FreqTol by both ResetToDefaults and Synchronize.
    ''' </summary>
    Private Const DefaultFrequencyTolerance As Double = 1.5

    Friend Sub New(ByVal LinkedTo As HALFirmwareDevice)
        _App = LinkedTo
    End Sub

    Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
        'Nothing to do here since our only DTMF properties come from notifications
    End Sub

    Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
        ' The threshold goes through the LevelThreshold setter, so it reaches the device as Vrms.
        Me.LevelThreshold = SignalLevel.IndBV(-40)
        With _App
            .HopSet("DTMF.Enable") = 1
            .HopSet("DTMF.FreqTol") = DefaultFrequencyTolerance
            .Release()
        End With
    End Sub

    Friend Sub Synchronize() Implements IAppSupportObject.Synchronize
        With _App
            .HopSet("DTMF.Enable") = 1
            .HopSet("DTMF.FreqTol") = DefaultFrequencyTolerance
            .Release()
        End With
    End Sub

    Friend Sub Shutdown() Implements IAppSupportObject.Shutdown
        'Nothing to do here
    End Sub

    'Receiver threshold
    Public Property LevelThreshold() As SignalLevel
        Get
            Return SignalLevel.InVrms(_App.HopGet("DTMF.MinLevel", 0D))
        End Get
        Set(ByVal value As SignalLevel)
            ' The level is written and read back in Vrms, whatever unit the SignalLevel was built
            ' with.
            _App.HopSet("DTMF.MinLevel") = value.ToVrms.Value
        End Set
    End Property

    'Detected signal levels
    Public ReadOnly Property ColumnLevel() As SignalLevel
        Get
            ' Column values come from the low-frequency group and row values from the
            ' high-frequency group.
            Return SignalLevel.InVrms(_App.HopGet("DTMF.LowLevel", 0D))
        End Get
    End Property

    'Detected Signal Frequencies
    Public ReadOnly Property ColumnFrequency() As Frequency
        Get
            Return Frequency.InHz(_App.HopGet("DTMF.LowFreq", 0D))
        End Get
    End Property

    'Detected signal levels
    Public ReadOnly Property RowLevel() As SignalLevel
        Get
            Return SignalLevel.InVrms(_App.HopGet("DTMF.HighLevel", 0D))
        End Get
    End Property

    'Detected Signal Frequencies
    Public ReadOnly Property RowFrequency() As Frequency
        Get
            Return Frequency.InHz(_App.HopGet("DTMF.HighFreq", 0D))
        End Get
    End Property

End Class
End Namespace
