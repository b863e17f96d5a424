' Button colour scheme that adds a per-state Arrow colour and replaces the base defaults with its
' own foreground, border, text and arrow colours. The constructor runs with change notification
' suppressed. It fills the slots, derives the Disabled colours once, then re-enables notification
' and raises a single Changed.
Imports System.ComponentModel
Imports Obtaza.aiControlsNet

Namespace aiControlsNet
''' <summary>
''' Makes the type visible in the designer and in editor member lists.
''' </summary>
<Browsable(True), EditorBrowsable(ComponentModel.EditorBrowsableState.Always)> _
Public Class aiControlButtonColourScheme
    Inherits ColourScheme

#Region " Construction "

    Public Sub New()

        _InhibitChanges = True
        ' Foreground keeps separate slots per state, so each of these three assignments lands in
        ' its own slot.
        Foreground(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(155, 178, 219)), 0.5, 3, Direction.UpLeft)
        Foreground(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(160, 160, 253)), 0.5, 3, Direction.DownRight)
        Foreground(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(110, 142, 241)), 0.5, 3, Direction.DownRight)

        ' Border maps every non-Disabled state to the Normal slot, so these three lines overwrite
        ' one slot. The last one, the Selected colour, is what all three states read.
        Border(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(185, 218, 251)), 0.5, 3, Direction.Left)
        Border(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(135, 160, 222)), 0.5, 3, Direction.Left)
        Border(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(115, 129, 217)), 0.5, 3, Direction.Left)

        Text(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(0, 0, 0)))
        Text(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(0, 0, 0)))
        Text(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(0, 0, 0)))

        ' Me(state) goes through this class's default property, Arrow.
        Me(DisplayState.Normal) = New DisplayColour(ColorTranslator.FromOle(RGB(77, 97, 133)))
        Me(DisplayState.HotTracked) = New DisplayColour(ColorTranslator.FromOle(RGB(77, 97, 133)))
        Me(DisplayState.Selected) = New DisplayColour(ColorTranslator.FromOle(RGB(77, 97, 133)))
        UpdateColourScheme()
        _InhibitChanges = False
        Change()
    End Sub

#End Region

#Region " Implementation "

    ''' <summary>
    ''' This initialiser runs after the base constructor, so the base constructor's refresh finds
    ''' the field still Nothing and skips it.
    ''' </summary>
    Private _Arrow() As DisplayColour = New DisplayColour(aiControlsNet.ColourScheme.RequiredStateColours) {}

#End Region

#Region " Properties "

    Default Public Property [Arrow](ByVal State As DisplayState) As DisplayColour
        Get
            Return _Arrow(State)
        End Get
        Set(ByVal value As DisplayColour)
            _Arrow(State) = value
            Change()
        End Set
    End Property

#End Region

End Class
End Namespace
