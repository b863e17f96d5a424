' Lets a caller block until a matching notification arrives or a timeout passes. Each Until call
' builds a WaitState, registers it in a shared list under a lock, and polls it.
' NotificationDelivery, the INotificationRecipient entry point, offers each incoming notification
' to every registered wait under the same lock, and each wait keeps the latest notification that
' passes its checks. When the poll ends the wait is removed, and Until returns the captured
' notification, or Nothing on timeout.
Namespace cyneLin

Public Class WaitUntilManager
    Implements INotificationRecipient

    Private _App As HALFirmwareDevice
    ''' <summary>
    ''' Guards _WaitFor. Registration, removal and delivery all take it, so the list is never
    ''' changed while it is being enumerated.
    ''' </summary>
    Private _Lock As New Object

    Private _WaitFor As New List(Of WaitState)

    Friend Sub New(ByVal App As HALFirmwareDevice)
        _App = App
    End Sub

    Private Function Wait(ByVal X As WaitState) As Notification
        SyncLock _Lock
            ' Registering before polling means a notification delivered between this point and the
            ' start of the poll is still captured.
            _WaitFor.Add(X)
        End SyncLock
        Dim N As Notification = X.Wait
        SyncLock _Lock
            ' Removal after the wait keeps the list to active waits; a result arriving after the
            ' poll ended is discarded.
            _WaitFor.Remove(X)
        End SyncLock
        Return N
    End Function

    Private Sub NotificationDelivery(ByVal Notification As Obtaza.cyneLin.Notification) Implements INotificationRecipient.NotificationDelivery
        SyncLock _Lock
            For Each W As WaitState In _WaitFor
                ' Caller-supplied filters run here while the lock is held, so a slow filter delays
                ' registration and removal for every other wait.
                W.NotificationDelivery(Notification)
            Next
        End SyncLock
    End Sub

    Public Function Until(ByVal Filter As NotificationFilterDelegate, ByVal OrTimeout As TimeInterval) As Notification
        ' Generic form: any notification type, accepted when Filter returns True; a Nothing filter
        ' accepts any notification.
        Return Wait(New WaitState(Filter, OrTimeout))
    End Function

    Public Function Until(ByVal Action As ActionType, ByVal OrTimeout As TimeInterval) As TimeStamp
        ' Returns the time on the matching action notification, or Nothing on timeout.
        Dim N As ActionNotification = TryCast(Wait(New SpecificWaitState(GetType(ActionNotification), Action, OrTimeout)), ActionNotification)
        If N Is Nothing Then Return Nothing
        Return N.Time
    End Function

    Public Function Until(ByVal LineState As Telephone_Line_State, ByVal OrTimeout As TimeInterval) As DetectedLineStateChange
        ' Waits for a signal notification whose signal is a line-state change with this state,
        ' then returns Nothing unless the notification and its signal are the detected subtypes.
        Dim N As SignalDetectedNotification = TryCast(Wait(New SpecificWaitState(GetType(SignalNotification), LineState, OrTimeout)), SignalDetectedNotification)
        If N Is Nothing Then Return Nothing
        Return TryCast(N.Signal, DetectedLineStateChange)
    End Function

    Public Function Until(ByVal Signal As SignalType, ByVal OrTimeout As TimeInterval) As ISignal
        ' Matches on the signal's SignalType and returns the signal itself.
        Dim N As SignalNotification = TryCast(Wait(New SpecificWaitState(GetType(SignalNotification), Signal, OrTimeout)), SignalNotification)
        If N Is Nothing Then Return Nothing
        Return N.Signal
    End Function

    Private Class WaitState
        Implements INotificationRecipient

        Private _sw As New Stopwatch

        Protected _Timeout As TimeInterval

        Private _Type As Type
        Protected _Filter As NotificationFilterDelegate = Nothing
        Protected _Result As Notification

        Public Sub New(ByVal NotificationType As Type, ByVal Filter As NotificationFilterDelegate, ByVal Timeout As TimeInterval)
            _Timeout = Timeout
            _Filter = Filter
        End Sub

        Public Sub New(ByVal Filter As NotificationFilterDelegate, ByVal Timeout As TimeInterval)
            _Timeout = Timeout
            _Filter = Filter
        End Sub

        Public Function Wait() As Notification
            _sw.Start()
            ' Polls every 5 ms, and the timeout counts from the start of the poll, not from
            ' registration. A Nothing timeout skips the loop, so the call returns at once with any
            ' result already captured.
            While _Result Is Nothing AndAlso (_Timeout IsNot Nothing AndAlso _sw.ElapsedMilliseconds < _Timeout.ValueInMilliseconds)
                Threading.Thread.Sleep(5)
            End While
            Return _Result
        End Function

        Friend Overridable Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            If Notification Is Nothing Then Return
            ' When a type is set, exact matches and subclasses pass, and other notification types
            ' are ignored.
            If _Type IsNot Nothing Then
                Dim T As Type = Notification.GetType
                If Not Object.Equals(T, _Type) AndAlso Not T.IsSubclassOf(_Type) Then Return
            End If
            If _Filter IsNot Nothing AndAlso Not _Filter(Notification) Then Return
            ' A later matching notification overwrites an earlier one until the poll reads the
            ' field.
            _Result = Notification
        End Sub
    End Class

    Private Class SpecificWaitState
        Inherits WaitState

        Private _Specifier As Object

        Public Sub New(ByVal NotificationType As Type, ByVal Specifier As Object, ByVal Timeout As TimeInterval)
            ' The filter cannot be passed to the base constructor, because an instance method
            ' cannot be referenced before MyBase.New completes, so it is assigned afterwards.
            MyBase.New(NotificationType, Nothing, Timeout)

            _Filter = New NotificationFilterDelegate(AddressOf Filter)
            _Specifier = Specifier
        End Sub

        Private Function Filter(ByVal Notification As Notification) As Boolean
            ' A Nothing specifier accepts every notification.
            If _Specifier Is Nothing Then Return True
            Dim T As Type
            Dim AN As ActionNotification = TryCast(Notification, ActionNotification)
            If AN IsNot Nothing Then
                T = GetType(ActionType)
                ' For an action notification to match, the specifier must itself be an ActionType.
                If Not Object.Equals(T, _Specifier.GetType) Then Return False
                Return AN.Action = CType(_Specifier, ActionType)
            End If

            ' Notifications that are neither action nor signal notifications fall through to the
            ' end of the function and return the default False.
            Dim SN As SignalNotification = TryCast(Notification, SignalNotification)
            If SN IsNot Nothing Then
                T = GetType(SignalType)
                ' A signal notification matches either by signal type or, when the specifier is a
                ' line state, by the state of a LineStateChange signal; any other specifier type
                ' rejects it.
                If Not Object.Equals(T, _Specifier.GetType) Then
                    T = GetType(Telephone_Line_State)
                    If Not Object.Equals(T, _Specifier.GetType) Then Return False
                    Dim DLSC As LineStateChange = TryCast(SN.Signal, LineStateChange)
                    If DLSC Is Nothing Then Return False
                    Return DLSC.State = CType(_Specifier, Telephone_Line_State)
                End If
                If SN.Signal Is Nothing Then Return False
                Return SN.Signal.SignalType = CType(_Specifier, SignalType)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Returns True to accept a notification.
    ''' </summary>
    Public Delegate Function NotificationFilterDelegate(ByVal Notification As Notification) As Boolean
End Class

End Namespace
