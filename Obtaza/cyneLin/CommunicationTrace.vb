' Keeps a bounded trace of communication events and comments in a FIFO of 500 entries that drops
' the oldest when full, and relays the FIFO's Changed event to listeners. Freezing stops Add from
' recording, but freeze and resume markers are still logged. CommunicationTraceEnumerator walks
' the entries by index from Length-1 down to 0, reading each one through Item. Write dumps the
' entries as text while the trace is held frozen.
Option Explicit On
Option Strict On
Imports Obtaza.aiLibrary.Collections

Namespace cyneLin

    ''' <summary>
    ''' Essentially just a FIFO of transmitted and received Communication
    ''' events, mixed in with comments the application adds itself.
    ''' </summary>
    Public Class CommunicationTrace
        Implements AIEnumerable

        ''' <summary>
        ''' Only Item takes this lock; Add and Write do not.
        ''' </summary>
        Private _Lock As New Object
        Private WithEvents _Items As New FIFO(Of Object)(500, FIFO(Of Object).OverflowBehaviour.DropOldest)
        Private _Frozen As Boolean = False

        Friend Event Changed As aiLibrary.IChangable.ChangedEventHandler Implements aiLibrary.IChangable.Changed

        Public Property IsFrozen() As Boolean
            Get
                Return _Frozen
            End Get
            Set(ByVal value As Boolean)
                ' Setting the same value again adds nothing, so markers are never duplicated. The
                ' markers go straight into the FIFO, so they are recorded even though freezing
                ' blocks Add.
                If _Frozen = value Then Return
                _Frozen = value
                If _Frozen Then
                    _Items.Enqueue("Trace Frozen")
                Else
                    _Items.Enqueue("Trace Resumed")
                End If
            End Set
        End Property

        Friend Sub Add(ByVal Item As Object)
            If _Frozen Then Return
            ' A Nothing item is silently ignored.
            If Item Is Nothing Then Return ' no sense adding a not specified event
            _Items.Enqueue(Item)
        End Sub

        Public Sub Add(ByVal Comment As String)
            ' Casting to Object routes the call to the Friend overload instead of back into this
            ' one.
            Add(CType(Comment, Object))
        End Sub

        Private Sub _Items_Changed(ByVal Sender As Object, ByVal E As System.EventArgs) Handles _Items.Changed
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Friend Function GetEnumerator() As System.Collections.IEnumerator
            ' Each call gets a fresh enumerator positioned by the trace's current Length.
            Return New CommunicationTraceEnumerator(Me)
        End Function

        Private Function _Enumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Me.GetEnumerator
        End Function

        Friend Function Length() As Integer
            Return _Items.Length
        End Function

        Friend Function Item(ByVal Index As Integer) As Object
            'Returns the item the enumerator has collected.  Not simply _Items(n) as the
            'enumerator is pulling Communication from the tail of the FIFO
            SyncLock _Lock
                Return _Items.Item(Index)
            End SyncLock
        End Function

        Friend Sub Write(ByRef F As System.IO.TextWriter)

            Dim SavedFrozenState As Boolean = Me.IsFrozen
            ' Freezing keeps Add from enqueuing while the items are being written. The "Trace
            ' Frozen" marker itself is still enqueued unless the trace was already frozen.
            Me.IsFrozen = True

            ' Walks the FIFO's own enumerator, not CommunicationTraceEnumerator.
            For Each O As Object In _Items
                Dim X As Channels.Communication = TryCast(O, Channels.Communication)
                If X IsNot Nothing Then
                    With X
                        Select Case .Direction
                            ' Only sent or received communications get a time, direction and
                            ' trace-name header; other communications get a single tab.
                            ' Non-Communication items, such as comments, produce only the two line
                            ' breaks.
                            Case Channels.Communication.TransmissionDirection.Received, Channels.Communication.TransmissionDirection.Sent
                                ' The FFF specifier drops trailing zeros, so 12.500 seconds prints
                                ' as 12.5.
                                F.Write(.TimeOnWire.ToString("ddd d MMM HH:mm:ss.FFF") & vbTab)
                                F.Write(System.Enum.GetName(GetType(Channels.Communication.TransmissionDirection), .Direction) & vbTab)
                                F.Write("TRACENAME=" & .TraceName & vbTab)
                            Case Else
                                F.Write(vbTab)
                        End Select
                    End With
                End If
                F.WriteLine()
                F.WriteLine()
            Next
            ' Restoring the saved state keeps an already frozen trace frozen; otherwise it logs
            ' "Trace Resumed".
            Me.IsFrozen = SavedFrozenState

        End Sub

    End Class

    Friend Class CommunicationTraceEnumerator
        Implements System.Collections.IEnumerator

        Private _Trace As CommunicationTrace
        Private _Index As Integer = 0

        Public Sub New(ByVal Trace As CommunicationTrace)
            _Trace = Trace
            ' Starting one past the last index makes the first MoveNext land on Length-1. For
            ' example, with Length 3 it visits indexes 2, 1 and 0, then returns False.
            _Index = _Trace.Length()
        End Sub

        ''' <summary>
        ''' Hook for subclasses to skip items; MoveNext keeps stepping down past any item rejected
        ''' here.
        ''' </summary>
        Protected Overridable Function AllowItem(ByVal Item As Object) As Boolean
            Return True
        End Function

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                If _Trace Is Nothing Then Return Nothing
                ' Before the first MoveNext or after the end, Current returns Nothing instead of
                ' throwing.
                If _Index < 0 Or _Index >= _Trace.Length Then
                    Return Nothing
                Else
                    Return _Trace.Item(_Index)
                End If
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            _Index -= 1
            While _Index >= 0 AndAlso Not (Me.AllowItem(_Trace.Item(_Index)))
                _Index -= 1
            End While
            Return (_Index >= 0)
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            ' Reset re-reads Length, so entries added since construction are included in the next
            ' pass.
            _Index = _Trace.Length
        End Sub

    End Class

End Namespace
