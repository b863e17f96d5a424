' A scheduler holds IScheduleable sources and hands out the next Communication to send. Each
' source reports a priority, whether it has data, and an optional deadline in milliseconds.
Namespace cyneLin.Channels

    Friend Interface IScheduler

        Sub Add(ByVal DataSource As IScheduleable)

        Sub Remove(ByVal DataSource As IScheduleable)

        Sub Clear()

        Function GetNextScheduled() As Communication

        Function IsAnyDataReady() As Boolean

    End Interface

    Friend Interface IScheduleable
        ReadOnly Property Priority() As Integer
        Function GetNext() As Communication
        ReadOnly Property HasDataToSend() As Boolean
        ReadOnly Property HasTimeDeadline() As Boolean
        ReadOnly Property MillisecondsToDeadline() As Integer
    End Interface

End Namespace
