' Scroll bar colour scheme built on the button scheme, adding per-state track and track border
' colours. The track arrays are allocated at the start of this constructor, so they are still
' Nothing while the base constructors run. Setup then proceeds with notification suppressed and
' ends with one refresh and one Changed.
Imports Obtaza.aiLibrary

Namespace aiControlsNet
Public Class aiScrollColourScheme
    Inherits aiControlButtonColourScheme

#Region " Construction "

    Public Sub New()
        ReDim _Track(ColourScheme.RequiredStateColours)
        ReDim _TrackBorder(ColourScheme.RequiredStateColours)
        _InhibitChanges = True

        TrackBorder(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(238, 237, 229)))
        TrackBorder(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(238, 237, 229)))
        TrackBorder(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(215, 213, 194)))

        ' Me(state) resolves to this class's default property, Track, whose setter is Friend.
        Me(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(243, 241, 236)), 0.5, 3, Direction.Left)
        Me(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(243, 241, 236)), 0.5, 3, Direction.Left)
        Me(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(227, 222, 211)), 0.5, 3, Direction.Left)

        ' Changes the existing Foreground objects in place. No scheme setter runs, so no Changed
        ' fires until the Change call below.
        For Each State As DisplayState In System.Enum.GetValues(GetType(DisplayState))
            Foreground(State).GradientDirection = Direction.Left
        Next
        UpdateColourScheme()
        _InhibitChanges = False
        Change()
    End Sub

#End Region

#Region " Properties "

    Default Public Property [Track](ByVal State As DisplayState) As DisplayColour
        Get
            Return _Track(State)
        End Get
        Friend Set(ByVal value As DisplayColour)
            _Track(State) = value
            Change()
        End Set
    End Property
    ''' <summary>
    ''' Like Track, this has a Friend setter, so outside this assembly the track border colours can
    ''' be read but not replaced.
    ''' </summary>
    Public Property [TrackBorder](Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _TrackBorder(State)
        End Get
        Friend Set(ByVal value As DisplayColour)
            _TrackBorder(State) = value
            Change()
        End Set
    End Property

#End Region

#Region " Implementation "

    Private _Track() As DisplayColour
    Private _TrackBorder() As DisplayColour

#End Region

End Class
End Namespace
