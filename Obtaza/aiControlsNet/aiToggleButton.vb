' Turns the control button into a toggle: a left press followed by a release inside the button
' flips IsButtonDepressed, which then reports ButtonDown or ButtonUp and then a click.
Namespace aiControlsNet
Partial Public Class aiToggleButton
  Inherits aiControlButton

  Public Sub New()

    MyBase.New()

    'The InitializeComponent() call is required for Windows Forms designer support.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

#Region " Properties "

  ''' <summary>
  ''' Set only by a left-button press while the button is enabled; MouseUp ignores a release that
  ''' was not preceded by one.
  ''' </summary>
  Private _MouseDownOnButton As Boolean = False

#End Region

  ''' <summary>
  '''   Shadow.
  ''' </summary>
  ''' <remarks></remarks>
  Public Shadows Property IsButtonDepressed() As Boolean
    Get
      Return _Depressed
    End Get
    Set(ByVal value As Boolean)
      If _Depressed = value Then Exit Property
      _Depressed = value
      ' Each real state change raises ButtonDown or ButtonUp and then ButtonClick; setting the
      ' same value raises nothing.
      If value Then
        NotifyButtonDown()
      Else
        NotifyButtonUp()
      End If
      NotifyButtonClick()
      Invalidate()
    End Set
  End Property

  Protected Overrides Sub WhenMouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs)
    _MouseDownOnButton = False
    If Not Me.Enabled Then Return
    If eventArgs.Button <> Windows.Forms.MouseButtons.Left Then Return
    _MouseDownOnButton = True
    Invalidate()
  End Sub

  Protected Overrides Sub WhenMouseUp(ByVal eventSender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    If Not _MouseDownOnButton Then Exit Sub
    If Me.Enabled Then
      ' The cursor is read at release time, so moving off the button before releasing cancels the
      ' toggle.
      If Me.ClientRectangle.Contains(PointToClient(Windows.Forms.Cursor.Position)) Then
        IsButtonDepressed = Not IsButtonDepressed
        Exit Sub
      End If
    End If
  End Sub

End Class
End Namespace
