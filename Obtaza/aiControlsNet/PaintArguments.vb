Imports System.Drawing

Namespace aiControlsNet
''' <summary>
''' Carries the colour scheme, state, colours and font for one paint.
''' </summary>
Public Class PaintArguments

    ''' <summary>
    ''' The three colours stay Nothing until State is first set, because the constructor only stores
    ''' the scheme.
    ''' </summary>
    Protected _State As DisplayState = DisplayState.Normal
    Protected _Colour_Text As DisplayColour
    Protected _Colour_Background As DisplayColour
    Protected _Colour_Foreground As DisplayColour
    Protected _Font As Font
    Private _ColourScheme As ColourScheme

    Public Sub New(ByVal Scheme As ColourScheme)
        _ColourScheme = Scheme
    End Sub

    Public ReadOnly Property ColourScheme() As ColourScheme
        Get
            Return _ColourScheme
        End Get
    End Property

    Public Property State() As DisplayState
        Get
            Return _State
        End Get
        Friend Set(ByVal value As DisplayState)
            ' Only code in this assembly can set the state. Each set, even to the same value,
            ' reloads all three colours from the scheme.
            _State = value
            OnStateChanged()
        End Set
    End Property

    ''' <summary>
    ''' Looks up background, text and foreground for the current state in the stored scheme. It
    ''' overwrites any colour assigned through the Colour_ properties since the last state change.
    ''' </summary>
    Protected Sub OnStateChanged()
        _Colour_Background = _ColourScheme.Background(_State)
        _Colour_Text = Me.ColourScheme.Text(_State)
        _Colour_Foreground = Me.ColourScheme.Foreground(_State)
    End Sub

    Public Property Colour_Text() As DisplayColour
        Get
            Return _Colour_Text
        End Get
        Set(ByVal value As DisplayColour)
            ' A colour set here lasts only until the next State set, which replaces it with the
            ' scheme's colour.
            _Colour_Text = value
        End Set
    End Property

    Public Property Colour_Background() As DisplayColour
        Get
            Return _Colour_Background
        End Get
        Set(ByVal value As DisplayColour)
            _Colour_Background = value
        End Set
    End Property

    Public Property Colour_Foreground() As DisplayColour
        Get
            Return _Colour_Foreground
        End Get
        Set(ByVal value As DisplayColour)
            _Colour_Foreground = value
        End Set
    End Property

    ''' <summary>
    ''' The font is independent of the scheme and state, and stays Nothing until a caller assigns
    ''' it.
    ''' </summary>
    Public Property Font() As Font
        Get
            Return _Font
        End Get
        Set(ByVal value As Font)
            _Font = value
        End Set
    End Property

End Class
End Namespace
