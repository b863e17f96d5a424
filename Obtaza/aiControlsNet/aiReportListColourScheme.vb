' List colour scheme that adds separate even and odd row backgrounds, white and light grey in
' every state. The base constructor has already re-enabled change notification, so each assignment
' here refreshes the scheme and raises Changed.
Imports Obtaza.aiLibrary

Namespace aiControlsNet
Public Class aiReportListColourScheme
    Inherits aiListColourScheme

    Public Sub New()
        For Each State As DisplayState In System.Enum.GetValues(GetType(DisplayState))
            ' Me(State) resolves to this class's default property, BackgroundEven.
            Me(State) = New DisplayColour(Color.White)
            BackgroundOdd(State) = New DisplayColour(ColorTranslator.FromOle(RGB(240, 240, 240)))
        Next
        UpdateColourScheme()
    End Sub


    Private _BackgroundEven() As DisplayColour = New DisplayColour(aiControlsNet.ColourScheme.RequiredStateColours) {}

    Default Property [BackgroundEven](ByVal State As DisplayState) As DisplayColour
        Get
            Return _BackgroundEven(State)
        End Get
        Set(ByVal value As DisplayColour)
            _BackgroundEven(State) = value
            Change()
        End Set
    End Property
    Private _BackgroundOdd() As DisplayColour = New DisplayColour(aiControlsNet.ColourScheme.RequiredStateColours) {}


    Property [BackgroundOdd](Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _BackgroundOdd(State)
        End Get
        Set(ByVal value As DisplayColour)
            _BackgroundOdd(State) = value
            Change()
        End Set
    End Property
End Class
End Namespace
