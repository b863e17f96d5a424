' A reservable resource issues tickets on behalf of an owner object through Reserve or TryReserve.
' It reports whether it is reserved and by whom. Tickets can be checked for validity and revoked.
Namespace cyneLin

    Friend Interface IReservableResource

        Function Reserve(ByVal OnBehalfOf As Object) As IReservationTicket

        Function TryReserve(ByVal OnBehalfOf As Object) As IReservationTicket

        ReadOnly Property IsReserved() As Boolean

        Function IsReservedBy(ByVal Obj As Object) As Boolean

        ReadOnly Property ReservedBy() As String

    End Interface

    Friend Interface IReservationTicket

        ReadOnly Property IsValid() As Boolean

        Sub Revoke()

        ReadOnly Property ResourceName() As String

    End Interface

End Namespace
