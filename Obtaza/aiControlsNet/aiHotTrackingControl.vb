' Tracks the mouse over rectangular hot spots registered by a derived control and turns mouse
' events into hover, press, release, click and selection notifications. The MouseMove, MouseDown
' and MouseUp handlers each route coordinates through Hit. Hit finds the hot spot under the
' pointer, updates HotItem and invokes that hot spot's Action callback. A click is reported only
' when the button is released over a hot spot tied to the same object it was pressed on, which is
' remembered at MouseDown. Hover and button changes trigger repaints.
Namespace aiControlsNet

Public Class aiHotTrackingControl

  Dim _HotSpots As New List(Of HotSpot)
  Dim _HotItem As HotSpot = Nothing
  Dim _IsMouseOver As Boolean = False
  Dim _IsMouseDown As Boolean = False
  Dim _MouseDownOnObject As Object = Nothing
  Dim _SelectedItem As Object = Nothing
  Dim _Selectable As Boolean = True


  Private Enum HitAction
    MouseMove
    MouseUp
    MouseDown
  End Enum
  Protected Property Selectable() As Boolean
    Get
      Return _Selectable
    End Get
    Set(ByVal value As Boolean)
      _Selectable = value
      ' Turning selection off also drops the current selection and repaints, and turning it back
      ' on leaves nothing selected.
      If Not _Selectable Then
        _SelectedItem = Nothing
        Invalidate()
      End If
    End Set
  End Property
  Protected ReadOnly Property IsMouseOver() As Boolean
    Get
      Return _IsMouseOver
    End Get
  End Property
  Protected ReadOnly Property IsMouseDown() As Boolean
    Get
      Return _IsMouseDown
    End Get
  End Property

  Private Sub aiHotTrackingControl_MouseEnter(ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles Me.MouseEnter
    _IsMouseOver = True
    Invalidate()
  End Sub

  Private Sub aiHotTrackingControl_MouseLeave(ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles Me.MouseLeave
    _IsMouseOver = False
    HotItem = Nothing
    Invalidate()
  End Sub

  Protected Property HotItem() As HotSpot
    Get
      Return _HotItem
    End Get
    Set(ByVal value As HotSpot)
      ' The comparison is by reference, so re-setting the same hot spot does not repaint and mouse
      ' moves within one hot spot cause no redraws.
      If _HotItem Is value _
      Then Exit Property
      _HotItem = value
      Invalidate()
    End Set
  End Property

  Protected Property SelectedItem() As Object
    Get
      ' While selection is disabled the getter reports nothing and the setter ignores writes. The
      ' setter does not repaint.
      If Not _Selectable Then Return Nothing
      Return _SelectedItem
    End Get
    Set(ByVal value As Object)
      If Not _Selectable Then Exit Property
      If _SelectedItem Is value _
      Then Exit Property
      _SelectedItem = value
    End Set
  End Property

  Private Sub Hit(ByVal X As Integer, ByVal Y As Integer, _
    ByVal Type As HitAction)
    Dim Hit As HotSpot = HitTest(X, Y)
    If Hit Is Nothing Then
      HotItem = Nothing
      ' Pressing or releasing outside every hot spot forgets the pressed object, so a later
      ' release cannot complete a click that started elsewhere.
      If Type <> HitAction.MouseMove Then _MouseDownOnObject = Nothing
      Exit Sub
    End If
    HotItem = Hit
    Select Case Type
      Case HitAction.MouseDown
        _MouseDownOnObject = Hit.AssociatedWith
        If Hit.Action IsNot Nothing _
          Then Hit.Action.Invoke(HotSpot.HitType.MouseDown, Hit)

      Case HitAction.MouseUp
        If Hit.Action IsNot Nothing _
        Then Hit.Action.Invoke(HotSpot.HitType.MouseUp, Hit)
        ' Objects are compared by reference. The MouseUp callback has already run at this point,
        ' and the selection is updated before Click fires.
        If Hit.AssociatedWith Is _MouseDownOnObject Then
          If Hit.Selectable Then
            SelectedItem = Hit.AssociatedWith
          End If
          If Hit.Action IsNot Nothing _
            Then Hit.Action.Invoke(HotSpot.HitType.Click, Hit)
        End If
        _MouseDownOnObject = Nothing

    End Select

  End Sub

  Protected Function HitTest(ByVal X As Integer, _
  ByVal Y As Integer) As HotSpot
    ' Hot spots are checked in the order they were added, so where they overlap the earliest one
    ' wins. Contains includes the left and top edges but excludes the right and bottom edges.
    For Each HotSpot In _HotSpots
      If HotSpot.Location.Contains(X, Y) _
      Then Return HotSpot
    Next
    Return Nothing
  End Function

  Private Sub aiHotTrackingControl_MouseMove(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

    Hit(e.X, e.Y, HitAction.MouseMove)
  End Sub

  Private Sub aiHotTrackingControl_MouseDown(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

    Hit(e.X, e.Y, HitAction.MouseDown)
    ' The flag is set after Hit, so callbacks run during a press still see the previous value.
    _IsMouseDown = True
    Invalidate()
  End Sub

  Private Sub aiHotTrackingControl_MouseUp(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

    Hit(e.X, e.Y, HitAction.MouseUp)
    _IsMouseDown = False
    Invalidate()
  End Sub

  Protected Sub ClearHotSpots()
    _HotSpots.Clear()
  End Sub

  Protected Sub AddHotSpot(ByVal Left As Integer, ByVal Right As Integer, _
         ByVal Top As Integer, ByVal Bottom As Integer, _
         ByVal AssociatedWith As Object, _
Optional ByVal Action As HotSpot.HitHandler = Nothing, _
Optional ByVal Selectable As Boolean = False, _
Optional ByVal TransparentParameter As Object = Nothing)
    ' The parameter order is Left, Right, Top, Bottom. Empty or inverted ranges add nothing, for
    ' example Left 10 with Right 10.
    If Left >= Right Then Exit Sub
    If Top >= Bottom Then Exit Sub
    _HotSpots.Add(New HotSpot(Rectangle.FromLTRB(Left, Top, Right, Bottom), AssociatedWith, Action, _
                 Selectable, TransparentParameter))
  End Sub

  Protected Overridable Sub AddHotSpot(ByVal Location As Rectangle, _
        ByVal AssociatedWith As Object, _
Optional ByVal Action As HotSpot.HitHandler = Nothing, _
Optional ByVal Selectable As Boolean = False, _
Optional ByVal TransparentParameter As Object = Nothing)
    ' Empty rectangles are skipped because they could never contain a point.
    If Location.Width <= 0 Then Exit Sub
    If Location.Height <= 0 Then Exit Sub
    _HotSpots.Add(New HotSpot(Location, AssociatedWith, Action, _
                 Selectable, TransparentParameter))
  End Sub

End Class

End Namespace
