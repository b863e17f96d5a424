' Paints one report row as a filled rectangle with the item's text on top. The text is measured
' within the available width, and the row height grows by the ItemMargin of the aiReportList that
' sent the call. The returned rectangle tells the caller how tall the row was, and ExpanderOffset
' reports half the text height.
Imports Obtaza.aiLibrary

Namespace aiControlsNet
Public Class DefaultReportPaintAdapter
    Inherits DefaultPaintAdapter

    Protected Overridable Function GetText() As String
        ' A missing item still paints a visible placeholder row instead of failing.
        If _Item Is Nothing Then Return "(Nothing)"
        Return _Item.ToString
    End Function

    Public Overloads Overrides Function Paint(ByVal Top As Integer, ByVal Left As Integer, ByVal Right As Integer, ByVal Args As PaintArguments, ByVal Sender As Object, ByVal g As System.Drawing.Graphics, ByRef ExpanderOffset As Integer) As System.Drawing.Rectangle
        Dim Text As String = GetText()
        Dim List As aiReportList = TryCast(Sender, aiReportList)
        With Args
            Dim TextSize As Size = TextRenderer.MeasureText(Text, .Font, New Size(Right - Left, 1000), TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis Or TextFormatFlags.ExpandTabs)
            Dim Height As Integer = TextSize.Height
            ' Without a list sender the row is exactly as tall as the text; for example, 15-pixel
            ' text with ItemMargin 4 gives a 19-pixel row with the text centred in it.
            If Not List Is Nothing Then Height += List.ItemMargin
            Dim R As New System.Drawing.Rectangle(Left, Top, Right - Left, Height)
            Drawing.DrawFilledRectangle(g, R, .Colour_Foreground)
            TextRenderer.DrawText(g, Text, .Font, R, .Colour_Text, Color.Transparent, TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis Or TextFormatFlags.ExpandTabs)
            ExpanderOffset = CInt(TextSize.Height / 2)
            Return R
        End With
    End Function
End Class
End Namespace
