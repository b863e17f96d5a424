' Framework contracts: data sources report pending and completion state, heartbeat recipients get
' an interval and a status-frame flag, notification recipients take deliveries, and timebase
' devices return a Double timer.
Namespace cyneLin

    Friend Interface IDataSource

        ReadOnly Property HasData() As Boolean

        ReadOnly Property Complete() As Boolean

    End Interface

    Friend Interface IHeartbeatRecipient

        Sub HeartBeat(ByVal Interval As Integer, ByVal StatusFrame As Boolean)

    End Interface

    Friend Interface INotificationRecipient

        Sub NotificationDelivery(ByVal Notification As Notification)

    End Interface

    Friend Interface ITimebaseCapableDevice

        Function GetCurrentTimer() As Double

    End Interface

End Namespace
