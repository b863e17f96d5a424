' Abstract base for timestamped system notifications; its string form is only the prefix, for
' subclasses to extend.
Namespace cyneLin
Friend MustInherit Class SystemNotification
    Inherits NotificationWithTime

    Protected Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp)
        MyBase.New(Sender, Time)
    End Sub

    Public Overrides Function ToString() As String
        Return "System Notification:"
    End Function
End Class
End Namespace
