Namespace cyneLin
    '''<summary>Indicates that the case should not be traces when collected in a DebugTraceReporter (used along with DEBUG_HIDDEN compilation constant</summary>
    Friend Class DebugInvisibleAttribute
        Inherits Attribute
    End Class

    '''<summary>Indicates that the case should not be traced recursively by a DebugTraceReporter</summary>
    Friend Class DebugTraceNoRecursionAttribute
        Inherits Attribute
    End Class
End Namespace
