Imports Obtaza.aiLibrary
Imports System.Linq
Imports System.Threading

Namespace aiLibrary.Collections
'NOTE: re IChangable, Everything except Enqueue can dequeue an item from the list. This is to ensure the interface behaves as a FIFO 

    ''' <summary>
    ''' A reasonably generic Queue structure with a configurable length limit
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <remarks></remarks>
    Public Class FIFO(Of T)
        Implements AIEnumerable
        Implements IChangable, IQueue

        ''' <summary>
        ''' DropNewest refuses the incoming item and Enqueue returns False; DropOldest removes the
        ''' head to make room, and Enqueue still returns True.
        ''' </summary>
        Public Enum OverflowBehaviour
            DropNewest = 0
            DropOldest = 1
        End Enum

        ''' <summary>
        ''' The list is also the lock object; every member that reads or changes it locks on it,
        ''' except GetEnumerator.
        ''' </summary>
        Private L As New List(Of T)
        Private Max As Integer = 10
        ''' <summary>
        ''' High-water mark of Count. Only Clear sets it back to zero; removing items does not lower
        ''' it.
        ''' </summary>
        Private PeakLen As Integer = 0

        Private _OverflowBehaviour As OverflowBehaviour = OverflowBehaviour.DropNewest

        ''' <summary>
        ''' Auto-reset: each Set releases one waiter. A Set with nobody waiting is kept until the
        ''' next wait, so WaitUntilChanged can return True at once for an earlier change, and
        ''' several changes before a wait count as one.
        ''' </summary>
        Private Alert As New Threading.AutoResetEvent(False)
        ''' <summary>
        ''' Raised on whichever thread made the change, not on the UI thread.
        ''' </summary>
        Public Event Changed(ByVal Who As Object, ByVal E As EventArgs) Implements IChangable.Changed

        ''' <summary>
        ''' Creates a new FIFO with a fixed size limit
        ''' </summary>
        ''' <param name="MaxLength">The maximum length queue</param>
        ''' <param name="OnOverflow">The action to take when the queue overflows</param>
        Public Sub New(Optional ByVal MaxLength As Integer = 10,
                       Optional ByVal OnOverflow As OverflowBehaviour = OverflowBehaviour.DropNewest)
            _OverflowBehaviour = OnOverflow
            Max = MaxLength
        End Sub


        Public ReadOnly Property Length() As Integer
            Get
                SyncLock L
                    Return L.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property SpaceAvailable() As Integer
            Get
                SyncLock L
                    ' MaxLength can be set below the current Count, so the difference can be
                    ' negative; it is reported as zero.
                    Dim V As Integer = Max - L.Count
                    If V < 0 Then V = 0
                    Return V
                End SyncLock
            End Get
        End Property

        Public Sub Clear()
            SyncLock L
                L.Clear()
                ' Clear does not call Change, so waiters and Changed handlers are not told about
                ' it.
                PeakLen = 0
            End SyncLock
        End Sub


        ''' <summary>
        ''' Hangs the calling thread until the queue is either changed or the timeout occurs
        ''' </summary>
        ''' <param name="TimeoutMs">The timeout in milli-seconds</param>
        ''' <returns>TRUE if there was a change, False if the operation timed out</returns>
        Public Function WaitUntilChanged(ByVal TimeoutMs As Integer) As Boolean
            ' WaitOne with -1 waits without a time limit.
            Return Alert.WaitOne(TimeoutMs)
        End Function

        ''' <summary>
        ''' The Maximum length the queue can achieve before data is lost
        ''' </summary>
        Public Property MaxLength() As Integer
            Get
                Return Max
            End Get
            Set(ByVal Value As Integer)
                ' Lowering the limit below Length removes nothing; later Enqueue calls apply the
                ' overflow rule until the queue is shorter than the new limit.
                If Value <= 0 Then Throw (New ArgumentException("MaxLength must be positive"))
                Max = Value
            End Set
        End Property

        ''' <summary>
        ''' The highest that the current queue has been since the last time it was empty. It is reset everytime the number of items returns to zero 
        ''' </summary>
        Public ReadOnly Property PeakLength() As Integer
            Get
                Return PeakLen
            End Get
        End Property


        ''' <summary>
        ''' Add an item to the Queue
        ''' </summary>
        ''' <param name="Item">The item to add (Reference type only)</param>
        ''' <returns>TRUE if the item was added, FALSE if the item cannot be added because the queue is full</returns>
        Public Function Enqueue(ByRef Item As T) As Boolean
            SyncLock L
                If L.Count >= Max Then
                    Select Case Me._OverflowBehaviour
                        Case OverflowBehaviour.DropNewest
                            Return False
                        Case OverflowBehaviour.DropOldest
                            ' RemoveAt(0) shifts every remaining item down one place, so the cost
                            ' grows with the length.
                            L.RemoveAt(0)
                            L.Add(Item)
                    End Select
                Else
                    L.Add(Item)
                    ' The DropOldest path leaves Count unchanged, so the peak only needs checking
                    ' here.
                    If L.Count > PeakLen Then PeakLen = L.Count
                End If
            End SyncLock
            ' In Enqueue, Change runs after the lock is released, so handlers do not hold L.
            Call Change()
            Return True
        End Function

        Private Sub Change()
            ' The event is set before handlers run, so a waiting thread is released even if a
            ' handler throws; that exception reaches the caller of Enqueue or Extract.
            Alert.Set()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Returns the next item from the queue and removes it from the queue
        ''' </summary>
        ''' <returns>The requested item</returns>
        Public Function DeQueue() As T
            ' Goes through the default Extract property, so an empty queue returns Nothing (the
            ' default of T, e.g. 0 for Integer) instead of throwing.
            Return Me(0)
        End Function

        ''' <summary>
        ''' Returns the specified item from the Queue
        ''' </summary>
        ''' <param name="Index">The index of the item required</param>
        ''' <returns>The requested item</returns>
        Public Function Item(ByVal Index As Integer) As T
            SyncLock L
                ' Unlike Extract, this does not remove the item, and a bad index throws
                ' ArgumentOutOfRangeException.
                Return L(Index)
            End SyncLock
        End Function

        ''' <summary>
        ''' An item or range of items that are removed as they are selected. The FIFO shuffles all data when items are extracted.
        ''' </summary>
        ''' <param name="Index">The index of the required item</param>
        ''' <returns>The requested item</returns>
        Default Public ReadOnly Property Extract(ByVal Index As Integer) As T
            Get
                SyncLock L
                    ' For a value type T, this Nothing cannot be told apart from a stored default
                    ' value.
                    If Index < 0 Or Index >= L.Count Then Return Nothing
                    Dim X As T = L(Index)
                    L.RemoveAt(Index)
                    ' Here Changed is raised with L still held. SyncLock is re-entrant, so a
                    ' handler may call back into the queue, but other threads block until it
                    ' returns.
                    Call Change()
                    Return X
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Check to see if the queue contains the specified item
        ''' </summary>
        ''' <param name="Item">The item to search for</param>
        ''' <returns>TRUE if the item is found, FALSE if it isn't</returns>
        ''' <remarks></remarks>
        Public Overloads Function Contains(ByVal Item As T) As Boolean
            SyncLock L
                Return L.Contains(Item)
            End SyncLock
        End Function

        ''' <summary>
        ''' Check to see if the queue contains the specified item (Interface requirements only - recommend you use the strongly typed version
        ''' </summary>
        ''' <param name="Item">The item to search for</param>
        ''' <returns>TRUE if the item is found, FALSE if it isn't</returns>
        Public Overloads Function Contains(ByVal Item As Object) As Boolean Implements IQueue.Contains
            Try
                SyncLock L
                    Dim Obj As T = DirectCast(Item, T)
                    If Obj Is Nothing Then Return False
                    ' Re-enters the lock already held by this thread.
                    Return Contains(Obj)
                End SyncLock
            Catch Except As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Find the index (position in the queue) of a specific item in the queue
        ''' </summary>
        ''' <param name="Item">The item to look for</param>
        ''' <returns>The index. If object is not found then it returns -1</returns>
        Public Function IndexOf(ByVal Item As Object) As Integer Implements IQueue.IndexOf
            Try
                SyncLock L
                    Dim Obj As T = DirectCast(Item, T)
                    If Obj Is Nothing Then Return -1
                    ' Uses the default equality of T; -1 when absent.
                    Return L.IndexOf(Obj)
                End SyncLock
            Catch Except As Exception
                Return -1
            End Try
        End Function


        Public Shadows Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

End Namespace
