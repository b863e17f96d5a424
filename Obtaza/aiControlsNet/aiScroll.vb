' Draws a scrollbar that can be vertical or horizontal and turns mouse input into changes of an
' IScrollValues object. All geometry is worked out in a logical frame where the track runs from
' top to bottom, and TranslateRectangle, the Draw helpers and the AddHotSpot override swap the
' axes when the bar is horizontal. Each Paint recomputes the slider from the values through the
' scroll controller, rebuilds the hot spots, then draws the track halves, the border and the
' slider. Hot-spot hits, the mouse wheel and the up/down buttons all lead to DoScroll, which hands
' the step to the controller. The resulting ValueChanged from the values moves the slider and is
' raised again as this control's own ValueChanged.
Namespace aiControlsNet
Partial Public Class aiScroll
  Inherits aiHotTrackingControl

  Public Enum SliderAlignment
    Center
    TopOrLeft
    BottomOrRight
  End Enum

  ''' <summary>
  ''' Geometry and grab state of the slider, in logical pixels along the track. Position marks the
  ''' slider's top edge, measured from the end of TopLeftMargin, and after UpdateSliderPosition it
  ''' lies between 0 and LogicalTrackLength.
  ''' </summary>
  Private Class _Slider
    Public Position As Integer
    Public Length As Integer
    ''' <summary>
    ''' Number of hatch lines drawn across the middle of the slider; zero or less draws none.
    ''' </summary>
    Public HatchMarks As Integer = 4
    ''' <summary>
    ''' Length of each hatch line as a percentage of the slider's inner width.
    ''' </summary>
    Public HatchLength As Integer = 50
    Public Grabbed As Boolean
    ''' <summary>
    ''' Distance from the slider's top to the cursor at the moment of the grab, kept so that
    ''' dragging does not make the slider's top jump under the cursor.
    ''' </summary>
    Public GrabOffset As Integer
  End Class

#Region " Properties "

  Private _ColourScheme As New aiScrollColourScheme
  Private Slider As New _Slider

  ''' <summary>
  ''' Set by a mouse-down on the track region before or after the slider and cleared on MouseUp.
  ''' While set, DoScroll stops stepping once the slider reaches the cursor, and Paint shows that
  ''' region as Selected.
  ''' </summary>
  Private _ClickedAboveLeft As Boolean
  Private _ClickedBelowRight As Boolean

  Public Event ValueChanged(ByVal Sender As Object, ByVal EventArgs As EventArgs)

  ''' <summary>
  ''' All value and percentage arithmetic and each scroll step are delegated to this object; the
  ''' control itself only converts between percentages and pixels.
  ''' </summary>
  Private _ScrollController As IScrollController = New DefaultScrollController

  Private _UpButton As aiControlButton = Nothing
  Private _DownButton As aiControlButton = Nothing

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Determines if the control has up & down buttons at the top and bottom 
  ''' respectively.
  ''' </summary>
  ''' <remarks></remarks>
  ''' -----------------------------------------------------------------------------
  Public Property HasControlButtons() As Boolean
    Get
      ' The buttons are created and removed together, so either test alone gives the same answer.
      Return (_UpButton IsNot Nothing) Or (_DownButton IsNot Nothing)
    End Get
    Set(ByVal value As Boolean)
      If value = HasControlButtons Then Exit Property
      If value Then
        _UpButton = New aiControlButton
        _DownButton = New aiControlButton
        ' ButtonDown starts and ButtonUp completes the repeater for the matching direction.
        AddHandler _UpButton.ButtonDown, AddressOf _UpRepeater.Begin
        AddHandler _UpButton.ButtonUp, AddressOf _UpRepeater.Complete
        AddHandler _DownButton.ButtonDown, AddressOf _DownRepeater.Begin
        AddHandler _DownButton.ButtonUp, AddressOf _DownRepeater.Complete
        Controls.Add(_UpButton)
        Controls.Add(_DownButton)
        UpdateButtonOrientations()
      Else
        ' AddressOf on the same repeater methods yields equal delegates, so these RemoveHandler
        ' calls detach exactly what the True branch attached.
        RemoveHandler _UpButton.ButtonDown, AddressOf _UpRepeater.Begin
        RemoveHandler _UpButton.ButtonUp, AddressOf _UpRepeater.Complete
        RemoveHandler _DownButton.ButtonDown, AddressOf _DownRepeater.Begin
        RemoveHandler _DownButton.ButtonUp, AddressOf _DownRepeater.Complete
        Controls.Remove(_UpButton)
        Controls.Remove(_DownButton)
        _UpButton.Dispose()
        _DownButton.Dispose()
        _UpButton = Nothing
        _DownButton = Nothing
      End If
      ' Lays out the buttons again and repaints; TopLeftMargin and BottomRightMargin also change
      ' here, which shifts the whole logical track.
      ResizeMe(Me, EventArgs.Empty)
    End Set
  End Property

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Marks out the top left margin.
  ''' </summary>
  ''' <value>
  ''' The height of the up button, or zero if there isn't one.
  ''' </value>
  ''' <remarks></remarks>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property TopLeftMargin() As Integer
    Get
      If _UpButton Is Nothing Then Return 0
      ' The logical track starts here: slider Position 0 and LogicalMousePosition 0 both sit just
      ' past the up button. With a 16-pixel button this gives 16 + 2 = 18.
      Return _UpButton.Height + _ButtonMargin
    End Get
  End Property

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Marks out the bottom right margin.
  ''' </summary>
  ''' <value>
  ''' The hight of the down button, or zero if there isn't one.
  ''' </value>
  ''' <remarks></remarks>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property BottomRightMargin() As Integer
    Get
      If _DownButton Is Nothing Then Return 0
      ' Subtracted from the long axis to give MaximumLogicalTrackLength.
      Return _DownButton.Height + _ButtonMargin
    End Get
  End Property

  Private _Vertical As Boolean = True

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Indicates vertical or horizontal orientation.
  ''' </summary>
  ''' <remarks></remarks>
  ''' -----------------------------------------------------------------------------
  Public Property Vertical() As Boolean
    Get
      Return _Vertical
    End Get
    Set(ByVal value As Boolean)
      If _Vertical = value Then Return
      _Vertical = value
      ' Swapping width and height turns the bar on its side. When the size actually changes,
      ' Resize is raised and ResizeMe repositions the buttons.
      Me.Size = New Size(Me.Height, Me.Width)
      UpdateButtonOrientations()
      Me.Invalidate()
    End Set
  End Property

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Updates the buttons to the correct orientation for this control.
  ''' </summary>
  ''' <remarks>
  '''   The up and down buttons have the same appearence as the left and right 
  '''   buttons, just they are rotated.  This method correctly sets the arrow 
  '''   orientation.
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Private Sub UpdateButtonOrientations()
    If _UpButton IsNot Nothing Then
      If _Vertical Then
        _UpButton.Arrow.Orientation = Direction.Up
      Else
        _UpButton.Arrow.Orientation = Direction.Left
      End If
    End If
    If _DownButton IsNot Nothing Then
      If _Vertical Then
        _DownButton.Arrow.Orientation = Direction.Down
      Else
        _DownButton.Arrow.Orientation = Direction.Right
      End If
    End If
  End Sub

  ''' <summary>
  ''' Declared WithEvents, so the RangeChanged and ValueChanged handlers at the end of the class
  ''' follow whichever object Values is set to.
  ''' </summary>
  Private WithEvents _Values As IScrollValues = New DefaultScrollValues()

  Public Property Values() As IScrollValues
    Get
      Return _Values
    End Get
    Set(ByVal value As IScrollValues)
      ' Rejecting Nothing keeps _Values usable by MouseMove and by the controller's Scroll, which
      ' dereference it without checks.
      If value Is Nothing Then Throw New NullReferenceException("This property cannot be set to nothing")
      _Values = value
    End Set
  End Property

