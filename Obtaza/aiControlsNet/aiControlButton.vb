' Draws a hot-tracking push button that shows either a centred arrow or a single line of text,
' coloured by display state. Left-button mouse down marks the button depressed and raises
' ButtonDown. Release raises ButtonUp if it was depressed, and then ButtonClick only if the cursor
' is still over the control. Property setters, resizes, mouse leave and arrow attribute changes
' all invalidate the control so Paint redraws from the current state. Nested EventArgs classes
' carry key, mouse and click data.
Imports System.Windows.Forms
Imports System.Drawing
Imports Obtaza.aiLibrary.Collections
Namespace aiControlsNet
<System.Drawing.ToolboxBitmap(GetType(aiControlButton), "aiControlButton.ToolboxBitmap")> Public Class aiControlButton
    Inherits aiHotTrackingControl
    Implements IButtonNotifications

    ''' <summary>
    ''' Nothing in this class reassigns this field, so Paint draws the arrow whenever GetArrowStyle
    ''' returned an object and falls back to text only when it returned Nothing.
    ''' </summary>
    Private _ArrowStyle As ArrowStyle = ArrowStyle.GetArrowStyle(ArrowStyle.Style.ScrollButtonArrow)
    ''' <summary>
    ''' Declared WithEvents so the Changed handler follows whatever object the Arrow property
    ''' assigns.
    ''' </summary>
    Private WithEvents _ArrowAttr As New ArrowStyleAttributes
    Private _ColourScheme As New aiControlButtonColourScheme
    Protected _Depressed As Boolean = False
    Private _BorderWidth As Integer = 1
    Private _BorderMargin As Integer = 1
    Private _Text As String = ""

    Public Event ButtonClick As IButtonNotifications.ButtonClickEventHandler Implements IButtonNotifications.ButtonClick
    Public Event ButtonDown As IButtonNotifications.ButtonDownEventHandler Implements IButtonNotifications.ButtonDown
    Public Event ButtonUp As IButtonNotifications.ButtonUpEventHandler Implements IButtonNotifications.ButtonUp

    Public Property Arrow() As ArrowStyleAttributes
        Get
            Return _ArrowAttr
        End Get
        Set(ByVal value As ArrowStyleAttributes)
            ' Nothing is ignored and the current attributes are kept, so Paint always has
            ' attributes to pass to the arrow style.
            If value Is Nothing Then Exit Property
            _ArrowAttr = value
        End Set
    End Property

    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            ' Clamped to the range 0 to 1: for example, 3 becomes 1 and -2 becomes 0.
            If value > 1 Then value = 1
            If value < 0 Then value = 0
            _BorderWidth = value
            Me.Invalidate()
        End Set
    End Property

    Public Property BorderMargin() As Integer
        Get
            Return _BorderMargin
        End Get
        Set(ByVal value As Integer)
            ' Negative values are ignored but the control is still invalidated.
            If value >= 0 Then _BorderMargin = value
            Me.Invalidate()
        End Set
    End Property

    Public Property ColourScheme() As aiControlButtonColourScheme
        Get
            Return _ColourScheme
        End Get
        Set(ByVal value As aiControlButtonColourScheme)
            ' Paint reads this scheme on every repaint, so the value assigned must not be Nothing.
            _ColourScheme = value
            Me.Invalidate()
        End Set
    End Property

    Public ReadOnly Property IsButtonDepressed() As Boolean
        Get
            Return _Depressed
        End Get
    End Property

    ''' <summary>
    ''' Disabled controls and buttons other than the left one are ignored, so right-clicks never
    ''' depress the button.
    ''' </summary>
    Protected Overridable Sub WhenMouseDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Not Me.Enabled Then Exit Sub
        If eventArgs.Button <> MouseButtons.Left Then Exit Sub
        ' Set before raising ButtonDown so handlers that read IsButtonDepressed see the pressed
        ' state.
        _Depressed = True
        NotifyButtonDown()
        Me.Invalidate()
    End Sub

    Protected Overridable Sub WhenMouseUp(ByVal eventSender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Not Me.Enabled Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub
        ' ButtonUp is raised only for a release that matches an earlier depress.
        If _Depressed Then
            _Depressed = False
            NotifyButtonUp()
        Else
            _Depressed = False
        End If
        Me.Invalidate()
        ' The click test uses the cursor's current screen position converted to client
        ' coordinates. Dragging off the control before releasing cancels the click, while the
        ' button still returns to its raised look.
        If Not Me.ClientRectangle.Contains(Me.PointToClient(Cursor.Position)) Then Exit Sub
        NotifyButtonClick()
    End Sub

    ''' <summary>
    ''' Repaints so the hot-tracked look is dropped once the pointer leaves.
    ''' </summary>
    Protected Overridable Sub WhenMouseLeave(ByVal Sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        Me.Invalidate()
    End Sub

    Protected Sub NotifyButtonUp()
        RaiseEvent ButtonUp(Me, EventArgs.Empty)
    End Sub

    Protected Sub NotifyButtonDown()
        RaiseEvent ButtonDown(Me, EventArgs.Empty)
    End Sub

    Protected Sub NotifyButtonClick()
        RaiseEvent ButtonClick(Me, EventArgs.Empty)
    End Sub

    <System.ComponentModel.Bindable(True), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), System.ComponentModel.Browsable(True)> _
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Me.Invalidate()
        End Set
    End Property

    Private Sub aiControlButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim g As Graphics = e.Graphics
        ' Priority is Disabled, then Selected while depressed, then HotTracked under the mouse,
        ' then Normal.
        Dim State As DisplayState = DisplayState.Normal
        If Not Me.Enabled Then
            State = DisplayState.Disabled
        ElseIf _Depressed Then
            State = DisplayState.Selected
        ElseIf IsMouseOver Then
            State = DisplayState.HotTracked
        End If
        Drawing.DrawXPStyleBackground(g, Me.ClientRectangle, _ColourScheme.Foreground(State), _ColourScheme.Border(State))
        If Not _ArrowStyle Is Nothing Then
            With _ArrowStyle
                ' The arrow is centred with integer division; for example, a 21 by 15 control
                ' centres it at (10, 7).
                .Paint(New Point(Me.Width \ 2, Me.Height \ 2), _ArrowAttr, State, _ColourScheme, Me, g)
            End With
        ElseIf Not _Text Is Nothing AndAlso _Text.Length > 0 Then
            ' Text is drawn on one line, centred both ways and cut with an ellipsis when it is too
            ' wide.
            TextRenderer.DrawText(g, _Text, Me.Font, New Rectangle(0, 0, Me.Width, Me.Height), _ColourScheme.Text(State), TextFormatFlags.HorizontalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis)
        End If
    End Sub

    Private Sub aiControlButton_Resize(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
        Me.Invalidate()
    End Sub

    Private Sub _ArrowAttr_Changed(ByVal Sender As Object, ByVal E As System.EventArgs) Handles _ArrowAttr.Changed
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' The nested argument classes are plain data holders; their constructors only copy the ByRef
    ''' arguments into public fields and never write back to them.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("aiEventEventArgs_NET.aiEventEventArgs")> Public NotInheritable Class aiEventEventArgs
        Inherits System.EventArgs
        Public Name_Renamed As String
        Public Value As Object
        Public Sub New(ByRef Name_Renamed As String, ByRef Value As Object)
            MyBase.New()
            Me.Name_Renamed = Name_Renamed
            Me.Value = Value
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("KeyUpEventArgs_NET.KeyUpEventArgs")> Public NotInheritable Class KeyUpEventArgs
        Inherits System.EventArgs
        Public KeyCode As Short
        Public Shift As Short
        Public Sub New(ByRef KeyCode As Short, ByRef Shift As Short)
            MyBase.New()
            Me.KeyCode = KeyCode
            Me.Shift = Shift
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("KeyPressEventArgs_NET.KeyPressEventArgs")> Public NotInheritable Class KeyPressEventArgs
        Inherits System.EventArgs
        Public KeyAscii As Short
        Public Sub New(ByRef KeyAscii As Short)
            MyBase.New()
            Me.KeyAscii = KeyAscii
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("KeyDownEventArgs_NET.KeyDownEventArgs")> Public NotInheritable Class KeyDownEventArgs
        Inherits System.EventArgs
        Public KeyCode As Short
        Public Shift As Short
        Public Sub New(ByRef KeyCode As Short, ByRef Shift As Short)
            MyBase.New()
            Me.KeyCode = KeyCode
            Me.Shift = Shift
        End Sub
    End Class

    ''' <summary>
    ''' OnControl is stored alongside the position and is not computed here.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("MouseUpEventArgs_NET.MouseUpEventArgs")> Public NotInheritable Class MouseUpEventArgs
        Inherits System.EventArgs
        Public Button As Short
        Public Shift As Short
        Public X As Single
        Public Y As Single
        Public OnControl As Boolean
        Public Sub New(ByRef Button As Short, ByRef Shift As Short, ByRef X As Single, ByRef Y As Single, ByRef OnControl As Boolean)
            MyBase.New()
            Me.Button = Button
            Me.Shift = Shift
            Me.X = X
            Me.Y = Y
            Me.OnControl = OnControl
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("MouseDownEventArgs_NET.MouseDownEventArgs")> Public NotInheritable Class MouseDownEventArgs
        Inherits System.EventArgs
        Public Button As Short
        Public Shift As Short
        Public X As Single
        Public Y As Single
        Public Sub New(ByRef Button As Short, ByRef Shift As Short, ByRef X As Single, ByRef Y As Single)
            MyBase.New()
            Me.Button = Button
            Me.Shift = Shift
            Me.X = X
            Me.Y = Y
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("MouseMoveEventArgs_NET.MouseMoveEventArgs")> Public NotInheritable Class MouseMoveEventArgs
        Inherits System.EventArgs
        Public Button As Short
        Public Shift As Short
        Public X As Single
        Public Y As Single
        Public OnControl As Boolean
        Public Sub New(ByRef Button As Short, ByRef Shift As Short, ByRef X As Single, ByRef Y As Single, ByRef OnControl As Boolean)
            MyBase.New()
            Me.Button = Button
            Me.Shift = Shift
            Me.X = X
            Me.Y = Y
            Me.OnControl = OnControl
        End Sub
    End Class

    ''' <summary>
    ''' Repeat is passed by value, unlike the other argument classes.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("ClickEventArgs_NET.ClickEventArgs")> Public NotInheritable Class ClickEventArgs
        Inherits System.EventArgs
        Public Repeat As Boolean
        Public Sub New(ByVal Repeat As Boolean)
            MyBase.New()
            Me.Repeat = Repeat
        End Sub
    End Class

End Class
End Namespace
