' Timestamped notifications that carry a signal. The abstract base stores the signal, one subclass
' reports a signal that has started and the other a completed detection.
Namespace cyneLin
Public MustInherit Class SignalNotification
    Inherits NotificationWithTime

    Protected _Signal As ISignal

    Public ReadOnly Property Signal() As ISignal
        Get
            Return _Signal
        End Get
    End Property

    Friend Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp, ByVal Signal As ISignal)
        MyBase.New(Sender, Time)
        _Signal = Signal
    End Sub

    Public Overrides Function ToString() As String
        Return "Signal Notification:" & Signal.ToString
    End Function
End Class

Public Class SignalStartedNotification
    Inherits SignalNotification

    Friend Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp, ByVal Signal As ISignal)
        MyBase.New(Sender, Time, Signal)
    End Sub

    Public Overrides Function ToString() As String
        ' Only the started form appends its time to the text.
        Return "Signal Started Notification:" & Signal.ToString & " @ " & Time
    End Function
End Class

Public Class SignalDetectedNotification
    Inherits SignalNotification

    ''' <summary>
    ''' Accepting only IDetectedSignal here keeps the cast in the shadowing Signal property from
    ''' failing.
    ''' </summary>
    Friend Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp, ByVal Signal As IDetectedSignal)
        MyBase.New(Sender, Time, Signal)
    End Sub

    Public Overrides Function ToString() As String
        Return "Signal Detected Notification:" & Signal.ToString
    End Function

    ''' <summary>
    ''' Because this property shadows, it is used only through a SignalDetectedNotification
    ''' reference; through a SignalNotification reference the base property returns an ISignal.
    ''' </summary>
    Public Shadows ReadOnly Property Signal() As IDetectedSignal
        Get
            Return CType(_Signal, IDetectedSignal)
        End Get
    End Property

End Class
End Namespace
