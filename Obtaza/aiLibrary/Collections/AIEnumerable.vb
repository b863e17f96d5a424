Namespace aiLibrary.Collections

    ''' <summary>
    ''' An enumerable collection that raises Changed when its contents change.
    ''' </summary>
    Public Interface AIEnumerable
        Inherits System.Collections.IEnumerable, aiLibrary.IChangable
    End Interface

End Namespace
