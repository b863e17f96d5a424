' Draws arrow heads by stroking the same two-line V several times with one pen, moving the apex
' one pixel along the pointing direction on each pass so the strokes stack into a thick shape. The
' chevron variant lengthens the arms only on every second pass, keeping an open V, while the
' triangular variant lengthens them on every pass so the strokes fan out into a solid-looking
' head. Both return a Size-square rectangle centred on Center.
Namespace aiControlsNet
Public Class Arrows

    Public Shared Function PaintChevronArrow(ByVal G As Graphics, ByVal Center As Point, _
                                             ByVal Direction As Direction, ByVal Size As Integer, ByVal Thickness As Integer, ByVal Colour As DisplayColour) As Rectangle
        Dim x As Integer = Size
        Dim y As Integer = Size
        Dim cx As Integer = Center.X
        Dim cy As Integer = Center.Y

        Using p As New Pen(Colour)

            ' The Direction argument is queried with the four standard directions, and the branch
            ' that runs depends on which one it yields; a result outside these Cases draws
            ' nothing, but the rectangle is still returned.
            Select Case Direction({Obtaza.aiControlsNet.Direction.StandardDirections.Up, Obtaza.aiControlsNet.Direction.StandardDirections.Down, Obtaza.aiControlsNet.Direction.StandardDirections.Left, Obtaza.aiControlsNet.Direction.StandardDirections.Right})

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Down
                    ' Arms reach Size pixels from the apex on both axes, so they lie at 45
                    ' degrees, and they grow by t Mod 2, that is after odd passes only: Size 5
                    ' with Thickness 3 draws arms of 5, 5 and 6 with the apex at cy, cy + 1 and cy
                    ' + 2.
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx + x, cy - y)
                        G.DrawLine(p, cx, cy, cx - x, cy - y)
                        cy += 1
                        x += t Mod 2
                        y += t Mod 2
                    Next

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Up
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx + x, cy + y)
                        G.DrawLine(p, cx, cy, cx - x, cy + y)
                        cy -= 1
                        x += t Mod 2
                        y += t Mod 2
                    Next

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Right
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx - x, cy + y)
                        G.DrawLine(p, cx, cy, cx - x, cy - y)
                        cx += 1
                        x += t Mod 2
                        y += t Mod 2
                    Next

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Left
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx + x, cy + y)
                        G.DrawLine(p, cx, cy, cx + x, cy - y)
                        cx -= 1
                        x += t Mod 2
                        y += t Mod 2
                    Next

            End Select

        End Using

        ' Computed from Center and Size alone, so direction and thickness do not change it; Center
        ' (20, 20) with Size 5 gives (18, 18, 5, 5) because 5 \ 2 is 2.
        Return New Rectangle(Center.X - Size \ 2, Center.Y - Size \ 2, Size, Size)

    End Function


    ''' <summary>
    ''' Same apex stepping as PaintChevronArrow; only the growth of the arms differs.
    ''' </summary>
    Public Shared Function PaintTriangularArrow(ByVal G As Graphics, ByVal Center As Point, _
                                                ByVal Direction As Direction, ByVal Size As Integer, ByVal Thickness As Integer, ByVal Colour As DisplayColour) As Rectangle
        Dim x As Integer = Size
        Dim y As Integer = Size
        Dim cx As Integer = Center.X
        Dim cy As Integer = Center.Y

        Using p As New Pen(Colour)

            Select Case Direction({Obtaza.aiControlsNet.Direction.StandardDirections.Up, Obtaza.aiControlsNet.Direction.StandardDirections.Down, Obtaza.aiControlsNet.Direction.StandardDirections.Left, Obtaza.aiControlsNet.Direction.StandardDirections.Right})

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Down
                    ' Arms grow by one on every pass: Size 5 with Thickness 3 draws arms of 5, 6
                    ' and 7 while the apex moves down three pixels.
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx + x, cy - y)
                        G.DrawLine(p, cx, cy, cx - x, cy - y)
                        cy += 1
                        x += 1
                        y += 1
                    Next

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Up
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx + x, cy + y)
                        G.DrawLine(p, cx, cy, cx - x, cy + y)
                        cy -= 1
                        x += 1
                        y += 1
                    Next

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Right
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx - x, cy + y)
                        G.DrawLine(p, cx, cy, cx - x, cy - y)
                        cx += 1
                        x += 1
                        y += 1
                    Next

                Case Obtaza.aiControlsNet.Direction.StandardDirections.Left
                    For t As Integer = 0 To Thickness - 1
                        G.DrawLine(p, cx, cy, cx + x, cy + y)
                        G.DrawLine(p, cx, cy, cx + x, cy - y)
                        cx -= 1
                        x += 1
                        y += 1
                    Next

            End Select

        End Using

        Return New Rectangle(Center.X - Size \ 2, Center.Y - Size \ 2, Size, Size)

    End Function

End Class
End Namespace
