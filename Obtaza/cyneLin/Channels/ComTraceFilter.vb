' Presents a CommunicationTrace as an enumerable view that hides items according to five Boolean
' switches. GetEnumerator hands out a FilteredEnumerator that asks AllowItem about each item as it
' walks the trace, so switch values are read live during enumeration. Changing a switch, or the
' trace raising Changed, raises this object's Changed event with the filter as sender. The
' switches are public read-write Boolean properties so that ComTraceControl can build one checkbox
' per switch by reflection.
Imports Obtaza.aiLibrary
Imports Obtaza.aiLibrary.Collections

Namespace cyneLin.Channels
' Handles filtering traces.  filters by +-communication type etc
Friend Class ComTraceFilter
    Implements AIEnumerable

    '****
    '**** properties
    '****
    Private WithEvents _Trace As CommunicationTrace = Nothing

#Region "Filter properties"
    Private _ShowResponses As Boolean = True
    Property Show_Responses() As Boolean
        Get
            Return _ShowResponses
        End Get
        Set(ByVal value As Boolean)
            ' Setting the same value returns early without raising Changed. The
            ' Show_Raw_Reads_And_Writes and Show_Packets setters have no such check and raise
            ' Changed on every set.
            If _ShowResponses = value Then
                Return
            End If
            _ShowResponses = value
            Change()
        End Set
    End Property

    Private _Show_Commands As Boolean = True
    Property Show_Commands() As Boolean
        Get
            Return _Show_Commands
        End Get
        Set(ByVal value As Boolean)
            If _Show_Commands = value Then
                Return
            End If
            _Show_Commands = value
            Change()
        End Set
    End Property

    Private _Show_Polling As Boolean = False
    Property Show_Polling() As Boolean
        Get
            Return _Show_Polling
        End Get
        Set(ByVal value As Boolean)
            If _Show_Polling = value Then
                Return
            End If
            _Show_Polling = value
            Change()
        End Set
    End Property

    Private _Show_Raw_Reads_And_Writes As Boolean = False
    Property Show_Raw_Reads_And_Writes() As Boolean
        Get
            Return _Show_Raw_Reads_And_Writes
        End Get
        Set(ByVal value As Boolean)
            _Show_Raw_Reads_And_Writes = value
            Change()
        End Set
    End Property

    Private _Show_Packets As Boolean = True
    Property Show_Packets() As Boolean
        Get
            Return _Show_Packets
        End Get
        Set(ByVal value As Boolean)
            _Show_Packets = value
            Change()
        End Set
    End Property



#End Region

#Region "Change Notifications"
    Public Event Changed As IChangable.ChangedEventHandler Implements IChangable.Changed
    ''' <summary>
    ''' The optional parameters let this method also serve trace notifications, but the event always
    ''' carries Me and EventArgs.Empty, so listeners never see the trace as sender.
    ''' </summary>
    Private Sub Change(Optional ByVal Sender As Object = Nothing, Optional ByVal E As EventArgs = Nothing)
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub
    Private Sub Trace_Changed(ByVal Sender As Object, ByVal E As EventArgs) Handles _Trace.Changed
        Change(Sender, E)
    End Sub
#End Region
    '****
    '**** construction -
    '****
    Public Sub New(ByVal Trace As CommunicationTrace)
        ' Assigning the WithEvents field subscribes Trace_Changed to this trace.
        _Trace = Trace
    End Sub

    '****
    '**** methods -
    '****
    ' performs the default item checking, applied after the subclassed types check.
    Protected Overridable Function AllowItem(ByVal Item As Object) As Boolean
        ' Items that are not a Communication, such as exceptions or notifications, skip every
        ' check and are shown. The checks run in order and the first match rejects, so a sent
        ' polling Command is hidden while Show_Polling is False even if Show_Commands is True.
        Dim Com As Communication = TryCast(Item, Communication)
        If Com IsNot Nothing Then
            If Not _Show_Polling And (Com.Attributes And Communication.AttributeFlags.Polling) <> 0 Then
                Return False
            End If
            Dim DB As DataBlock = TryCast(Item, DataBlock)
            If Not _Show_Raw_Reads_And_Writes And DB IsNot Nothing Then
                Return False
            End If
            Dim Packet As Packet = TryCast(Item, Packet)
            If Not _Show_Packets And Packet IsNot Nothing Then
                Return False
            End If

            Dim Command As Command = TryCast(Item, Command)
            Dim Response As Response = TryCast(Item, Response)
            ' Direction and type must agree for an item to be hidden. Show_Responses only hides
            ' received Response objects and Show_Commands only hides sent Command objects, so a
            ' received Command or a sent Response is not hidden by these two switches.
            Select Case Com.Direction
                Case Communication.TransmissionDirection.Received
                    If Not _ShowResponses AndAlso Response IsNot Nothing Then
                        Return False
                    End If
                Case Communication.TransmissionDirection.Sent
                    If Not _Show_Commands AndAlso Command IsNot Nothing Then
                        Return False
                    End If
            End Select

        End If

        Return True
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return New FilteredEnumerator(_Trace, Me)
    End Function

    ''' <summary>
    ''' The class is nested so it can call the filter's protected AllowItem. Each enumerator defers
    ''' every item decision to the filter instance it was given.
    ''' </summary>
    Friend Class FilteredEnumerator
        Inherits CommunicationTraceEnumerator

        Private _Filter As ComTraceFilter
        Protected Overrides Function AllowItem(ByVal Item As Object) As Boolean
            Return _Filter.AllowItem(Item)
        End Function

        Friend Sub New(ByVal Trace As CommunicationTrace, ByVal Filter As ComTraceFilter)
            MyBase.New(Trace)
            _Filter = Filter
        End Sub

    End Class
End Class
End Namespace
