Namespace cyneLin
    ''' <summary>
    ''' Implements a signal notification recipient that can be used to record all incoming signals and later
    '''  display or process them
    ''' </summary>
    ''' <remarks>While the logger is enabled, it inserts all incoming signals into the log until the capacity
    ''' is met. Disabling the logger will not clear the log. The logger is a first in first out buffer.</remarks>
    Public Class DetectedSignalList
        Implements INotificationRecipient
        Implements IEnumerable
        Implements IComparer(Of TimeStamp)

        ''' <summary>
        ''' The list is sorted by time stamp through Compare below, so index 0 is always the
        ''' earliest signal.
        ''' </summary>
        Private _Signals As New SortedList(Of TimeStamp, IDetectedSignal)(Me)
        Private _Lock As New Object()
        Private _Enable As Boolean = False
        Private _Capacity As Integer = 100

        Public Sub New(Capacity As Integer)
            ' A capacity of zero or less is rejected, because that log would drop every signal.
            If Capacity <= 0 Then Throw New ArgumentException("Capacity must be positive and non-zero")
            _Capacity = Capacity
        End Sub

        Public Sub New()
            _Capacity = 100
        End Sub

        ''' <summary>
        ''' Receives notifications from the operating system
        ''' </summary>
        ''' <param name="Notification">The notification that was sent</param>
        Private Sub NotificationDelivery(Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            ' Enable is read outside the lock. Signals that arrive while the log is disabled are
            ' ignored, not queued.
            If Not _Enable Then Return
            Dim SignalDetected As SignalDetectedNotification = TryCast(Notification, SignalDetectedNotification)
            If SignalDetected Is Nothing Then Return

            'Add the signal to the list
            SyncLock _Lock
                ' When the log is full, new signals are dropped and existing entries are not
                ' evicted. The log keeps the first signals received until they are extracted or
                ' cleared.
                If _Signals.Count >= _Capacity Then Return  'Enforce the capacity
                _Signals.Add(SignalDetected.Signal.Time, SignalDetected.Signal)
            End SyncLock
        End Sub

        Public Property Enable As Boolean
            Get
                Return _Enable
            End Get
            Set(value As Boolean)
                _Enable = value
            End Set
        End Property

        Public ReadOnly Property Capacity As Integer
            Get
                Return _Capacity
            End Get
        End Property

        ''' <summary>
        ''' Gets the number of signals that are currently logged
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return _Signals.Count
            End Get
        End Property

        ''' <summary>
        ''' Removes all signals from the log
        ''' </summary>
        Public Sub Clear()
            SyncLock _Lock
                _Signals.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Gets the item at the specified index
        ''' </summary>
        Public Function Item(Index As Integer) As IDetectedSignal
            SyncLock _Lock
                ' Indexes follow time order, not arrival order.
                Return _Signals.Values(Index)
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets the first signal detected that is logged 
        ''' (Time-wise order, which matters for many signal processor algorithms)
        ''' </summary>
        Public Function First() As IDetectedSignal
            SyncLock _Lock
                If _Signals.Count <= 0 Then Return Nothing
                Return _Signals.Values(0)
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets the first signal of the specified type that would be detected by the application
        ''' </summary>
        ''' <param name="SignalType">The type of signal to get</param>
        Public Function First(SignalType As Type) As IDetectedSignal
            Dim Index As Integer
            Return First(SignalType, Index)
        End Function

        ''' <summary>
        ''' Gets the first signal of the specified type that would be detected by the application
        ''' </summary>
        ''' <param name="SignalType">The type of signal to get</param>
        ''' <param name="Index">The index of the signal that was discovered</param>
        Public Function First(SignalType As Type, ByRef Index As Integer) As IDetectedSignal
            SyncLock _Lock
                'Walks the list until the first candidate is discovered
                For i = 0 To _Signals.Count - 1
                    Dim Candidate As Type = _Signals.Values(i).GetType
                    ' This matches the exact type or a derived class. IsSubclassOf does not match
                    ' interfaces, so passing an interface type finds nothing.
                    If Equals(SignalType, Candidate) OrElse Candidate.IsSubclassOf(SignalType) Then
                        Index = i
                        Return _Signals.Values(i)
                    End If
                Next

                'Failed to find the appropriate type
                Index = -1
                ' When nothing matches, Index is -1 and Nothing is returned.
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>
        ''' Removes the signal at the specified index and returns it.
        ''' </summary>
        ''' <param name="Index">The index of the signal.</param>
        ''' <remarks>The list is changed such that the filtered item is removed from the list and the next item shifts into
        ''' the place of the former item.</remarks>
        Public Function Extract(Index As Integer) As IDetectedSignal
            SyncLock _Lock
                Dim L = _Signals
                ' An index out of range returns Nothing instead of throwing.
                If Index < 0 OrElse Index >= L.Count Then Return Nothing

                Dim ReturnItem As IDetectedSignal
                ReturnItem = L.Values(Index)
                L.RemoveAt(Index)
                Return ReturnItem
            End SyncLock
        End Function

        ''' <summary>
        ''' Extracts all of the remaining signals and returns them in a list
        ''' </summary>
        Public Function Extract() As IDetectedSignal()
            SyncLock _Lock
                Dim L = _Signals
                If L.Count <= 0 Then Return New IDetectedSignal() {}

                ' Values are copied to an array before Clear, so the returned signals stay
                ' available after the clear.
                Dim ReturnItems = L.Values.ToArray()
                L.Clear()
                Return ReturnItems
            End SyncLock
        End Function

        ''' <summary>
        ''' Removes the next signal from the queue and returns it.
        ''' </summary>
        Public Function ExtractFirst() As IDetectedSignal
            ' Index 0 holds the earliest time stamp, so this removes the oldest signal. On an
            ' empty log it returns Nothing.
            Return Extract(0)
        End Function

        ''' <summary>
        ''' Gets the last signal detected that is logged 
        ''' (Time-wise order, which matters for many signal processor algorithms)
        ''' </summary>
        Public Function Last() As IDetectedSignal
            SyncLock _Lock
                If _Signals.Count <= 0 Then Return Nothing
                Return _Signals.Values(_Signals.Count - 1)
            End SyncLock
        End Function

        Private Function System_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Signals.Values.GetEnumerator
        End Function

        Public Function Compare(x As TimeStamp, y As TimeStamp) As Integer Implements IComparer(Of TimeStamp).Compare
            Dim result As Integer = x.CompareTo(y)
            If result <> 0 Then Return result
            ' Equal time stamps never compare as equal. SortedList.Add therefore accepts two
            ' signals with the same time instead of throwing on a duplicate key.
            Return -1 '"Stable" compare function
        End Function
    End Class
End Namespace
