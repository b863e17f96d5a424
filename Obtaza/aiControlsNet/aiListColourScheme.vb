' Colour scheme for list and tree controls. It adds per-state expander, expander border, tree
' line, check mark and check mark background colours to the base set. The constructor suppresses
' notification, overrides some base colours, sets the extra ones, then refreshes once and raises
' Changed. Each added property follows the base pattern: it stores into a per-state array and
' calls Change, which derives the Disabled slot from Normal.
Imports Obtaza.aiLibrary

Namespace aiControlsNet
Public Class aiListColourScheme
    Inherits ColourScheme

#Region " Construction and Destruction "

    Public Sub New()
        _InhibitChanges = True
        ' Only the Normal border is set. Because Border shares one slot across all non-Disabled
        ' states, HotTracked and Selected read it too.
        Border(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(100, 100, 100)))

        ' The Normal foreground is not set here and keeps the flat White from the base
        ' constructor.
        Foreground(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(50, 50, 251)), 0.5, 5, Direction.Up)
        Foreground(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(49, 105, 198)))

        Text(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(0, 0, 0)))
        Text(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(255, 255, 255)))
        Text(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(255, 255, 255)))


        ' HotTracked gets a flat colour while Normal and Selected get AutomaticSV gradients. No
        ' colour is given for Disabled, which the refresh derives from Normal.
        Expander(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(240, 240, 240)), 0.5, 3, Direction.UpLeft)
        Expander(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(230, 230, 255)), 0.2, 5, Direction.DownRight)
        Expander(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(174, 230, 249)))

        ExpanderBorder(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(28, 100, 247)))
        ExpanderBorder(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(150, 150, 255)))
        ExpanderBorder(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(0, 0, 0)))

        ' Me(state) resolves to this class's default property, TreeLines. Only the Normal slot
        ' gets a colour; the refresh fills the other empty slots with Transparent.
        Me(DisplayState.Normal) = New DisplayColour(Color.Black)
        ' Background writes the Normal slot for every non-Disabled state, so all of them end up
        ' white. CheckMark and CheckMarkBackground get a new object in each state's own slot.
        For Each State As DisplayState In System.Enum.GetValues(GetType(DisplayState))
            Background(State) = New DisplayColour(Color.White)
            CheckMark(State) = New DisplayColour(ColorTranslator.FromOle(RGB(50, 200, 50)))
            CheckMarkBackground(State) = New DisplayColour(ColorTranslator.FromOle(RGB(225, 225, 225)), 0.2, 3, Direction.UpLeft)
        Next
        UpdateColourScheme()
        _InhibitChanges = False
        Change()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' The setter is Friend, so code outside this assembly can read the tree line colours but
    ''' cannot assign them.
    ''' </summary>
    Default Property [TreeLines](ByVal State As DisplayState) As DisplayColour
        Get
            Return _TreeLines(State)
        End Get
        Friend Set(ByVal value As DisplayColour)
            _TreeLines(State) = value
            Change()
        End Set
    End Property

    Property [Expander](Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _Expander(State)
        End Get
        Set(ByVal value As DisplayColour)
            _Expander(State) = value
            Change()
        End Set
    End Property
    Property [ExpanderBorder](Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _ExpanderBorder(State)
        End Get
        Set(ByVal value As DisplayColour)
            _ExpanderBorder(State) = value
            Change()
        End Set
    End Property
    Property [CheckMark](Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _CheckMark(State)
        End Get
        Set(ByVal value As DisplayColour)
            _CheckMark(State) = value
            Change()
        End Set
    End Property
    Property [CheckMarkBackground](Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _CheckMarkBackground(State)
        End Get
        Set(ByVal value As DisplayColour)
            _CheckMarkBackground(State) = value
            Change()
        End Set
    End Property

#End Region

#Region " Implementation "

    ''' <summary>
    ''' Each array has one slot for each DisplayState value up to RequiredStateColours. These
    ''' initialisers run after ColourScheme's constructor, so its refresh does not see these arrays.
    ''' </summary>
    Private _Expander() As DisplayColour = New DisplayColour(ColourScheme.RequiredStateColours) {}
    Private _ExpanderBorder() As DisplayColour = New DisplayColour(ColourScheme.RequiredStateColours) {}
    Private _TreeLines() As DisplayColour = New DisplayColour(ColourScheme.RequiredStateColours) {}
    Private _CheckMark() As DisplayColour = New DisplayColour(ColourScheme.RequiredStateColours) {}
    Private _CheckMarkBackground() As DisplayColour = New DisplayColour(ColourScheme.RequiredStateColours) {}

#End Region

End Class
End Namespace
