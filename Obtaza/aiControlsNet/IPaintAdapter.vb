Namespace aiControlsNet

    ''' <summary>
    ''' An adapter that paints the items it is loaded with.
    ''' </summary>
    Public Interface IPaintAdapter
        Inherits IAdapter, IPaintableItem
    End Interface

End Namespace
