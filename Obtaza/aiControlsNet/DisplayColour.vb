' Describes a fill that is either flat or a two-colour gradient along a Direction. In Manual mode
' the second colour is set by hand; in AutomaticSV mode it is derived from the first through
' Colours.AdjustHSV. Update recomputes the derived colour and runs from the gradient constructors
' and the Style setter. Disabled produces a greyed copy through Colours.GetDisabledColour.
Namespace aiControlsNet
Public Class DisplayColour
    Public Function Copy() As DisplayColour
        Return New DisplayColour(Me)
    End Function

    ''' <summary>
    ''' Copies every field, including the mode and gradient settings, so the copy can change without
    ''' affecting the source. Copy and Disabled rely on this.
    ''' </summary>
    Sub New(ByVal ColourToCopy As DisplayColour)
        _Primary = ColourToCopy._Primary
        _Secondary = ColourToCopy._Secondary
        _Gradient_Direction = ColourToCopy._Gradient_Direction
        _Gradient_S = ColourToCopy._Gradient_S
        _Gradient_V = ColourToCopy._Gradient_V
        _Mode = ColourToCopy._Mode
    End Sub

    ''' <SUMMARY>
    ''' The simple one over here
    ''' </SUMMARY>
    Sub New(ByVal Colour As System.Drawing.Color)
        ' The mode stays Flat, so Secondary reads back as this same colour.
        _Primary = Colour
    End Sub
    ''' <SUMMARY>
    ''' The complicated one over there
    ''' </SUMMARY>
    Sub New(ByVal PrimaryColour As System.Drawing.Color, ByVal SecondaryColour As System.Drawing.Color, _
            ByVal GradientDirection As Direction)
        _Primary = PrimaryColour
        _Secondary = SecondaryColour
        ' In Manual mode, Update leaves the given secondary colour unchanged.
        _Mode = Mode.Manual
        _Gradient_Direction = GradientDirection
        Update()
    End Sub

    Sub New(ByVal Colour As System.Drawing.Color, ByVal S As Double, ByVal V As Double, _
            ByVal GradientDirection As Direction)
        _Primary = Colour
        ' In AutomaticSV mode, the secondary colour is computed once here by Update from Colour, S
        ' and V.
        _Mode = Mode.AutomaticSV
        _Gradient_S = S
        _Gradient_V = V
        _Gradient_Direction = GradientDirection
        Update()
    End Sub
    Private _Primary As System.Drawing.Color = System.Drawing.Color.White
    Private _Secondary As System.Drawing.Color = System.Drawing.Color.Black
    Private _Gradient_Direction As Direction
    ''' <summary>
    ''' These defaults apply to AutomaticSV when no values were given, for example after switching
    ''' Style on a flat colour.
    ''' </summary>
    Private _Gradient_S As Double = 0.5
    Private _Gradient_V As Double = 3.0
    Private _Mode As Mode = Mode.Flat
    Enum Mode
        [Flat]
        [AutomaticSV]
        [Manual]
    End Enum


    Property [Style]() As Mode
        Get
            Return _Mode
        End Get
        Set(ByVal value As Mode)
            _Mode = value
            Update()
        End Set
    End Property


    ''' <summary>
    ''' The greyed copy keeps the mode and gradient direction. Its secondary is written through the
    ''' field, so it is a greyed form of the current secondary and is not recomputed.
    ''' </summary>
    Function Disabled() As DisplayColour
        Dim Result As New DisplayColour(Me)
        Result.Primary = Colours.GetDisabledColour(_Primary)
        Result._Secondary = Colours.GetDisabledColour(_Secondary)
        Return Result
    End Function

    ''' <summary>
    ''' Setting Primary does not call Update, so in AutomaticSV mode the derived secondary keeps its
    ''' old value until Style is set again.
    ''' </summary>
    Property [Primary]() As Color
        Get
            Return _Primary
        End Get
        Set(ByVal value As Color)
            _Primary = value
        End Set
    End Property

    ''' <summary>
    ''' Flat mode reports Primary; the stored secondary is exposed only in AutomaticSV and Manual
    ''' modes.
    ''' </summary>
    Property [Secondary]() As Color
        Get
            Select Case _Mode
                Case Mode.AutomaticSV, Mode.Manual : Return _Secondary
                Case Mode.Flat : Return _Primary
            End Select
        End Get
        Set(ByVal value As Color)
            ' In Flat mode the value is stored but stays hidden until Style changes to Manual. In
            ' AutomaticSV mode it is ignored.
            Select Case _Mode
                Case Mode.Flat, Mode.Manual
                    _Secondary = value
                Case Mode.AutomaticSV

                Case Else
                    Update()
            End Select
        End Set
    End Property

    Private Sub Update()


        Select Case _Mode
            Case Mode.Flat, Mode.Manual
                Exit Sub
            Case Mode.AutomaticSV
                _Secondary = Colours.AdjustHSV(_Primary, 1, _Gradient_S, _Gradient_V)
        End Select


    End Sub


    ReadOnly Property [GradientAngle]() As Single
        Get
            ' Relies on Direction's widening conversion to Single.
            Return _Gradient_Direction
        End Get
    End Property

    Property [GradientDirection]() As Direction
        Get
            Return _Gradient_Direction
        End Get
        Set(ByVal value As Direction)
            _Gradient_Direction = value
        End Set
    End Property

    ''' <summary>
    ''' The implicit conversion yields only the primary colour, and a Nothing DisplayColour throws
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal X As DisplayColour) As System.Drawing.Color
        Return X.Primary
    End Operator
    Public Shared Narrowing Operator CType(ByVal X As System.Drawing.Color) As DisplayColour
        ' Produces a flat DisplayColour.
        Return New DisplayColour(X)
    End Operator
End Class
End Namespace
