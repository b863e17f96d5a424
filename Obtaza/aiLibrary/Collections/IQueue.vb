Namespace aiLibrary.Collections

    ''' <summary>
    ''' The interface declares only lookups; it has no members that add or remove items.
    ''' </summary>
    Public Interface IQueue

        ''' <summary>
        ''' Item is typed Object, so a value of any type can be passed.
        ''' </summary>
        Function Contains(ByVal Item As Object) As Boolean

        Function IndexOf(ByVal Item As Object) As Integer

    End Interface

End Namespace