#End Region

  Protected Sub ScrollUpHandler(ByVal Sender As Object, ByVal EventArgs As EventArgs)
    DoScroll(Sender, IScrollController.ScrollDirection.Up)
  End Sub

  Protected Sub ScrollDownHandler(ByVal Sender As Object, ByVal EventArgs As EventArgs)
    DoScroll(Sender, IScrollController.ScrollDirection.Down)
  End Sub

  ''' <summary>
  ''' Button holds and track clicks both go through these repeaters; their callbacks run DoScroll
  ''' with the matching direction.
  ''' </summary>
  Dim _UpRepeater As New RepeatNotification(500, 100, AddressOf ScrollUpHandler)
  Dim _DownRepeater As New RepeatNotification(500, 100, AddressOf ScrollDownHandler)

  ''' <summary>
  ''' Called on MouseUp so that any repeat started by a track click ends when the mouse is released.
  ''' </summary>
  Private Sub StopScrolling()
    _UpRepeater.Complete()
    _DownRepeater.Complete()
  End Sub

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Translates a control source into a smooth-scrolling source and redirects.
  ''' </summary>
  ''' <param name="Sender">
  '''   It is assumed that this may either be a button or it may be a component of
  '''   what identifies a position in the scrollbar track.
  ''' </param>
  ''' <param name="Direction"></param>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Private Sub DoScroll(ByVal Sender As Object, ByVal Direction As IScrollController.ScrollDirection)
    ' Anything not recognised below, including Nothing or an arbitrary object, is treated as
    ' Other.
    Dim Source As IScrollController.ScrollSource = IScrollController.ScrollSource.Other

    Try
      If Sender IsNot Nothing Then
        If TypeOf Sender Is aiControlButton Then
          Source = IScrollController.ScrollSource.Button
          ' GoTo skips the string test, since the button case needs nothing more.
          GoTo DeterminedSource
        ElseIf TypeOf Sender Is String Then
          ' Case-insensitive prefix match. WhenTrackAboveHit and WhenTrackBelowHit start their
          ' repeaters with "Track" as the sender for this test.
          If DirectCast(Sender, String).StartsWith("track", True, Nothing) Then
            Source = IScrollController.ScrollSource.Track
          End If
        End If
      End If

    Catch ex As Exception
      Source = IScrollController.ScrollSource.Other
    End Try
DeterminedSource:
    ' Calls the overload that takes a ScrollSource, where the slider-reached-cursor check is
    ' applied.
    DoScroll(Source, Direction)
  End Sub

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Provides the mouse position in the logical coordinate system.
  ''' </summary>
  ''' <value></value>
  ''' <remarks>
  '''   <para>
  '''     Translates into the translated and revered coordinate system where the
  '''     track is always vertical and goes from top to bottom.
  '''   </para>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Private ReadOnly Property LogicalMousePosition() As Integer
    Get
      ' Reads the cursor directly rather than from an event, so that repeater callbacks and
      ' hot-spot handlers, which carry no coordinates, can use it.
      Dim P As Point = Me.PointToClient(Windows.Forms.Cursor.Position)
      Dim Y As Integer = P.Y
      If Not _Vertical Then Y = P.X
      ' The result is in the same frame as Slider.Position. For example, a cursor at client Y 60
      ' with an 18-pixel TopLeftMargin gives 42.
      Return Y - TopLeftMargin
    End Get
  End Property

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Called when ready to scroll as disired response to the control.
  ''' </summary>
  ''' <remarks>
  '''   <para>
  '''     Where the scrollbar is in an "above left" or "below right" region, the 
  '''     scrollbar will only scroll "up to" the current mouse position.
  '''   </para>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Private Sub DoScroll(ByVal Source As IScrollController.ScrollSource, ByVal Direction As IScrollController.ScrollDirection)
    ' The limit applies only while a track click is in progress; otherwise button, wheel and other
    ' sources step freely.
    If _ClickedAboveLeft Or _ClickedBelowRight Then
      Select Case Direction
        Case IScrollController.ScrollDirection.Down
          ' Stops stepping down once the slider's bottom edge is below the cursor. Example:
          ' Position 40, Length 20 and cursor 50 give 60 > 50, so no step is made.
          If Slider.Position + Slider.Length > LogicalMousePosition Then Return
        Case IScrollController.ScrollDirection.Up
          ' Stops stepping up once the slider's top edge has moved above the cursor.
          If Slider.Position < LogicalMousePosition Then Return
      End Select
    End If
    _ScrollController.Scroll(Me, Source, Direction)
  End Sub

  Private Sub aiScroll_MouseMove(ByVal eventSender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    If Not Enabled Then Exit Sub

    ' Only a drag that began with a mouse-down on the slider moves it.
    If Not Slider.Grabbed Then Exit Sub
    Dim Y As Integer = e.Y
    If Not _Vertical Then Y = e.X

    ' Keeps the grabbed point under the cursor. A cursor at 100 with TopLeftMargin 18 and
    ' GrabOffset 7 puts the slider top at 75.
    Y = Y - (TopLeftMargin + Slider.GrabOffset)
    ' Position is not clamped here. The Values setter clamps the derived value, and the next
    ' UpdateSliderPosition, on ValueChanged or in Paint, replaces this Position with one computed
    ' from that value.
    Slider.Position = Y
    ' The pixel position is first turned into a percentage of LogicalTrackLength, and the
    ' controller then maps that percentage to a value.
    _Values.Value = _ScrollController.CalcualteValueFromSliderPosition(_Values, RelativeSliderPosition)
    _ScrollController.WhenSliderDragged(Me)
    Invalidate()
    ' Refresh paints at once, so the slider follows the cursor without waiting for queued paints.
    Refresh()
  End Sub

  Private ReadOnly Property RelativeSliderPosition() As Double
    Get
      ' This is a percentage of the slider's travel, not of the whole track, so 100 means the
      ' slider's bottom touches the end of the track. Example: MaximumLogicalTrackLength 200 and
      ' Length 40 give LogicalTrackLength 160, so Position 80 gives 50.
      Return 100 * Slider.Position / LogicalTrackLength
    End Get
  End Property

#Region " Orientation Translation "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Maximum track dimensions, adjusting for control visibility.
  ''' </summary>
  ''' <value></value>
  ''' <remarks>
  '''   <para>
  '''     Size is translated into logical coordinates which are vertically displaced
  '''     so that 0 is at the far "top".
  '''   </para>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Private ReadOnly Property MaximumTrackDimensions() As Size
    Get
      ' Height is always the long axis; for a horizontal bar the client width and height are
      ' swapped.
      If _Vertical Then
        Return New Size(Me.ClientRectangle.Width, Me.ClientRectangle.Height)
      Else
        Return New Size(Me.ClientRectangle.Height, Me.ClientRectangle.Width)
      End If
    End Get
  End Property

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Maximum track length.
  ''' </summary>
  ''' <value></value>
  ''' <remarks></remarks>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property MaximumLogicalTrackLength() As Integer
    Get
      ' This is the track between the buttons. For example, a bar 220 pixels long with two
      ' 16-pixel buttons and a margin of 2 leaves 220 - 18 - 18 = 184.
      Return MaximumTrackDimensions.Height - TopLeftMargin - BottomRightMargin
    End Get
  End Property

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Determines the length of track over which the slider can move.
  ''' </summary>
  ''' <remarks>
  '''   <para>
  '''     This may change depending on other components displayed separately.
  '''   </para>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property LogicalTrackLength() As Integer
    Get
      ' Distance the slider's top can travel. It depends on Slider.Length, so UpdateSliderPosition
      ' must set Length before Position.
      Return MaximumLogicalTrackLength - Slider.Length
    End Get
  End Property

  ''' <summary>
  ''' Converts logical geometry into screen geometry. For a horizontal bar the rectangle's axes are
  ''' swapped and the gradient is turned 90 degrees, so it runs across the bar as it does when the
  ''' bar is vertical.
  ''' </summary>
  Private Sub TranslateOrientation(ByRef R As Rectangle, ByRef Colour1 As DisplayColour)
    Colour1 = Colour1.Copy()
    If Not _Vertical Then
      R = TranslateRectangle(R)
      Colour1.GradientDirection = Colour1.GradientDirection.Rotate(90)
    End If
  End Sub

  Private Function TranslateRectangle(ByVal R As Rectangle) As Rectangle
    If _Vertical Then Return R
    ' Mirrors across the diagonal: logical (2, 18, 12, 30) becomes (18, 2, 30, 12) on a horizontal
    ' bar.
    Return New Rectangle(R.Y, R.X, R.Height, R.Width)
  End Function

  Private Sub DrawFilledRectangle(ByVal g As System.Drawing.Graphics, ByVal R As Rectangle, ByVal Colour As DisplayColour)
    TranslateOrientation(R, Colour)
    Drawing.DrawFilledRectangle(g, R, Colour)
  End Sub

  Private Sub DrawRectangle(ByVal g As System.Drawing.Graphics, ByVal R As Rectangle, ByVal Colour As DisplayColour)
    TranslateOrientation(R, Colour)
    Drawing.DrawRectangle(g, R, Colour)
  End Sub

  Private Sub DrawLine(ByVal g As System.Drawing.Graphics, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal Colour As DisplayColour)
    If _Vertical Then
      Drawing.DrawLine(g, X1, Y1, X2, Y2, Colour)
    Else
      ' Applies the same axis swap as TranslateRectangle to each endpoint.
      Drawing.DrawLine(g, Y1, X1, Y2, X2, Colour)
    End If
  End Sub

#End Region

  Private Sub WhenSliderhit(ByVal HitType As HotSpot.HitType, ByVal Spot As HotSpot)
    Select Case HitType
      Case HotSpot.HitType.MouseDown
        ' The grab state drives dragging in MouseMove, the Selected slider colour in Paint, and
        ' WhenSliderReleased on MouseUp.
        Slider.Grabbed = True
        Slider.GrabOffset = LogicalMousePosition - Slider.Position
        _ScrollController.WhenSliderGrabbed(Me)
    End Select
  End Sub

  Private Sub WhenTrackAboveHit(ByVal HitType As HotSpot.HitType, ByVal Spot As HotSpot)
    Select Case HitType
      Case HotSpot.HitType.MouseDown
        _ClickedAboveLeft = True
        ' When the repeater calls back, the "Track" sender is what DoScroll(Object, ...)
        ' recognises as a track source.
        _UpRepeater.Begin("Track", EventArgs.Empty)
    End Select
  End Sub

  Private Sub WhenTrackBelowHit(ByVal HitType As HotSpot.HitType, ByVal Spot As HotSpot)
    Select Case HitType
      Case HotSpot.HitType.MouseDown
        _ClickedBelowRight = True
        ' Same pattern as the upper region, but stepping Down and marking the lower region as
        ' clicked.
        _DownRepeater.Begin("Track", EventArgs.Empty)
    End Select
  End Sub

  Private Sub aiScroll_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    ' Ends every repeat and drag on release; the release notification is sent only when a grab was
    ' actually in progress.
    StopScrolling()
    If Slider.Grabbed Then _ScrollController.WhenSliderReleased(Me)
    _ClickedAboveLeft = False
    _ClickedBelowRight = False
    Slider.Grabbed = False
  End Sub

#Region " AddHotSpot Override "

  Protected Overrides Sub AddHotSpot(ByVal Location As System.Drawing.Rectangle, ByVal AssociatedWith As Object, Optional ByVal Action As HotSpot.HitHandler = Nothing, Optional ByVal Selectable As Boolean = False, Optional ByVal TransparentParameter As Object = Nothing)
    ' Callers in Paint pass logical rectangles. Translating them here keeps hit testing aligned
    ' with what the Draw helpers put on screen.
    MyBase.AddHotSpot(TranslateRectangle(Location), AssociatedWith, Action, Selectable, TransparentParameter)
  End Sub

#End Region

  Private Sub aiScroll_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
    Dim Direction As IScrollController.ScrollDirection = IScrollController.ScrollDirection.Up
    If e.Delta < 0 Then Direction = IScrollController.ScrollDirection.Down
    DoScroll(IScrollController.ScrollSource.MouseWheel, Direction)
  End Sub

  Private Sub aiScroll_Paint(ByVal eventSender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
    Dim g As Graphics = e.Graphics
    ' Hot spots are rebuilt on every paint because the slider and track regions move with the
    ' value.
    ClearHotSpots()

    Dim _ScrollBarState As DisplayState = DisplayState.Normal
    If Not Enabled Then
      _ScrollBarState = DisplayState.Disabled
    ElseIf IsMouseOver Then
      _ScrollBarState = DisplayState.HotTracked
    End If

    Dim SliderState As DisplayState = DisplayState.Normal
    If Not Enabled Then
      SliderState = DisplayState.Disabled
    ElseIf Slider.Grabbed Then
      SliderState = DisplayState.Selected
    ElseIf HotItem IsNot Nothing AndAlso HotItem.AssociatedWith Is Slider Then
      SliderState = DisplayState.HotTracked
    End If

    Dim TopLeft As Integer = TopLeftMargin
    Dim BottomRight As Integer = BottomRightMargin

    Dim TrackDimensions As Size = MaximumTrackDimensions
    ' Recomputes the slider's pixels from the current value before any rectangle uses them; this
    ' also overrides any unclamped Position left behind by a drag.
    UpdateSliderPosition()

    ' The slider is inset by _ButtonMargin on both sides across the track.
    Dim SliderR As New Rectangle(_ButtonMargin, TopLeft + Slider.Position, TrackDimensions.Width - 2 * _ButtonMargin, Slider.Length)
    ' Associating the hot spot with the Slider object lets the HotItem test at the start of Paint
    ' recognise when the cursor is over the slider.
    AddHotSpot(SliderR, Slider, AddressOf WhenSliderhit)

    Dim UpState As DisplayState = DisplayState.Normal
    If Not Enabled Then
      UpState = DisplayState.Disabled
    ElseIf _ClickedAboveLeft Then
      UpState = DisplayState.Selected
    ElseIf IsMouseOver Then
      UpState = DisplayState.HotTracked
    End If

    ' The region above runs from the control's top edge to the middle of the slider. Example:
    ' TopLeft 18, Position 40 and Length 20 give a height of 18 + 40 + 10 = 68.
    Dim AboveR As New Rectangle(0, 0, TrackDimensions.Width, Slider.Position + Slider.Length \ 2 + TopLeft)
    DrawFilledRectangle(g, AboveR, _ColourScheme(UpState))
    AddHotSpot(AboveR, Nothing, AddressOf WhenTrackAboveHit)


    Dim DownState As DisplayState = DisplayState.Normal
    If Not Enabled Then
      DownState = DisplayState.Disabled
    ElseIf _ClickedBelowRight Then
      DownState = DisplayState.Selected
    ElseIf IsMouseOver Then
      DownState = DisplayState.HotTracked
    End If

    ' The region below starts at the middle of the slider; with the same numbers it begins at 68.
    Dim BelowR As New Rectangle(0, TopLeft + Slider.Position + Slider.Length \ 2, TrackDimensions.Width, TrackDimensions.Height - Slider.Position - TopLeft)
    AddHotSpot(BelowR, Nothing, AddressOf WhenTrackBelowHit)
    DrawFilledRectangle(g, BelowR, _ColourScheme(DownState))

    ' Drawn after both track halves so that their fills do not cover the border.
    DrawRectangle(g, New Rectangle(0, 0, TrackDimensions.Width, TrackDimensions.Height), _ColourScheme.TrackBorder(_ScrollBarState))
    ' NB. This depends on the track border state
    If Enabled Then
      With _ColourScheme
        ' The slider is drawn last, over the halves of the track regions that extend into it.
        DrawFilledRectangle(g, SliderR, .Foreground(SliderState))
        DrawRectangle(g, SliderR, .Border(SliderState))
      End With
      If Slider.HatchMarks > 0 Then

        Dim fg As New DisplayColour(_ColourScheme.Foreground(SliderState))
        ' Reversing the gradient makes the hatch lines shade opposite to the slider face.
        fg.GradientDirection = fg.GradientDirection.Opposite()
        Dim Border As New DisplayColour(_ColourScheme.Border(SliderState))
        Border.GradientDirection = Border.GradientDirection.Opposite()

        ' Example: a slider 14 pixels wide with HatchLength 50 gives (14 - 2) * 50 / 100 = 6
        ' pixels per line.
        Dim HatchLength As Integer = (SliderR.Right - SliderR.Left - 2) * Slider.HatchLength / 100
        ' Starts HatchMarks pixels above the centre, so lines spaced two apart straddle it. A
        ' centre of 115 with 4 marks puts lines at 111, 113, 115 and 117.
        Dim HatchTop As Integer = (SliderR.Top + SliderR.Bottom) / 2 - Slider.HatchMarks
        Dim HatchCentreX As Integer = (SliderR.Left + SliderR.Right) / 2

        For i As Integer = 0 To Slider.HatchMarks - 1
          DrawLine(g, HatchCentreX - HatchLength / 2, HatchTop + 2 * i, HatchCentreX + HatchLength / 2, HatchTop + 2 * i, fg)
          ' Each mark pairs a foreground line with a Border-coloured line shifted one pixel along
          ' and one pixel across.
          DrawLine(g, HatchCentreX - HatchLength / 2 + 1, HatchTop + 2 * i + 1, HatchCentreX + HatchLength / 2 + 1, HatchTop + 2 * i + 1, Border)
        Next

      End If

    End If
  End Sub

  Private Sub UpdateSliderPosition()
    Dim RelativePosition As Double = 0
    Dim RelativeLength As Double = 50
    ' Starts from 0 and 50 in case a controller leaves the ByRef arguments unchanged.
    _ScrollController.CalculateSliderPositionAndDimensions(_Values, RelativePosition, RelativeLength)
    ' Clamped again here, since any controller implementation may return percentages outside these
    ' ranges.
    If RelativePosition < 0 Then
      RelativePosition = 0
    ElseIf RelativePosition > 100 Then
      RelativePosition = 100
    End If
    If RelativeLength < 5 Then
      RelativeLength = 5
    ElseIf RelativeLength > 95 Then
      RelativeLength = 95
    End If
    With Slider
      ' Length is computed first because LogicalTrackLength, used for Position, subtracts it.
      ' Example: a 200-pixel track and RelativeLength 5 give 10, which is raised to the 15-pixel
      ' minimum. LogicalTrackLength is then 185, and RelativePosition 50 gives 92.5, stored as 92
      ' by VB's round-half-to-even conversion.
      .Length = RelativeLength * MaximumLogicalTrackLength / 100
      If .Length < 15 Then .Length = 15
      .Position = RelativePosition * LogicalTrackLength / 100
    End With
  End Sub

  ''' <summary>
  ''' Gap in pixels between the control's edge and the buttons or slider; it is also added to each
  ''' button's size when the margins are computed.
  ''' </summary>
  Private _ButtonMargin As Integer = 2

  Private Sub ResizeMe(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
    Dim TrackDimensions As Size = MaximumTrackDimensions

    ' The buttons are square, with sides equal to the bar's cross width less both margins; for
    ' example, a vertical bar 20 wide gets 16 by 16 buttons.
    Dim ButtonDimensions As New Size(TrackDimensions.Width - 2 * _ButtonMargin, MaximumTrackDimensions.Width - 2 * _ButtonMargin)

    If _UpButton IsNot Nothing Then
      With _UpButton
        .Left = _ButtonMargin
        .Top = _ButtonMargin
        .Size = ButtonDimensions
      End With
    End If
    If _DownButton IsNot Nothing Then
      With _DownButton
        ' The down button sits at the far end of whichever axis is the long one.
        If _Vertical Then
          .Left = _ButtonMargin
          .Top = Me.Height - ButtonDimensions.Height - _ButtonMargin
        Else
          .Left = Me.Width - ButtonDimensions.Width - _ButtonMargin
          .Top = _ButtonMargin
        End If
        .Size = ButtonDimensions
      End With
    End If
    Invalidate()
  End Sub

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)

    ' Update border styles.
    Me.UpdateStyles()
  End Sub

  Private Sub aiScroll_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
    ' Lays out the buttons again whenever the control is shown; ResizeMe ignores its arguments, so
    ' Nothing is passed.
    If Visible Then
      ResizeMe(Nothing, Nothing)
    End If
  End Sub

#Region " Notification "

  Protected Sub NotifyValueChanged()
    RaiseEvent ValueChanged(Me, EventArgs.Empty)
  End Sub

#End Region

  ''' <summary>
  ''' A new range, span or orientation changes both the slider's length and its position, so they
  ''' are recomputed and the control is repainted.
  ''' </summary>
  Private Sub _Values_RangeChanged(ByVal Sender As Object, ByVal EventArgs As System.EventArgs) Handles _Values.RangeChanged
    UpdateSliderPosition()
    Invalidate()
  End Sub

  ''' <summary>
  ''' Each value change, whether from dragging, scrolling or outside code, is raised again as this
  ''' control's ValueChanged after the slider has been recomputed.
  ''' </summary>
  Private Sub _Values_ValueChanged(ByVal Sender As Object, ByVal EventArgs As System.EventArgs) Handles _Values.ValueChanged
    UpdateSliderPosition()
    NotifyValueChanged()
    Invalidate()
  End Sub

End Class
End Namespace
