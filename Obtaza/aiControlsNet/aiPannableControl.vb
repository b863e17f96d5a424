' Hosts a vertical and a horizontal scroll bar and pans the content that a derived class draws in
' PaintContents. The constructor creates both bars. Load configures them, adds them as child
' controls and attaches change handlers that repaint. ResizeMe positions the bars, shows only the
' enabled ones and sets each span to the visible extent. Each paint passes the negated scroll
' values as offsets, then uses the content size that PaintContents returns to set each bar's
' maximum and enabled state. The CanScroll flags decide both bar visibility and how much of the
' control is paintable.
Namespace aiControlsNet

Public Class aiPannableControl
  Const cDefaultScrollWidth = 20
  Protected _VScroll As aiScroll
  Protected _HScroll As aiScroll
  Dim _CanScrollVertically As Boolean = False
  Dim _CanScrollHorizontally As Boolean = False

  Private Sub WhenScrollValuesChange(ByVal Sender As Object, _
                ByVal e As System.EventArgs)
    Invalidate()
  End Sub

  Public Property CanScrollVertically() As Boolean
    Get
      Return _CanScrollVertically
    End Get
    Set(ByVal value As Boolean)
      ' Relies on the bar already existing, which the constructor ensures, and redoes the layout
      ' immediately.
      _CanScrollVertically = value
      _VScroll.Visible = value
      ResizeMe(Nothing, Nothing)
    End Set
  End Property

  Public Property CanScrollHorizontally() As Boolean
    Get
      Return _CanScrollHorizontally
    End Get
    Set(ByVal value As Boolean)
      _CanScrollHorizontally = value
      _HScroll.Visible = value
      ResizeMe(Nothing, Nothing)
    End Set
  End Property

  Private Sub aiPannableControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    If _VScroll Is Nothing Then _VScroll = New aiScroll
    With _VScroll
      .Vertical = True
      .Width = cDefaultScrollWidth
      .HasControlButtons = True

      .Visible = True

      With .Values
        .MinimumValue = 0
        .Orientation = IScrollValues.ScrollValueOrientation.MaximumAtBottomRight
        ' The starting maximum is the control height, and the first paint replaces it with the
        ' content height.
        .MaximumValue = Height
        .Value = 0
      End With

    End With
    Me.Controls.Add(_VScroll)
    AddHandler _VScroll.ValueChanged, AddressOf WhenScrollValuesChange

    With _HScroll
      .Vertical = False
      .Height = cDefaultScrollWidth
      .HasControlButtons = True

      .Visible = True

      With .Values
        .MinimumValue = 0
        .MaximumValue = Width
        .Orientation = IScrollValues.ScrollValueOrientation.MaximumAtBottomRight
        .Value = 0
      End With

    End With
    Me.Controls.Add(_HScroll)
    AddHandler _HScroll.ValueChanged, AddressOf WhenScrollValuesChange

  End Sub

  Private Sub aiPannableControl_Paint(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    'The PaintContents method should paint the item, or items 
    'at the given offsets. It should also return the total area 
    ' taken to paint. (This is used to set the scroll bar ranges.)
    Dim ItemArea As Size = PaintContents(New Rectangle(0, 0, PaintableWidth, PaintableHeight), _
             -CInt(_VScroll.Values.Value), -CInt(_HScroll.Values.Value), sender, e)

    If _VScroll IsNot Nothing Then
      Dim Size As Integer = ItemArea.Height
      ' The maximum is kept at 1 or more, so empty content still gives a valid range.
      If Size < 1 Then Size = 1
      With _VScroll
        .Values.MaximumValue = Size
        ' A bar stays enabled while it is scrolled away from zero, so the user can scroll back
        ' after the content shrinks. For example, content 500 high in a 300-high view enables the
        ' bar, while content 200 high at value 0 disables it.
        .Enabled = .Values.Value > 0 Or ItemArea.Height > PaintableHeight
      End With
    End If

    If _HScroll IsNot Nothing Then
      Dim Size As Integer = ItemArea.Width
      If Size < 1 Then Size = 1
      With _HScroll
        .Values.MaximumValue = Size
        .Enabled = .Values.Value > 0 Or ItemArea.Width > PaintableWidth
      End With
    End If

  End Sub

  Protected ReadOnly Property PaintableWidth() As Integer
    Get
      ' Only the vertical bar's width is subtracted, and only when vertical scrolling is on.
      If _CanScrollVertically _
      Then Return Width - _VScroll.Width
      Return Width
    End Get
  End Property

  Protected ReadOnly Property PaintableHeight() As Integer
    Get
      If _CanScrollHorizontally _
      Then Return Height - _HScroll.Height
      Return Height
    End Get
  End Property

  Protected Overridable Function PaintContents(ByVal Bounds As Rectangle, ByVal YOffset As Integer, _
    ByVal XOffset As Integer, ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) As Size

    ' Draws a 10 by 10 red square at 100,100 shifted by the offsets and reports a 300 by 5000
    ' content size. That size drives the scroll ranges, so an override returns its own extent.
    Dim Area As Rectangle = New Rectangle(100 + XOffset, 100 + YOffset, 10, 10)
    Drawing.DrawFilledRectangle(e.Graphics, Area, _
                 New DisplayColour(System.Drawing.Color.Red))
    Return New Size(300, 5000)

  End Function

  Private Sub ResizeMe(ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles Me.Resize
    If _VScroll IsNot Nothing AndAlso _CanScrollVertically Then
      If _HScroll IsNot Nothing AndAlso _CanScrollHorizontally Then
        ' With both bars on a 200 by 150 control and 20-pixel bars, the vertical bar sits at left
        ' 179 with height 129, and the horizontal bar sits at top 129 with width 179, which leaves
        ' the corner clear.
        With _VScroll
          .Top = 0
          .Left = Width - .Width - 1
          .Height = Height - _HScroll.Height - 1
          'turning this off allows resizing of the scroll
          .Width = cDefaultScrollWidth
        End With
        With _HScroll
          .Left = 0
          .Top = Height - .Height - 1
          .Width = Width - _VScroll.Width - 1
          'turning this off allows resizing of the scroll
          .Height = cDefaultScrollWidth
        End With
      Else
        With _VScroll
          .Top = 0
          .Left = Width - .Width - 1
          .Height = Height - 1
          'turning this off allows resizing of the scroll
          .Width = cDefaultScrollWidth
        End With
      End If
    ElseIf _HScroll IsNot Nothing And _CanScrollHorizontally Then
      With _HScroll
        .Left = 0
        .Top = Height - .Height - 1
        .Width = Width
        'turning this off allows resizing of the scroll
        .Height = cDefaultScrollWidth
      End With
    End If
    If _VScroll IsNot Nothing Then
      _VScroll.Visible = _CanScrollVertically
      ' Span tracks the visible extent, so it always matches the area that PaintContents is given
      ' to fill.
      _VScroll.Values.Span = PaintableHeight
    End If
    If _HScroll IsNot Nothing Then
      _HScroll.Visible = _CanScrollHorizontally
      _HScroll.Values.Span = PaintableWidth
    End If
    Invalidate()

  End Sub

  Private Sub aiPannableControl_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
    ' Showing the control reruns the layout so that bar placement and visibility match the current
    ' flags.
    ResizeMe(Nothing, Nothing)
  End Sub

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    _VScroll = New aiScroll
    _HScroll = New aiScroll

  End Sub
End Class

End Namespace
