' Repeats a notification while something is held. Begin records the sender and arguments, notifies
' at once and starts a Windows Forms timer at the initial delay. Each tick notifies again and
' rearms the timer at the repeat interval until Complete disposes it, so 200 and 10 give calls at
' 0, about 200, then about every 10 milliseconds.
Imports System.Windows.Forms

Namespace aiControlsNet
Public Class RepeatNotification

    Private _InitialDelay As Integer = 200
    Private _RepeatDelay As Integer = 10
    Private WithEvents _Timer As Timer
    Private _Sender As Object = Nothing
    Private _Args As EventArgs = Nothing
    Private _NotifyEvent As EventHandler = Nothing


    Public Sub New(ByVal InitialDelay As Integer, ByVal RepeatInterval As Integer, ByVal Notify As EventHandler)
        _InitialDelay = InitialDelay
        _RepeatDelay = RepeatInterval
        _NotifyEvent = Notify
    End Sub


    Private Sub Notify()
        If _NotifyEvent IsNot Nothing Then _NotifyEvent.Invoke(_Sender, _Args)
    End Sub

    Public Sub Complete()
        _Sender = Nothing
        _Args = Nothing
        If _Timer Is Nothing Then Exit Sub
        _Timer.Dispose()
        _Timer = Nothing
    End Sub

    Public Sub Complete(ByVal Sender As Object, ByVal EventArgs As EventArgs)
        Complete()
    End Sub

    Public Sub Begin(ByVal Sender As Object, ByVal EventArgs As EventArgs)
        _Sender = Sender
        _Args = EventArgs
        ' A second Begin while running only replaces the stored sender and arguments.
        If _Timer IsNot Nothing Then Exit Sub
        _Timer = New Timer
        _Timer.Interval = _InitialDelay
        _Timer.Start()
        Notify()
    End Sub

    Private Sub _Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Timer.Tick
        ' The timer is disabled while the handler runs. If the handler called Complete, or this
        ' tick came from a timer since replaced, the check below leaves the timer stopped.
        _Timer.Enabled = False
        Notify()
        If _Timer Is Nothing OrElse _Timer IsNot sender Then Exit Sub
        _Timer.Interval = _RepeatDelay
        _Timer.Enabled = True
    End Sub

End Class

End Namespace
