#Region " Imports "

Imports Obtaza.aiLibrary
Imports System.Drawing

#End Region

Namespace aiControlsNet

    ''' <summary>
    ''' ExpanderOffset is ByRef, so an implementation may change the caller's value.
    ''' </summary>
    Public Interface IPaintableItem

        Function Paint(ByVal Top As Integer, ByVal Left As Integer, ByVal Right As Integer, ByVal Args As PaintArguments, ByVal Sender As Object, ByVal e As Graphics, ByRef ExpanderOffset As Integer) As Rectangle

    End Interface

    ''' <summary>
    ''' Base for drawable parts. Paint receives the location, styling, state, colours and sender,
    ''' and returns a Rectangle.
    ''' </summary>
    Public MustInherit Class GraphicalEllement

        ''' <summary>
        ''' Paints the Ellement
        ''' </summary>
        ''' <param name="Location">Location of the Top Where Ellement Should be Drawn</param>
        ''' <param name="Attributes">Attributes for GUI Styling for The Ellement</param>
        ''' <param name="State">Represents the State where Styling Should be Done</param>
        ''' <param name="Colours">Represents The Colour Schemes to be Used</param>
        ''' <param name="Sender">Represents The Sending Parent of the Ellement</param>
        ''' <param name="g">Graphics Context for the Paint Operation</param>
        Public MustOverride Function Paint(ByVal Location As Point, _
              ByVal Attributes As GraphicalEllementAttributes, _
              ByVal State As DisplayState, _
              ByVal Colours As ColourScheme, _
              ByVal Sender As Object, _
              ByVal g As Graphics) As Rectangle

    End Class

End Namespace
