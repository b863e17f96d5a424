' Declares the listbox item contract and the display states used in colour lookups.
Namespace aiControlsNet

    Public Interface IListItem
        Inherits aiLibrary.IChangable

        Property [Checked]() As Boolean

        ReadOnly Property Visible() As Boolean

        ReadOnly Property NeedsExpander() As Boolean
        Property Expanded() As Boolean
        ReadOnly Property Text() As String

    End Interface

    Public Enum DisplayState As Integer
        Normal = 0
        ''' <summary>
        ''' Collapsed equals Normal and Expanded equals Selected, so comparisons cannot tell them
        ''' apart.
        ''' </summary>
        Collapsed = 0
        Disabled = 1
        HotTracked = 2
        Selected = 3
        Expanded = 3
    End Enum

End Namespace
