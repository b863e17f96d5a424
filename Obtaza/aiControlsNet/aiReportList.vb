' Draws a scrollable report of rows, one per non-null item in an enumerable list, with alternating
' background colours. Each row is painted by an adapter for the item, falling back to
' DefaultReportPaintAdapter, and is stacked below the previous one. Every row also registers a hot
' spot so clicks can raise ClickOnItem. PaintContents rebuilds the hot spots on each paint and
' returns the total height for the pannable base. Changes to the list or colour scheme trigger a
' repaint.
Namespace aiControlsNet
Public Class aiReportList
    Inherits aiPannableControl
    Private _Numbered As Boolean = False
    ''' <summary>
    ''' Extra pixels added to each row's height by DefaultReportPaintAdapter.
    ''' </summary>
    Private _Margin As Integer = 4
    Private WithEvents _ColourScheme As New aiReportListColourScheme
    Private WithEvents _List As aiLibrary.Collections.AIEnumerable = New aiLibrary.Collections.ChangableList(Of Object)
    ''' <summary>
    ''' One PaintArguments object is shared by all rows; PaintItem overwrites its font, state and
    ''' colours before each row is painted.
    ''' </summary>
    Private _Info As New PaintArguments(_ColourScheme)
    Public Delegate Sub ClickOnItemEventHandler(ByVal Item As Object)
    Public Event ClickOnItem As ClickOnItemEventHandler
    Public Property List As aiLibrary.Collections.AIEnumerable
        Get
            Return _List
        End Get
        Set(ByVal value As aiLibrary.Collections.AIEnumerable)
            _List = value
            Invalidate()
        End Set
    End Property
    Public Shadows Property Selectable As Boolean
        Get
            Return MyBase.Selectable
        End Get
        Set(ByVal value As Boolean)
            MyBase.Selectable = value
        End Set
    End Property
    Public Property ItemMargin As Integer
        Get
            Return _Margin
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            _Margin = value
            Me.Invalidate()
        End Set
    End Property
    Public Overloads Property SelectedItem() As Object
        Get
            Return MyBase.SelectedItem
        End Get
        Set(ByVal value As Object)
            MyBase.SelectedItem = value
        End Set
    End Property
    Public Property Numbered As Boolean
        Get
            Return _Numbered
        End Get
        Set(ByVal value As Boolean)
            _Numbered = value
            Me.Invalidate()
        End Set
    End Property
    Public Function GetListItemInterface(ByVal Item As Object) As IListItem
        Dim Out As IListItem = TryCast(Item, IListItem)
        If Not Out Is Nothing Then Return Out
        ' An item that implements IListItem is used directly; otherwise an adapter lookup is
        ' tried, and Nothing results when neither applies.
        Return TryCast(TryAdapter(Item, GetType(IListItem)), IListItem)
    End Function
    Private Function PaintItem(ByVal Item As Object, ByVal Index As Integer, ByVal Top As Integer, ByVal Left As Integer, ByVal Right As Integer, ByVal g As Graphics) As Integer
        _Info.Font = Me.Font
        ' Items are matched by reference with Is, so an equal but distinct object is not shown as
        ' selected or hot.
        If Not Enabled Then
            _Info.State = DisplayState.Disabled
        ElseIf Not SelectedItem Is Nothing AndAlso Item Is SelectedItem Then
            _Info.State = DisplayState.Selected
        ElseIf Not Me.HotItem Is Nothing AndAlso Item Is Me.HotItem.AssociatedWith Then
            _Info.State = DisplayState.HotTracked
        Else
            _Info.State = DisplayState.Normal
        End If
        _Info.Colour_Text = _ColourScheme.Text(_Info.State)

        Select Case _Info.State
            Case DisplayState.HotTracked, DisplayState.Selected
            Case Else
                ' Odd indexes take BackgroundOdd, so rows 0, 2 and 4 share one colour and rows 1
                ' and 3 the other.
                If Index Mod 2 Then
                    _Info.Colour_Foreground = _ColourScheme.BackgroundOdd(_Info.State)
                Else
                    _Info.Colour_Foreground = _ColourScheme.BackgroundEven(_Info.State)
                End If
        End Select

        Dim Adapter As IPaintableItem = GetPaintableInterface(Item)
        ' Items with no paint adapter take no height and get no hot spot, so they cannot be
        ' clicked.
        If Adapter Is Nothing Then Return 0
        Dim OffsetY As Integer
        Dim R As Rectangle = Adapter.Paint(Top, Left, Right, _Info, Me, g, OffsetY)
        ' The hot spot covers exactly the painted row, so the clickable area matches the row's
        ' height.
        AddHotSpot(R, Item, AddressOf WhenItemHit, True)
        Return R.Height
    End Function
    Private Sub aiReportList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Sample rows are added only at design time, and only when the list is an AIList(Of
        ' Object).
        Me.DefaultPaintAdapter = New DefaultReportPaintAdapter
        If DesignMode Then
            Dim L As aiLibrary.Collections.AIList(Of Object) = TryCast(_List, aiLibrary.Collections.AIList(Of Object))
            If Not L Is Nothing Then
                With L
                    For M As Integer = 1 To 20
                        .Add("This is item " & M)
                    Next
                End With
            End If
        End If
    End Sub
    Protected Overrides Function PaintContents(ByVal Bounds As System.Drawing.Rectangle, ByVal YOffset As Integer, ByVal XOffset As Integer, ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) As System.Drawing.Size
        Dim Out As Integer
        Dim g As Graphics = e.Graphics
        g.Clear(_ColourScheme.Background(DisplayState.Normal))
        ' Hot spots are cleared before painting so only rows drawn in this pass can be hit.
        ClearHotSpots()
        If Me.Visible AndAlso Not _List Is Nothing Then
            Dim Idx As Integer = 0
            For Each Item As Object In _List
                If Not Item Is Nothing Then
                    ' Out is the running height, and each row starts at Out plus the scroll
                    ' offset. For example, with 19-pixel rows and a YOffset of -10, the third row
                    ' is drawn at 38 - 10 = 28. Nothing entries are skipped without advancing Idx,
                    ' so they do not disturb the striping.
                    Out += PaintItem(Item, Idx, Out + YOffset, Bounds.Left, Bounds.Right, g)
                    Idx += 1
                End If
            Next
        End If
        ' The height returned is the sum of the row heights and is the content size the pannable
        ' base scrolls over.
        Return New System.Drawing.Size(Bounds.Width, Out)
    End Function
    Private Sub WhenItemHit(ByVal HitType As HotSpot.HitType, ByVal Spot As HotSpot)
        ' Only click hits raise ClickOnItem, and the argument is the item stored with the hot
        ' spot.
        If HitType = Obtaza.aiControlsNet.HotSpot.HitType.Click Then
            RaiseEvent ClickOnItem(Spot.AssociatedWith)
        End If
    End Sub
    Public Sub New()
        InitializeComponent()
        ' Double-buffered user painting keeps the full repaint on every change from flickering.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.UpdateStyles()
    End Sub
    ''' <summary>
    ''' Handles follow a new list assigned through List, because the field is WithEvents. A list
    ''' changed on another thread (a channel's trace) repaints on the control's own thread.
    ''' </summary>
    Private Sub BackgroundChange() Handles _List.Changed, _ColourScheme.Changed
        If InvokeRequired Then BeginInvoke(New MethodInvoker(AddressOf Invalidate)) Else Invalidate()
    End Sub
End Class
End Namespace
