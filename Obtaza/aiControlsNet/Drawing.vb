' Rectangle, line, gradient and pixel helpers that paint on a Graphics object. Most take
' DisplayColour values and pick a solid brush, a pen or a linear gradient brush from the colour's
' Style, Primary, Secondary and GradientAngle, with each brush and pen created per call and
' disposed by Using. Single pixels go through the gdi32 SetPixel function on a device context
' taken from the Graphics and released right after.
Imports System.Drawing

Namespace aiControlsNet
Public Class Drawing
    ''' <summary>
    ''' The device context is declared as a 32-bit integer, so the managed SetPixel converts the
    ''' IntPtr with ToInt32.
    ''' </summary>
    Private Declare Function SetPixel Lib "gdi32.dll" (ByVal hDC As Integer, ByVal x As Integer, ByVal y As Integer, ByVal crColor As Integer) As Integer

    'Draws a Windows XP style background in the specified RECT on the specified graphics object with the specified colours.'
    Public Shared Sub DrawXPStyleBackground(ByVal G As Graphics, ByVal R As Rectangle, ByVal Background As DisplayColour, ByVal Border As DisplayColour)
        DrawFilledRectangle(G, R, Background)

        'Draw the rectangle around the edge'
        Dim C As DisplayColour = Border.Copy
        ' Changing a copy leaves the caller's Border untouched. Each edge is inset one pixel at
        ' both ends so the corners show only the background: R (0, 0, 10, 10) gives top (1, 0, 8,
        ' 1), left (0, 1, 1, 8), bottom (1, 9, 8, 1) and right (9, 1, 1, 8).
        C.GradientDirection = Direction.Left
        DrawFilledRectangle(G, New Rectangle(R.Left + 1, R.Top, R.Width - 2, 1), C)
        C.GradientDirection = Direction.Up
        DrawFilledRectangle(G, New Rectangle(R.Left, R.Top + 1, 1, R.Height - 2), C)
        C.GradientDirection = Direction.Right
        DrawFilledRectangle(G, New Rectangle(R.Left + 1, R.Bottom - 1, R.Width - 2, 1), C)
        C.GradientDirection = Direction.Down
        DrawFilledRectangle(G, New Rectangle(R.Right - 1, R.Top + 1, 1, R.Height - 2), C)

    End Sub

    'Draws a gradient shaded rectangle in the specified region.'
    Public Shared Sub DrawGradientRectangle(ByVal g As Graphics, ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer, _
                                            ByVal HighLightColor As Color, ByVal BaseColor As Color, ByVal GradientDirection As Direction)
        ' Right and Bottom are exclusive: (0, 0, 10, 4) gives a 10 by 4 rectangle.
        DrawGradientRectangle(g, New Rectangle(Left, Top, Right - Left, Bottom - Top), HighLightColor, BaseColor, GradientDirection)
    End Sub

    'Draws a gradient shaded rectangle in the specified region.'
    Public Shared Sub DrawGradientRectangle(ByVal g As Graphics, ByVal R As Rectangle, ByVal Colour1 As Color, ByVal Colour2 As Color, ByVal GradientDirection As Direction)
        Using gb As New Drawing2D.LinearGradientBrush(R, Colour1, Colour2, GradientDirection)
            g.FillRectangle(gb, R)
        End Using
    End Sub

    'Draws a gradient shaded rectangle in the specified region.'
    Public Shared Sub DrawGradientRectangle(ByVal g As Graphics, ByVal R As Rectangle, ByVal Colour1 As Color, ByVal Colour2 As Color, ByVal Angle As Single)
        Using gb As New Drawing2D.LinearGradientBrush(R, Colour1, Colour2, Angle)
            g.FillRectangle(gb, R)
        End Using
    End Sub

    'Draws a flat or gradient shaded rectangle in the specified region.'
    Public Shared Sub DrawFilledRectangle(ByVal g As Graphics, ByVal R As Rectangle, ByVal Colour As DisplayColour)
        ' Zero or negative sizes return before any brush is created.
        If R.Height <= 0 Then Exit Sub
        If R.Width <= 0 Then Exit Sub
        ' Flat uses Primary alone; every other mode becomes a gradient from Primary to Secondary
        ' at GradientAngle.
        Select Case Colour.Style
            Case DisplayColour.Mode.Flat
                Using gb As New SolidBrush(Colour.Primary)
                    g.FillRectangle(gb, R)
                End Using
            Case Else
                DrawGradientRectangle(g, R, Colour.Primary, Colour.Secondary, Colour.GradientAngle)
        End Select
    End Sub

    Public Shared Sub DrawRectangle(ByVal g As Graphics, ByVal R As Rectangle, ByVal Colour As DisplayColour)
        If R.Height <= 0 Then Exit Sub
        If R.Width <= 0 Then Exit Sub
        Using p As New Pen(Colour.Primary)
            ' Graphics.DrawRectangle covers one pixel more than the given width and height, so 1
            ' is taken off to keep the outline inside R: R (0, 0, 10, 10) outlines columns and
            ' rows 0 to 9.
            g.DrawRectangle(p, R.X, R.Y, R.Width - 1, R.Height - 1)
        End Using
    End Sub

    Public Shared Sub DrawLine(ByVal g As Graphics, ByVal FromPoint As Point, ByVal ToPoint As Point, _
                               ByVal Colour As DisplayColour)
        DrawLine(g, FromPoint.X, FromPoint.Y, ToPoint.X, ToPoint.Y, Colour)
    End Sub

    Public Shared Sub DrawLine(ByVal g As Graphics, ByVal X1 As Integer, ByVal Y1 As Integer, _
                               ByVal X2 As Integer, ByVal Y2 As Integer, ByVal Colour As DisplayColour)
        Using p As New Pen(Colour.Primary)
            g.DrawLine(p, X1, Y1, X2, Y2)
        End Using
    End Sub

    Public Shared Sub DrawHatchRectangle(ByVal g As Graphics, ByRef Left As Integer, ByRef Top As Integer, ByRef Right As Integer, ByRef Bottom As Integer, _
                                         ByRef Colour As Color)
        Dim R As Rectangle = New Rectangle(Left, Top, Right - Left, Bottom - Top)
        Dim X As Integer
        Dim Y As Integer
        Dim DrawDot As Boolean

        ' The top edge gets a dot on every other pixel from Left to Right inclusive; with Left 0
        ' and Right 4 the dots fall at 0, 2 and 4.
        Y = R.Top
        For X = R.Left To R.Right
            ' DrawDot starts False, so the first pixel of a run is set. It is not reset
            ' before the next edge, so the dot pattern carries on round the corner.
            DrawDot = Not DrawDot
            If DrawDot Then SetPixel(g, X, Y, Colour)
        Next

        ' The For above leaves X at Right + 1, so this edge runs one column past Right, from Top
        ' to Bottom + 1.
        For Y = R.Top To R.Bottom + 1
            DrawDot = Not DrawDot
            If DrawDot Then SetPixel(g, X, Y, Colour)
        Next

        Y = R.Top
        X = R.Left
        ' The pattern restarts for the left edge, so its first pixel at (Left, Top) is set.
        DrawDot = False
        For Y = R.Top To R.Bottom
            DrawDot = Not DrawDot
            If DrawDot Then SetPixel(g, X, Y, Colour)
        Next

        ' The previous loop leaves Y at Bottom + 1, so this edge runs one row below Bottom, out to
        ' Right + 1.
        For X = R.Left To R.Right + 1
            DrawDot = Not DrawDot
            If DrawDot Then SetPixel(g, X, Y, Colour)
        Next
    End Sub

    ''' <summary>
    ''' Each call takes and releases the device context, so every pixel pays for a GetHdc and
    ''' ReleaseHdc pair, and the Graphics cannot be drawn on while the context is held.
    ''' </summary>
    Public Shared Sub SetPixel(ByVal g As Graphics, ByVal X As Integer, ByVal Y As Integer, ByVal Colour As Color)
        Dim GDIContext As IntPtr = g.GetHdc
        SetPixel(GDIContext.ToInt32, X, Y, System.Drawing.ColorTranslator.ToWin32(Colour))
        g.ReleaseHdc(GDIContext)
    End Sub

    Public Shared Sub SetPixel(ByVal g As Graphics, ByVal P As Point, ByVal Colour As Color)
        SetPixel(g, P.X, P.Y, Colour)
    End Sub

    Public Structure RectRegion

        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer)
            Me.Left = Left
            Me.Top = Top
            Me.Right = Right
            Me.Bottom = Bottom
        End Sub

        ''' <summary>
        ''' Inverted edges give 0 instead of a negative size: Top 8 with Bottom 3 has Height 0.
        ''' </summary>
        Public ReadOnly Property Height() As Integer
            Get
                If Bottom >= Top Then
                    Return Bottom - Top
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property Width() As Integer
            Get
                If Right >= Left Then
                    Return Right - Left
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' An inverted region converts to an empty rectangle at (Left, Top).
        ''' </summary>
        Public Function ToRectangle() As Rectangle
            Return New Rectangle(Left, Top, Width, Height)
        End Function

        Public Function ToRectangleF() As RectangleF
            Return New RectangleF(CSng(Left), CSng(Top), CSng(Width), CSng(Height))
        End Function

        ''' <summary>
        ''' Default indexer, so region(x, y) tests a point; Rectangle.Contains includes Left and Top
        ''' but excludes Right and Bottom.
        ''' </summary>
        Default Public ReadOnly Property PointInRectangle(ByVal X As Integer, ByVal Y As Integer) As Boolean
            Get
                Return ToRectangle.Contains(X, Y)
            End Get
        End Property

    End Structure

End Class
End Namespace
