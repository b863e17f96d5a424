' Adapter contract: test an item, load from an object, and copy.
Namespace aiControlsNet

    Public Interface IAdapter

        Function TestAdapter(ByVal item As Object) As Boolean

        Function Load(ByVal Obj As Object) As Boolean

        Function Copy() As IAdapter

    End Interface

End Namespace
