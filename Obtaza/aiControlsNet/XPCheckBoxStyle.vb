' Paints a check box with CheckBoxes.DrawCheckBox, taking the checked flag from
' CheckBoxStyleAttributes and the colours from the scheme's CheckMark, CheckBoxBorder and
' CheckMarkBackground entries.
Imports Obtaza.aiControlsNet
Imports System.Drawing

Namespace aiControlsNet
Public Class XPCheckBoxStyle
    Inherits CheckBoxStyle

    Public Overrides Function Paint(ByVal Location As System.Drawing.Point, ByVal Attributes As GraphicalEllementAttributes, ByVal State As DisplayState, ByVal Colours As ColourScheme, ByVal Sender As Object, ByVal g As System.Drawing.Graphics) As System.Drawing.Rectangle
        Dim Checked As Boolean = False
        If TypeOf Attributes Is CheckBoxStyleAttributes Then
            Dim A As CheckBoxStyleAttributes = DirectCast(Attributes, CheckBoxStyleAttributes)
            Checked = A.Checked
        End If
        ' Location is used as the centre, and the mark is drawn at two thirds of Size, so Size 10
        ' gives a 7-pixel mark.
        Return CheckBoxes.DrawCheckBox(g, Checked, Colours("CheckMark", State, Color.Green), Colours("CheckBoxBorder", State, Color.Black), Colours("CheckMarkBackground", State, Color.Transparent), Location, Attributes.Size, 2, 1)

    End Function

End Class
End Namespace
