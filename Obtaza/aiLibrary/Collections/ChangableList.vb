' Keeps an ordered list that raises Changed whenever items are added, removed or cleared. It also
' passes on the Changed event of any member that itself implements IChangable. Add subscribes to
' such members and each removal path unsubscribes, so the list passes on member events only while
' it holds them. Enumeration uses a separate index-based enumerator that reads the live list on
' every step.
#Region " Option Statements "

Option Strict On
Option Explicit On

#End Region

Namespace aiLibrary.Collections

    ''' <summary>
    ''' Walks the list by position, starting at -1, which is before the first item. It reads Count
    ''' and Item on each call, so items added or removed during a loop shift what it returns instead
    ''' of raising an error.
    ''' </summary>
    Public Class AIReadonlyListEnum(Of T)

        Implements IEnumerator

        Private _List As AIReadonlyList(Of T)
        Private _Index As Integer = -1

        Public Sub New(ByVal List As AIReadonlyList(Of T))
            _List = List
        End Sub

        ''' <summary>
        ''' Returns Nothing instead of throwing when MoveNext has not yet been called, after the
        ''' end, or when there is no list.
        ''' </summary>
        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                If _List Is Nothing Then Return Nothing
                If _Index < 0 Or _Index >= _List.Count Then Return Nothing
                Return _List.Item(_Index)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If _List Is Nothing Then Return False
            _Index += 1
            Return _Index < _List.Count
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Index = -1
        End Sub

    End Class

    Public Class ChangableList(Of T)

        Implements AIList(Of T), IEnumerable

        Private Index As Integer

        Private _List As New List(Of T)

        Public Event Changed(ByVal sender As Object, ByVal e As System.EventArgs) Implements IChangable.Changed

        ''' <summary>
        ''' Passes on a member's event with the member as sender. Handlers can tell a member change
        ''' from a change to the list itself, where the sender is the list.
        ''' </summary>
        Private Sub OnMemberChange(ByVal Sender As Object, ByVal e As System.EventArgs)
            RaiseEvent Changed(Sender, Nothing)
        End Sub

        ''' <summary>
        ''' Raises Changed once per item through the single-item Add and then once more, so adding
        ''' three items gives four events.
        ''' </summary>
        Public Sub Add(ByVal L As List(Of T))

            For Each M As T In L
                Add(M)
            Next

            RaiseEvent Changed(Me, Nothing)

        End Sub

        ''' <summary>
        ''' Each addition of an IChangable item attaches one more handler. An object added twice
        ''' must be removed twice before its events stop being passed on.
        ''' </summary>
        Public Sub Add(ByVal Item As T) Implements AIList(Of T).Add

            Dim C As IChangable = TryCast(Item, IChangable)
            If C IsNot Nothing Then AddHandler C.Changed, AddressOf OnMemberChange

            _List.Add(Item)

            RaiseEvent Changed(Me, Nothing)

        End Sub

        Public ReadOnly Property Count() As Integer Implements AIList(Of T).Count
            Get
                Return _List.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As T Implements AIList(Of T).Item
            Return _List.Item(Index)
        End Function

        Public Function Remove(ByVal Index As Integer) As T Implements AIList(Of T).Remove
            Dim Obj As T = _List.Item(Index)
            _List.RemoveAt(Index)

            If Obj Is Nothing Then Return Nothing

            Dim C As IChangable = TryCast(Obj, IChangable)
            If C IsNot Nothing Then RemoveHandler C.Changed, AddressOf OnMemberChange

            RaiseEvent Changed(Me, Nothing)

            Return Obj
        End Function

        ''' <summary>
        ''' Takes the head item each time, so each occurrence, duplicates included, detaches one
        ''' handler. Changed fires once at the end, even if the list was already empty.
        ''' </summary>
        Public Sub Clear() Implements AIList(Of T).Clear
            While _List.Count > 0
                Dim Obj As T = _List(0)
                Dim C As IChangable = TryCast(Obj, IChangable)
                If C IsNot Nothing Then RemoveHandler C.Changed, AddressOf OnMemberChange
                _List.Remove(Obj)
            End While

            RaiseEvent Changed(Me, Nothing)
        End Sub

        ''' <summary>
        ''' Only the first equal item is removed and unsubscribed. Returns False without raising
        ''' Changed when nothing matches.
        ''' </summary>
        Public Function Remove(ByVal Obj As T) As Boolean Implements AIList(Of T).Remove
            If Not _List.Contains(Obj) Then Return False
            _List.Remove(Obj)
            Dim C As IChangable = TryCast(Obj, IChangable)
            If C IsNot Nothing Then RemoveHandler C.Changed, AddressOf OnMemberChange
            RaiseEvent Changed(Me, Nothing)
            Return True
        End Function

        Public Overloads Function Contains(ByVal Item As T) As Boolean Implements AIList(Of T).Contains
            Return _List.Contains(Item)
        End Function

        Public Overloads Function IndexOf(ByVal Item As T) As Integer Implements AIList(Of T).IndexOf
            Return _List.IndexOf(Item)
        End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New AIReadonlyListEnum(Of T)(Me)
        End Function

    End Class

End Namespace
