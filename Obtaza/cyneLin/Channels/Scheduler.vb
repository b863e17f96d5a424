Option Explicit On
Option Strict On
Imports Obtaza.aiLibrary.Extensions.List

Namespace cyneLin.Channels

    ''' <summary>
    ''' Sources are grouped by Priority in a SortedList. Groups are tried from the lowest key
    ''' upward.
    ''' </summary>
    Friend Class Scheduler
        'Header groups by priority level
        Private Class ScheduleGroup
            Public ReadOnly Priority As Integer = 0
            Private Sources As New List(Of IDataSource)
            Private Index As Integer = 0
            'Constructor
            Public Sub New(Priority As Integer)
                Me.Priority = Priority
            End Sub
            'Members
            Public Sub Add(Source As IDataSource)
                Sources.Add(Source)
            End Sub
            Public Function Remove(Source As IDataSource) As Boolean
                If Sources.Contains(Source) Then
                    Sources.Remove(Source)
                    Return True
                Else
                    Return False
                End If
            End Function
            ''' <summary>
            ''' One pass over all sources, starting after the last round-robin pick. A ready source
            ''' with a deadline always wins, and the smallest deadline is chosen; on a tie the first
            ''' one met in rotation stays. Sources without a deadline are picked in round-robin
            ''' order.
            ''' </summary>
            Public Function GetBestSource() As IDataSource
                'Should any nulls be found - i.e. a source having no deadline, or filled with no deadline???
                Dim FoundFilledNoDeadline As Integer = -1
                'Search for a filled source with nearest deadline
                Dim FoundFilled As Integer = -1
                Dim FoundFilledDeadline As Double? = Nothing
                Dim ThisDeadline As Double? = Nothing
                'Check if there are any sources, and exit if not
                If Sources.Count <= 0 Then Return Nothing
                'Loop though once to find the best match, bearing in mind we need to start at the next after the last one we sent
                Dim i As Integer = Index
                With Sources
                    For j As Integer = 0 To .Count - 1
                        'get the next one cyclically
                        If (i < 0) Or (i >= .Count) Then i = 0
                        With Sources(i)
                            If .IsDataReady(ThisDeadline) Then
                                'If data is ready and there is no data queued, then select it if nothing else has been
                                If Not ThisDeadline.HasValue Then
                                    'Filled or empty, no deadline - is there a winner in this category yet?
                                    If FoundFilledNoDeadline < 0 Then FoundFilledNoDeadline = i
                                Else
                                    'Filled with deadline - check if this is a nearer deadline than we have seen yet
                                    If (Not FoundFilledDeadline.HasValue) OrElse (ThisDeadline < FoundFilledDeadline) OrElse (FoundFilled < 0) Then
                                        'Is this the one to use to empty the buffer with time?
                                        FoundFilled = i
                                        FoundFilledDeadline = ThisDeadline
                                    End If
                                End If
                            End If
                        End With
                        'Increment the index checking for overflow
                        i += 1
                    Next j
                End With
                'Did we find any data sources with areas on haste - if so send one of these now
                If FoundFilled >= 0 Then Return Sources(FoundFilled)
                'did we find a filled or empty source?
                If FoundFilledNoDeadline >= 0 Then Index = FoundFilledNoDeadline + 1 : Return Sources(FoundFilledNoDeadline)
                'If none are hungry, or we haven't got a lucky winner then no more left to do - return null
                Return Nothing
            End Function
        End Class
        'sorted list of processing priority tiers
        Private Groups As New SortedList(Of Integer, ScheduleGroup)

        Public Sub New()
        End Sub
        Public Sub Add(Source As IDataSource)
            'Find the appropriate index for this new sources priority 
            Dim Group As ScheduleGroup = Nothing
            ' The group is chosen by Priority at Add time. A source whose Priority later changes
            ' stays in its old group.
            If Groups.TryGetValue(Source.Priority, Group) AndAlso (Group IsNot Nothing) Then
                Group.Add(Source)
            Else
                'Not found - add a new group
                Group = New ScheduleGroup(Source.Priority)
                Group.Add(Source)
                Groups.Add(Group.Priority, Group)
            End If
        End Sub
        Public Sub Remove(Source As IDataSource)
            'Remove the source from all existing groups
            With Groups
                For i As Integer = 0 To .Count - 1
                    ' Searches every group, because the source's current Priority may not match
                    ' its group. Groups left empty stay in the list.
                    .Values(i).Remove(Source)
                Next
            End With
        End Sub
        'Returns the first element in the list with a supplied timetag not in the future
        Public Function GetBestSource() As IDataSource
            'loop though the prioriy groups stopping when we find at least one package of data
            With Groups
                For i As Integer = 0 To .Count - 1
                    'Returns first datafound in a group or Nothing if none
                    Dim Result As IDataSource = .Values(i).GetBestSource
                    If Result IsNot Nothing Then Return Result
                Next
            End With
            'Return nothing when no more sources are ready.
            Return Nothing
        End Function

        Friend Interface IDataSource
            Function GetData() As Communication
            ''' <summary>
            ''' A ready source sets TimeTillDeadline to Nothing when it has no deadline.
            ''' </summary>
            Function IsDataReady(ByRef TimeTillDeadline As Double?) As Boolean
            ReadOnly Property Priority As Integer
        End Interface
    End Class
    ''' <summary>
    ''' Same rule as ScheduleGroup: the nearest deadline wins, otherwise round-robin. Adding a
    ''' source that is already present does nothing.
    ''' </summary>
    Friend Class RoundRobinDeadlineScheduler
        Implements IScheduler
        Private _Index As Integer
        Private _Sources As New List(Of IScheduleable)
        Public Sub Add(ByVal DataSource As IScheduleable) Implements IScheduler.Add
            If _Sources Is Nothing Then Exit Sub
            If _Sources.Contains(DataSource) Then Exit Sub
            _Sources.Add(DataSource)
        End Sub
        Public Sub Remove(ByVal DataSource As IScheduleable) Implements IScheduler.Remove
            If _Sources Is Nothing Then Exit Sub
            If Not _Sources.Contains(DataSource) Then Exit Sub
            _Sources.Remove(DataSource)
        End Sub
        Public Function GetNextScheduled() As Communication Implements IScheduler.GetNextScheduled
            If _Sources.Count <= 0 Then Return Nothing
            Dim fNonDeadline As Integer = -1
            Dim fDeadline As Integer = -1
            Dim MinDeadline As Integer = 0
            Dim i As Integer = _Index
            With _Sources
                For j As Integer = 0 To .Count - 1
                    If (i < 0) Or (i >= .Count) Then i = 0
                    Dim s As IScheduleable = _Sources(i)
                    If s.HasDataToSend Then
                        ' Records the first ready source in rotation order, with or without a
                        ' deadline. It is used only when no deadline source is ready.
                        If fNonDeadline < 0 Then fNonDeadline = i
                        If s.HasTimeDeadline Then
                            ' The fDeadline < 0 test lets the first deadline source win even
                            ' though MinDeadline starts at 0.
                            If (fDeadline < 0) OrElse (s.MillisecondsToDeadline < MinDeadline) Then
                                fDeadline = i : MinDeadline = s.MillisecondsToDeadline
                            End If
                        End If
                    End If
                    i += 1
                Next
            End With
            'Use the deadline scheduled use.
            If fDeadline >= 0 Then
                ' A deadline pick leaves _Index unchanged, so round-robin order resumes where it
                ' was.
                Return _Sources(fDeadline).GetNext()
            ElseIf fNonDeadline >= 0 Then
                ' May equal Count. The wrap check at the top of the loop handles that.
                _Index = fNonDeadline + 1
                Return _Sources(fNonDeadline).GetNext()
            End If
            Return Nothing 'no data avaliable
        End Function
        Public Sub Clear() Implements IScheduler.Clear
            _Sources.Clear()
        End Sub
        Public Function IsAnyDataReady() As Boolean Implements IScheduler.IsAnyDataReady
            For Each src In _Sources
                If src.HasDataToSend Then Return True
            Next
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Unlike Scheduler, groups are tried from the highest Priority key down.
    ''' </summary>
    Friend Class PriorityGroupScheduler
        Implements IScheduler
        Private _Groups As New SortedList(Of Integer, RoundRobinDeadlineScheduler)
        Public Sub Add(ByVal DataSource As IScheduleable) Implements IScheduler.Add
            Dim s As RoundRobinDeadlineScheduler = Nothing
            ' A group is created for the first source of each priority.
            If Not _Groups.TryGetValue(DataSource.Priority, s) Then
                s = New RoundRobinDeadlineScheduler
                _Groups.Add(DataSource.Priority, s)
            End If
            s.Add(DataSource)
        End Sub
        ''' <summary>
        ''' Removes the source from every group, whatever its current Priority.
        ''' </summary>
        Public Sub Remove(ByVal DataSource As IScheduleable) Implements IScheduler.Remove
            Dim i As Integer = 0
            While i < _Groups.Count
                Dim s As RoundRobinDeadlineScheduler = _Groups.Values(i)
                s.Remove(DataSource)
                If _Groups.Values.Count <= 0 Then
                    _Groups.RemoveAt(i)
                Else
                    i += 1
                End If
            End While
        End Sub
        Public Function GetNextScheduled() As Communication Implements IScheduler.GetNextScheduled
            ' Highest key first. The first group that yields a communication ends the search.
            For i As Integer = _Groups.Count - 1 To 0 Step -1
                Dim c = _Groups.Values(i).GetNextScheduled
                If c IsNot Nothing Then Return c
            Next
            Return Nothing
        End Function
        Public Sub Clear() Implements IScheduler.Clear
            For Each S As RoundRobinDeadlineScheduler In _Groups.Values
                S.Clear()
            Next
            _Groups.Clear()
        End Sub
        Public Function IsAnyDataReady() As Boolean Implements IScheduler.IsAnyDataReady
            For Each S As RoundRobinDeadlineScheduler In _Groups.Values
                If S.IsAnyDataReady Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
