Namespace cyneLin


''' <summary>
''' Response callback
''' </summary>
''' <remarks></remarks>
Public Delegate Sub ResponseCallback(ByVal Response As Object, ByVal ToCommand As Object)


End Namespace
