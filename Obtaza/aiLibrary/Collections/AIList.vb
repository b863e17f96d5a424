' Generic list contracts built on AIEnumerable. The read-only form gives indexed access,
' membership, position and count. AIList adds Clear and Add, plus two Remove overloads: by
' position, returning T, and by element, returning Boolean.
Namespace aiLibrary.Collections

    Public Interface AIReadonlyList(Of T)
        Inherits AIEnumerable

        Function Item(ByVal Index As Integer) As T

        Function Contains(ByVal Item As T) As Boolean

        Function IndexOf(ByVal Item As T) As Integer

        ReadOnly Property Count() As Integer

    End Interface

    Public Interface AIList(Of T)
        Inherits AIReadonlyList(Of T)

        Sub Clear()

        ' Mutability

        Sub Add(ByVal Obj As T)

        Function Remove(ByVal index As Integer) As T

        Function Remove(ByVal Obj As T) As Boolean

    End Interface

End Namespace
