' Guards a named resource so that only one owner holds it at a time. Reserve records the owner and
' returns a ticket. The ticket's Revoke releases the resource and runs the callback given at
' construction. Reserve and Revoke take the same lock.
Namespace cyneLin
Friend Class ReservableResource
    Implements IReservableResource

    Private _Name As String
    Private _Ticket As ReservationTicket = Nothing
    Private _Lock As Object = New Object

    Private _ReservedBy As Object

    Public Delegate Sub OnRevokationDelegate()
    Private _OnRevoke As OnRevokationDelegate

    Friend Sub New(ByVal ResourceName As String, ByVal OnRevokation As OnRevokationDelegate)
        _Name = ResourceName
        _OnRevoke = OnRevokation
    End Sub

    Private Sub Revoke()
        SyncLock _Lock
            If _Ticket Is Nothing Then Return
            _Ticket = Nothing
            _ReservedBy = Nothing
            ' The callback runs while the lock is still held, after the fields are cleared.
            If _OnRevoke IsNot Nothing Then _OnRevoke.Invoke()
        End SyncLock
    End Sub

    Public ReadOnly Property IsReserved() As Boolean Implements IReservableResource.IsReserved
        Get
            Return (_Ticket IsNot Nothing)
        End Get
    End Property

    Friend Function Reserve(ByVal OnBehalfOf As Object) As IReservationTicket Implements IReservableResource.Reserve
        If Not OnBehalfOf Is Nothing Then
            SyncLock _Lock
                ' A second reservation by the same owner fails here with its own message; a
                ' different holder is rejected by the next check.
                If _ReservedBy IsNot Nothing AndAlso _ReservedBy Is OnBehalfOf Then Throw New ResourceConflictException(ResourceName & " is already reserved by " & ReservedBy)
                If _Ticket IsNot Nothing Then Throw New ResourceConflictException("Cannot reserve " & ResourceName & " since it is already reserved by " & _ReservedBy.ToString)
                _Ticket = New ReservationTicket(Me)
                _ReservedBy = OnBehalfOf
                Return _Ticket
            End SyncLock
        Else : Throw New System.NullReferenceException
        End If
    End Function

    Friend ReadOnly Property ResourceName() As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Any failure from Reserve, including a Nothing owner, becomes a Nothing result.
    ''' </summary>
    Friend Function TryReserve(ByVal OnBehalfOf As Object) As IReservationTicket Implements IReservableResource.TryReserve
        Try
            Return Reserve(OnBehalfOf)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Friend Function IsReservedBy(ByVal Obj As Object) As Boolean Implements IReservableResource.IsReservedBy
        ' With no holder this returns True for Nothing and False for any other object.
        Return (Obj Is _ReservedBy)
    End Function

    Public ReadOnly Property ReservedBy() As String Implements IReservableResource.ReservedBy
        Get
            ' An empty string stands for no holder.
            If _ReservedBy Is Nothing Then Return ""
            Return _ReservedBy.ToString
        End Get
    End Property

    ''' <summary>
    ''' One ticket per reservation. Once revoked it drops its reference to the resource, so a second
    ''' Revoke does nothing and IsValid turns False.
    ''' </summary>
    Private Class ReservationTicket
        Implements IReservationTicket

        Private _Resource As ReservableResource = Nothing

        Friend Sub New(ByVal R As ReservableResource)
            _Resource = R
        End Sub

        Public Sub Revoke() Implements IReservationTicket.Revoke
            If _Resource Is Nothing Then Return
            _Resource.Revoke()
            _Resource = Nothing
        End Sub

        Public ReadOnly Property IsValid() As Boolean Implements IReservationTicket.IsValid
            Get
                Return (_Resource IsNot Nothing)
            End Get
        End Property

        Public ReadOnly Property ResourceName() As String Implements IReservationTicket.ResourceName
            Get
                If _Resource Is Nothing Then Return ""
                Return _Resource.ResourceName
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Reservation ticket for " & ResourceName
        End Function
    End Class

End Class
End Namespace
