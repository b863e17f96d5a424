' Arrow style that draws a chevron through Arrows.PaintChevronArrow and reports itself as
' ScrollButtonArrow, the type ArrowStyle.GetDefaultStyle returns.
Namespace aiControlsNet
Public Class ScrollButtonArrowStyle
    Inherits ArrowStyle

    Public Overrides ReadOnly Property ArrowStyle() As Style
        Get
            Return Style.ScrollButtonArrow
        End Get
    End Property

    Public Overrides Function Paint(ByVal Center As System.Drawing.Point, ByVal Attributes As GraphicalEllementAttributes, ByVal State As DisplayState, ByVal Colours As ColourScheme, ByVal Sender As Object, ByVal g As System.Drawing.Graphics) As System.Drawing.Rectangle
        ' Thickness 3 pointing Right is used unless Attributes is an ArrowStyleAttributes; Size is
        ' always read from Attributes, so Attributes must not be Nothing.
        Dim Thickness As Integer = 3
        Dim Orientation As Direction = Direction.Right
        If TypeOf Attributes Is ArrowStyleAttributes Then
            Dim A As ArrowStyleAttributes = DirectCast(Attributes, ArrowStyleAttributes)
            Thickness = A.Thickness
            Orientation = A.Orientation
        End If
        Return Arrows.PaintChevronArrow(g, Center, Orientation, Attributes.Size, Thickness, Colours("Arrow", State, System.Drawing.Color.Black))
    End Function


End Class
End Namespace
