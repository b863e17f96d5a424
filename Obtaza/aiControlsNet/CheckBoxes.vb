Imports System.Drawing

Namespace aiControlsNet
Public Class CheckBoxes

    ''' <summary>Draws a check mark that fits inside a CheckBox.</summary>
    ''' <param name="g">Graphics on/in which to draw the CheckMark.</param>
    ''' <param name="CheckColour">DisplayColour containing the foreground colour.</param>
    ''' <param name="Center">Centre point at which to draw the CheckMark.</param>
    ''' <param name="Size">Size of the rectangle to draw the check into (this includes space for the thickness)</param>
    Public Shared Sub DrawCheckMark(ByVal g As Graphics, ByVal CheckColour As DisplayColour, ByVal Center As Point, ByVal Size As Integer, Optional ByVal Thickness As Integer = 2)
        ' A non-positive size or thickness draws nothing.
        If Size <= 0 Then Exit Sub
        If Thickness <= 0 Then Exit Sub

        'Create a rectangle to draw the check mark in (centred on Center and of side length Size)'
        Dim R As New Rectangle(Center.X - Size \ 2, Center.Y - Size \ 2, Size, Size)
        ' The arms are drawn Size long and rely on the clip to R to trim them. The saved state
        ' puts the caller's clip back afterwards.
        Dim s As Drawing2D.GraphicsState = g.Save
        g.SetClip(R)

        ' The vertex sits a quarter in from the left and a quarter up from the bottom. Size 12 at
        ' (20, 20) gives R at (14, 14) and the vertex at (17, 23).
        Dim x As Integer = R.Left + R.Width \ 4
        Dim y As Integer = R.Bottom - R.Height \ 4
        Using p As New Pen(CheckColour)
            'Draw the check mark'
            For t As Integer = 0 To Thickness - 1
                g.DrawLine(p, x, y, x + Size, y - Size)
                g.DrawLine(p, x, y, x - Size, y - Size)
                y -= 1
            Next
        End Using

        g.Restore(s)
    End Sub

    Public Shared Function DrawCheckBox(ByVal g As Graphics, ByVal IsChecked As Boolean, ByVal Check As DisplayColour, ByVal Border As DisplayColour, ByVal Background As DisplayColour, ByVal Center As Point, ByVal Size As Integer, Optional ByVal CheckThickness As Integer = 2, Optional ByVal BorderThickness As Integer = 1) As Rectangle

        ' R is a Size square centred on Center. The mark inside is drawn at two thirds of Size, so
        ' 15 gives 10.
        Dim R As New Rectangle(Center.X - Size \ 2, Center.Y - Size \ 2, Size, Size)

        'Draw the background'
        Drawing.DrawFilledRectangle(g, R, Background)

        'Draw the check mark'
        If IsChecked Then DrawCheckMark(g, Check, Center, CInt(2 * Size / 3), CheckThickness)

        'Draw the checkbox border'
        If BorderThickness > 0 Then
            ' Drawn last so the border lies over the background and the mark.
            Using p As New Pen(Border, BorderThickness)
                g.DrawRectangle(p, R)
            End Using
        End If

        Return R

    End Function

End Class
End Namespace
