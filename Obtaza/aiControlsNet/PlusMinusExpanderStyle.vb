' Draws a square expander box with a minus sign when expanded and a plus sign when collapsed.
' Paint reads Expanded from ExpanderStyleAttributes, fetches colours from the scheme, and calls
' the shared PaintExpander, which returns the box it drew. Unlike the arrow style, this style
' accepts tree lines.
#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Obtaza.aiLibrary

#End Region

Namespace aiControlsNet

    Public Class PlusMinusExpanderStyle
        Inherits Expander

#Region " Static Tree Drawing "

        ''' <summary>
        ''' The argument order differs from the arrow style's PaintExpander: Center comes first and
        ''' Graphics last.
        ''' </summary>
        Public Overloads Shared Function PaintExpander(ByVal Center As Point, ByVal Size As Integer, ByVal Expanded As Boolean, ByVal Filled As Boolean, ByVal BorderColour As DisplayColour, ByVal FillColour As DisplayColour, ByVal g As Graphics) As Rectangle

            ' Get the Expanders Rectangle

            Dim ExpanderRect As Rectangle = ExpanderRectangle(Center, Size)

            ' The fill is drawn first so that it does not cover the outline drawn next.
            If Filled = True Then
                Drawing.DrawFilledRectangle(g, ExpanderRect, FillColour)
            End If

            Dim X As Integer = Center.X
            Dim Y As Integer = Center.Y

            ' Do Basic Initialization

            Using LinePen As New Pen(BorderColour)

                ' Draw the Rectangle

                g.DrawRectangle(LinePen, ExpanderRect)

                ' Draw the inner portion of the rectangle

                Dim Inc As Integer = 0.2 * Size

                ' Inc is 20% of Size, rounded. For Size 10 at centre (20, 20), the box is (15, 15,
                ' 10, 10) and the bar runs from x 17 to 23; when collapsed, a vertical bar is
                ' added from y 17 to 23.
                If Expanded = True Then
                    g.DrawLine(LinePen, ExpanderRect.Left + Inc, Y, ExpanderRect.Right - Inc, Y)
                Else
                    g.DrawLine(LinePen, ExpanderRect.Left + Inc, Y, ExpanderRect.Right - Inc, Y)
                    g.DrawLine(LinePen, X, ExpanderRect.Top + Inc, X, ExpanderRect.Bottom - Inc)
                End If

            End Using

            Return ExpanderRect

        End Function

#End Region

        Public Overrides ReadOnly Property ExpanderStyle() As Style
            Get
                Return Style.PlusMinusBox
            End Get
        End Property

        Public Overrides ReadOnly Property CanUseTreeLines() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function Paint(ByVal Location As System.Drawing.Point, ByVal Attributes As GraphicalEllementAttributes, ByVal State As DisplayState, ByVal Colours As ColourScheme, ByVal Sender As Object, ByVal g As System.Drawing.Graphics) As Global.System.Drawing.Rectangle

            Dim Expanded As Boolean = False

            ' Any other attributes type leaves Expanded False, so a plus is drawn.
            Dim Attrib As ExpanderStyleAttributes = TryCast(Attributes, ExpanderStyleAttributes)
            If Attrib IsNot Nothing Then
                Expanded = Attrib.Expanded
            End If

            With Colours
                ' Attributes must not be Nothing, because Size and Filled are read from it
                ' directly.
                Return PaintExpander(Location, Attributes.Size, Expanded, Attributes.Filled, .Colour("ExpanderBorder", State, Color.Black), .Colour("Expander", State, Color.Gray), g)
            End With

        End Function

    End Class


End Namespace
