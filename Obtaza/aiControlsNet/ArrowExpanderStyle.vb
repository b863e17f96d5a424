' Draws a triangular expander: a right-pointing arrow when collapsed, and a right-angled triangle
' with its square corner at the lower right when expanded. Paint reads Expanded from
' ExpanderStyleAttributes, looks up border and fill colours, and hands off to the shared
' PaintExpander. PaintExpander returns the square built by ExpanderRectangle.
#Region " Imports "

Imports System.Drawing

#End Region

Namespace aiControlsNet

    Public Class ArrowExpanderStyle
        Inherits Expander

#Region " Static Tree Drawing "

        Public Overloads Shared Function PaintExpander(ByVal g As Graphics, ByVal Center As Point, ByVal Size As Integer, ByVal Filled As Boolean, ByVal BorderColour As DisplayColour, ByVal FillColour As DisplayColour, ByVal Expanded As Boolean) As Rectangle

            ' A size of zero or less draws nothing and returns an empty Rectangle.
            If Size <= 0 Then Return Nothing

            ' Do Basic Initialization

            Dim X As Integer = Center.X
            Dim Y As Integer = Center.Y

            ' Draw Arrow

            Using PenOutline As New Pen(BorderColour), PenFill As New Pen(FillColour)

                ' Collapsed with Size 10: X moves 5 left and Size becomes CInt(8.07) = 8, so the
                ' base spans Y-8 to Y+8 and the tip sits at X+8.
                If Expanded = False Then

                    ' Initially calculate the left/top side of the point

                    X -= CInt(Size / 2)

                    ' Now calculate the full size of the arrow

                    Size = CInt(Size * 0.7071067 + 1)

                    ' Draw Internal Section

                    If Filled Then
                        ' Each pass draws one row above and one row below the centre, one pixel
                        ' shorter each time, which fills the triangle.
                        For Index As Integer = 0 To Size - 1
                            g.DrawLine(PenFill, X, Y - Index, X + Size - Index, Y - Index)
                            g.DrawLine(PenFill, X, Y + Index, X + Size - Index, Y + Index)
                        Next
                    End If

                    g.DrawLine(PenOutline, X, Y + Size, X, Y - Size)
                    g.DrawLine(PenOutline, X, Y + Size, X + Size, Y)
                    g.DrawLine(PenOutline, X, Y - Size, X + Size, Y)

                Else

                    ' Calculate the center of the arrow

                    X += CInt(Size / 4)
                    ' CInt rounds halves to even, so Size 10 gives X+2 and Y+5, and that point
                    ' becomes the square corner.
                    Y += CInt(Size / 2)

                    ' Draw Internal Section

                    If Filled Then
                        Dim StartX As Integer = Size, EndX As Integer = Size
                        ' Rows run upward from Y, each one pixel shorter, up to the diagonal.
                        For Index As Integer = 0 To Size - 1
                            g.DrawLine(PenFill, X, Y - Index, X - StartX, Y - Index)
                            StartX -= 1
                            EndX += 1
                        Next
                    End If

                    g.DrawLine(PenOutline, X, Y, X - Size, Y)
                    g.DrawLine(PenOutline, X, Y, X, Y - Size)
                    g.DrawLine(PenOutline, X - Size, Y, X, Y - Size)

                End If

            End Using

            ' When collapsed, this uses the scaled Size (8 for an input of 10).
            Return ExpanderRectangle(Center, Size)

        End Function

#End Region

        Public Overrides ReadOnly Property ExpanderStyle() As Style
            Get
                Return Style.Arrows
            End Get
        End Property

        Public Overrides ReadOnly Property CanUseTreeLines() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function Paint(ByVal Location As System.Drawing.Point, ByVal Attributes As GraphicalEllementAttributes, ByVal State As DisplayState, ByVal Colours As ColourScheme, ByVal Sender As Object, ByVal g As System.Drawing.Graphics) As Global.System.Drawing.Rectangle

            Dim Expanded As Boolean = False

            ' Any other attributes type leaves Expanded False, which draws the collapsed arrow.
            Dim Attrib As ExpanderStyleAttributes = TryCast(Attributes, ExpanderStyleAttributes)
            If Attrib IsNot Nothing Then
                Expanded = Attrib.Expanded
            End If

            With Colours
                ' Attributes must not be Nothing, because Size and Filled are read from it
                ' directly.
                Return PaintExpander(g, Location, Attributes.Size, Attributes.Filled, .Colour("ExpanderBorder", State, Color.Black), .Colour("Expander", State, Color.Gray), Expanded)
            End With

        End Function

    End Class

End Namespace
