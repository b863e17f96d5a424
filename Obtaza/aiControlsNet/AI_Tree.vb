' Displays an arbitrary object graph as a scrollable tree with optional check boxes, expanders and
' connecting lines. aiTree treats every node as an ITreeItem, either directly or through a
' registered adapter, so plain objects can be shown as rows. Each paint clears the hot spots,
' walks the expanded branches recursively through PaintBranch, and registers a clickable hot spot
' for every row, expander and check box. Clicks on those hot spots toggle item state, raise the
' tree's events and invalidate. TreeItem is a ready-made node with a change-notifying child list,
' and DefaultTreeItemAdapter shows any other object as a single childless text row.
Imports Obtaza.aiLibrary.Collections
Imports Obtaza.aiLibrary

Namespace aiControlsNet
Public Class aiTree
    Inherits aiPannableControl

    Private WithEvents _ColourScheme As New aiListColourScheme

#Region " Private Data "

    ''' <summary>
    ''' The shape used to draw expanders. It is swapped out whole by the ExpanderStyle property,
    ''' while its size and expanded flag come from _ExpanderAttr.
    ''' </summary>
    Private _ExpanderStyle As ExpanderStyle = ExpanderStyle.GetDefaultStyle
    Private WithEvents _ExpanderAttr As New ExpanderStyleAttributes
    Private _CheckBoxStyle As CheckBoxStyle = New XPCheckBoxStyle
    Private WithEvents _CheckBoxAttr As New CheckBoxStyleAttributes
    ''' <summary>
    ''' The horizontal step, in pixels, between a parent's left edge and its children's left edge.
    ''' </summary>
    Private _Indent As Integer = 10
    ''' <summary>
    ''' The vertical gap added below every row; it is also the horizontal gap before the check box
    ''' column.
    ''' </summary>
    Private _Margin As Integer = 2
    Private _BorderWidth As Integer = 1
    Private _CheckBoxes As Boolean = True
    Private _ShowRoot As Boolean = False
    Private _Editable As Boolean = False
    Private _TreeLines As Boolean = True
    ''' <summary>
    ''' One PaintArguments instance is reused for every row; PaintBranch overwrites its font and
    ''' state before each item paints.
    ''' </summary>
    Private _Info As New PaintArguments(_ColourScheme)
    ''' <summary>
    ''' This can be any object; it is read through GetTreeItemInterface, so it need not implement
    ''' ITreeItem itself.
    ''' </summary>
    Private WithEvents _Root As Object = Nothing

#End Region

#Region " Construction \ Destruction "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

#Region " Events "

    Public Event ClickOnItem(ByVal Item As Object)
    Public Event ItemCheckChanged(ByVal Item As ITreeItem)
    Public Event ExpandedItem(ByVal Item As ITreeItem)
    Public Event CollapsedItem(ByVal Item As ITreeItem)

#End Region

#Region " Public Properties and Their Events "

    Public Property ShowRoot() As Boolean
        Get
            Return _ShowRoot
        End Get
        Set(ByVal value As Boolean)
            If _ShowRoot = value Then Exit Property

            _ShowRoot = value
            Invalidate()
        End Set
    End Property

    Public Property Editable() As Boolean
        Get
            Return _Editable
        End Get
        Set(ByVal value As Boolean)
            _Editable = value
            Invalidate()
        End Set
    End Property

    Public Shadows Property Selectable() As Boolean
        Get
            Return MyBase.Selectable
        End Get
        Set(ByVal value As Boolean)
            MyBase.Selectable = value
        End Set
    End Property

    Public Property ItemMargin() As Integer
        Get
            Return _Margin
        End Get
        Set(ByVal value As Integer)
            ' The margin never drops below one pixel, so 0 or -5 both become 1.
            If value < 1 Then value = 1
            If _Margin = value Then Exit Property

            _Margin = value
            Invalidate()
        End Set
    End Property


    Public Property TreeLines() As Boolean
        Get
            Return _TreeLines
        End Get
        Set(ByVal value As Boolean)
            If _TreeLines = value Then Exit Property

            _TreeLines = value
            Invalidate()
        End Set
    End Property

    Public Property ExpanderStyle() As ExpanderStyle.Style
        Get
            Return _ExpanderStyle.ExpanderStyle
        End Get
        Set(ByVal value As ExpanderStyle.Style)
            ' Replaces the whole style object with the one matching the enum value, rather than
            ' changing a setting on the current style.
            _ExpanderStyle = ExpanderStyle.GetExpander(value)
            Invalidate()
        End Set
    End Property

    Public Property Root() As Object
        Get
            Return _Root
        End Get
        Set(ByVal value As Object)
            ' Unhooks change notification from the outgoing root before replacing it, so an old
            ' root no longer triggers repaints; roots that are not IChangable are simply not
            ' watched.
            If _Root IsNot Nothing Then
                Dim C As IChangable = TryCast(_Root, IChangable)
                If C IsNot Nothing Then RemoveHandler C.Changed, AddressOf Change
            End If

            _Root = value

            If _Root IsNot Nothing Then
                Dim C As IChangable = TryCast(_Root, IChangable)
                If C IsNot Nothing Then AddHandler C.Changed, AddressOf Change
            End If

            Invalidate()
        End Set
    End Property

    Public Sub ExpandAll()
        ' Scrolls back to the top first, because expanding can move the previously visible rows
        ' far down.
        _VScroll.Values.Value = 0
        ExpandBranch(_Root)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Recursively sets Expanded on this node and every reachable descendant; children that resolve
    ''' to no ITreeItem are skipped along with their subtrees.
    ''' </summary>
    Private Sub ExpandBranch(ByVal Branch As Object)
        Dim Item As ITreeItem = GetTreeItemInterface(Branch)
        If Item Is Nothing Then Exit Sub

        Item.Expanded = True

        If Item.Count <= 0 Then
            Item = Nothing
            Exit Sub
        End If

        ' The node is re-resolved on every pass, so each child is read from a freshly obtained
        ' interface for the branch.
        For Count As Integer = 0 To Item.Count - 1
            Item = GetTreeItemInterface(Branch)
            Dim SubItem As ITreeItem = GetTreeItemInterface(Item.Item(Count))
            If SubItem IsNot Nothing Then
                ExpandBranch(SubItem.AsObject)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Objects that implement ITreeItem are used directly; otherwise the registered adapters are
    ''' asked for one, and Nothing comes back when none fits.
    ''' </summary>
    Public Function GetTreeItemInterface(ByVal Item As Object) As ITreeItem
        Dim Obj As ITreeItem = TryCast(Item, ITreeItem)
        If Obj IsNot Nothing Then Return Obj

        Return TryCast(TryAdapter(Item, GetType(ITreeItem)), ITreeItem)

    End Function

    ''' <summary>
    ''' Opens the path down to Item. Siblings that do not lead to it are collapsed, and the root
    ''' itself is only touched when it is visible.
    ''' </summary>
    Public Sub ExpandBranchWithItem(ByVal Item As Object)
        If _Root Is Nothing Then Exit Sub

        Dim FoundItem As Boolean = ExpandBranchWithItem(_Root, Item)
        If _ShowRoot = False Then Exit Sub

        Dim Root As ITreeItem = GetTreeItemInterface(_Root)
        If Root Is Nothing Then Exit Sub
        ' With ShowRoot on, the root stays expanded only if the item was found beneath it;
        ' otherwise the visible root folds closed.
        Root.Expanded = FoundItem
    End Sub

    ''' <summary>
    ''' Returns True when Item is this node or lies under it. The matching node is expanded, and
    ''' each child's Expanded flag is set to whether Item was found in that child's subtree.
    ''' </summary>
    Private Function ExpandBranchWithItem(ByVal Branch As Object, ByVal Item As Object) As Boolean
        Dim Node As ITreeItem = GetTreeItemInterface(Branch)
        If Node Is Nothing Then Return False
        ' Matching is by reference on the wrapped object, so an adapter-wrapped value is found by
        ' the object it wraps.
        If Node.AsObject Is Item Then
            Node.Expanded = True
            Node = Nothing
            Return True
        End If

        Dim FoundItem As Boolean = False
        With Node
            For Count As Integer = 0 To .Count - 1
                Dim Sub_Tree_Item As ITreeItem = GetTreeItemInterface(.Item(Count))
                If Sub_Tree_Item Is Nothing Then Continue For
                Dim FoundSubItem As Boolean = ExpandBranchWithItem(Sub_Tree_Item, Item)
                ' For example, with children A and B where only B holds the item, A is collapsed
                ' and B is expanded.
                Sub_Tree_Item.Expanded = FoundSubItem
                FoundItem = FoundItem Or FoundSubItem
                Sub_Tree_Item = Nothing
            Next
        End With
        Node = Nothing
        Return FoundItem
    End Function

    Public Sub CollapseAll()
        _VScroll.Values.Value = 0
        CollapseBranch(_Root)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Sets Expanded to False on this node and, recursively, on every descendant that resolves to
    ''' an ITreeItem.
    ''' </summary>
    Private Sub CollapseBranch(ByVal Branch As Object)
        Dim Item As ITreeItem = GetTreeItemInterface(Branch)
        If Item Is Nothing Then Exit Sub

        With Item
            .Expanded = False
            For Count As Integer = 0 To .Count - 1
                Dim SubItem As ITreeItem = GetTreeItemInterface(.Item(Count))
                If SubItem Is Nothing Then Continue For

                CollapseBranch(SubItem)
                SubItem = Nothing
            Next
        End With
        Item = Nothing
    End Sub

    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            ' Clamps any width to 0 or 1. For example, -3 gives 0 and 5 gives 1, so the border is
            ' either off or a single pixel.
            If value < 0 Then value = 0
            If value > 0 Then value = 1

            If _BorderWidth = value Then Exit Property
            _BorderWidth = value
            Invalidate()
        End Set
    End Property

    Public Property CheckBoxes() As Boolean
        Get
            Return _CheckBoxes
        End Get
        Set(ByVal value As Boolean)
            If _CheckBoxes = value Then Exit Property

            _CheckBoxes = value
            Invalidate()
        End Set
    End Property

    Public Property Indent() As Integer
        Get
            Return _Indent
        End Get
        Set(ByVal value As Integer)
            If _Indent = value Then Exit Property

            _Indent = value
            Invalidate()
        End Set
    End Property

#End Region

#Region " HotSpot Handlers "

    ''' <summary>
    ''' Only clicks count. The expanded flag is read before toggling so the event names the
    ''' transition that actually happened.
    ''' </summary>
    Private Sub WhenExpanderHit(ByVal HitType As HotSpot.HitType, ByVal Spot As HotSpot)
        If HitType <> HotSpot.HitType.Click Then Exit Sub

        Dim Item As ITreeItem = GetTreeItemInterface(Spot.AssociatedWith)
        If Item Is Nothing Then Exit Sub

        Dim IsExpanded As Boolean = Item.Expanded
        Item.Expanded = Not Item.Expanded

        If IsExpanded Then
            RaiseEvent CollapsedItem(Item)
        Else
            RaiseEvent ExpandedItem(Item)
        End If

        Invalidate()
    End Sub

    ''' <summary>
    ''' Check boxes are drawn when the tree is not Editable but do nothing then; the editable test
    ''' comes first.
    ''' </summary>
    Private Sub WhenCheckboxHit(ByVal HitType As HotSpot.HitType, ByVal Spot As HotSpot)
        If _Editable = False Then Exit Sub
        If HitType <> HotSpot.HitType.Click Then Exit Sub

        Dim Item As ITreeItem = GetTreeItemInterface(Spot.AssociatedWith)
        If Item Is Nothing Then Exit Sub

        Item.Checked = Not Item.Checked
        RaiseEvent ItemCheckChanged(Item)
        Invalidate()
    End Sub

    Private Sub WhenItemHit(ByVal HitType As HotSpot.HitType, ByVal Spot As HotSpot)
        If HitType <> HotSpot.HitType.Click Then Exit Sub

        ' Passes on the hot spot's associated object, which is the node's AsObject, so
        ' adapter-wrapped items report the wrapped value.
        RaiseEvent ClickOnItem(Spot.AssociatedWith)
    End Sub

#End Region

#Region " The guts - Painting "

    ''' <summary>
    ''' Paints one item and, if expanded, its descendants, returning the total pixel height used
    ''' from Top. ParentLineX and ParentLineY give the point where the connector from the parent
    ''' starts, and ParentLine says whether to draw one.
    ''' </summary>
    Private Function PaintBranch(ByVal Branch As Object, ByVal Top As Integer, ByVal Left As Integer, ByVal Right As Integer, ByVal e As Graphics, ByVal ColourScheme As aiListColourScheme, Optional ByVal ParentLineX As Integer = -1, Optional ByVal ParentLineY As Integer = -1, Optional ByVal ParentLine As Boolean = False) As Integer
        Dim Item As ITreeItem = GetTreeItemInterface(Branch)
        If Item Is Nothing Then Return 0

        ' The font is cloned only when it differs, so _Info keeps its own copy between paints.
        If _Info.Font Is Nothing OrElse Not _Info.Font.Equals(Font) Then _Info.Font = CType(Font.Clone, Font)

        ' The state is chosen in priority order: Disabled over Selected over HotTracked over
        ' Normal.
        If Enabled = False Then _Info.State = PaintArguments.DisplayState.Disabled _
        Else If SelectedItem IsNot Nothing AndAlso Item.AsObject Is SelectedItem Then _Info.State = PaintArguments.DisplayState.Selected _
        Else If HotItem IsNot Nothing AndAlso Item.AsObject Is HotItem.AssociatedWith Then _Info.State = PaintArguments.DisplayState.HotTracked _
        Else _Info.State = PaintArguments.DisplayState.Normal

        ' Text starts after the expander column and, with check boxes, after a margin plus another
        ' expander-sized column. For example, Left 15, Size 9 and Margin 2 give x 24, or 35 with
        ' check boxes.
        Dim XPos As Integer = Left + _ExpanderAttr.Size
        Dim YPos As Integer = Top

        If _CheckBoxes Then XPos += _Margin + _ExpanderAttr.Size

        Dim PObj As IPaintableItem = GetPaintableInterface(Branch)
        If PObj Is Nothing Then Return 0

        Dim ExpanderOffset As Integer = 0
        ' The item paints itself and reports, through ExpanderOffset, the vertical offset where
        ' the expander and tree lines should align with its row.
        Dim Box As Rectangle = PObj.Paint(Top, XPos, Right, _Info, Me, e, ExpanderOffset)
        AddHotSpot(Box, Item.AsObject, AddressOf WhenItemHit, True)

        ' A top-level row has no parent connector, so its own row line becomes the starting y for
        ' lines drawn to its children.
        If ParentLine = False And _TreeLines Then ParentLineY = YPos + ExpanderOffset
        If ParentLine And _TreeLines And _ExpanderStyle.CanUseTreeLines Then
            ' Connectors are drawn only when the row line is below y 0, so rows scrolled above the
            ' top draw none.
            If YPos + ExpanderOffset > 0 Then
                Using P As New Pen(_ColourScheme(PaintArguments.DisplayState.Normal))
                    ' The vertical segment runs from just below the parent's expander down to this
                    ' row; the horizontal one then runs to the start of this row's content.
                    e.DrawLine(P, ParentLineX, ParentLineY + 1, ParentLineX, YPos + ExpanderOffset)
                    e.DrawLine(P, ParentLineX, YPos + ExpanderOffset, Left + _ExpanderAttr.Size, YPos + ExpanderOffset)
                End Using
            End If
        End If

        XPos = Left

        If Item.NeedsExpander Then
            ' Determine display state
            Dim State As PaintArguments.DisplayState = PaintArguments.DisplayState.Normal
            ' Expanded nodes draw their expander in the Selected state, while hover overrides
            ' both.
            If Item.Expanded Then State = PaintArguments.DisplayState.Selected
            If HotItem IsNot Nothing AndAlso HotItem.AssociatedWith Is Branch Then State = PaintArguments.DisplayState.HotTracked
            _ExpanderAttr.Expanded = Item.Expanded

            Dim ExpanderBox As Rectangle = _ExpanderStyle.Paint(New Point(XPos, YPos + ExpanderOffset), _ExpanderAttr, State, _ColourScheme, Me, e)

            AddHotSpot(ExpanderBox, Item.AsObject, AddressOf WhenExpanderHit)

            ' Children connect to the bottom centre of this expander. For example, a box from x 15
            ' to 24 gives a line x of 19. Without an expander, the incoming line point is passed
            ' on unchanged.
            ParentLineY = ExpanderBox.Bottom
            ParentLineX = (ExpanderBox.Left + ExpanderBox.Right) \ 2
        End If
        XPos += _ExpanderAttr.Size
        If _CheckBoxes AndAlso _CheckBoxStyle IsNot Nothing Then
            Dim State As PaintArguments.DisplayState = _Info.State
            If _Editable = False Then State = PaintArguments.DisplayState.Disabled
            _CheckBoxAttr.Checked = Item.Checked

            ' The check box sits half an expander width into its column, for example 24 + 9 \ 2 =
            ' 28.
            Dim CheckBoxBox As Rectangle = _CheckBoxStyle.Paint(New Point(XPos + _ExpanderAttr.Size \ 2, YPos + ExpanderOffset), _CheckBoxAttr, State, _ColourScheme, Me, e)
            AddHotSpot(CheckBoxBox, Item.AsObject, AddressOf WhenCheckboxHit)

            ' The check box's actual width, not the reserved column, decides where the following x
            ' position lands.
            XPos += CheckBoxBox.Width
        End If

        ' Each row is at least one expander size tall, so short text rows still fit the expander.
        ' For example, a 13 px box plus a 2 px margin advances 15 px.
        If Box.Height < _ExpanderAttr.Size Then YPos += _ExpanderAttr.Size _
        Else YPos += Box.Height

        YPos += _Margin

        XPos = Left + _Indent
        If Item.Expanded Then
            Dim iCount As Integer = Item.Count
            For Count As Integer = 0 To iCount - 1
                Dim SubItem As ITreeItem = GetTreeItemInterface(Item.Item(Count))
                If SubItem IsNot Nothing Then
                    ' Each child is placed directly below the previous one, because the returned
                    ' height advances YPos; children are indented by _Indent from this item's left
                    ' edge.
                    YPos += PaintBranch(SubItem, YPos, XPos, Right, e, ColourScheme, ParentLineX, ParentLineY, True)
                End If
                SubItem = Nothing
            Next
        End If

        Return YPos - Top

    End Function

    ''' <summary>
    ''' A new tree starts with an empty TreeItem root, so there is always a root to paint.
    ''' Registering DefaultTreeItemAdapter gives GetTreeItemInterface a way to wrap objects that are
    ''' not tree items.
    ''' </summary>
    Private Sub aiTree_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MaximumRefreshLatency = 50
        Root = New TreeItem("")
        CanScrollVertically = True
        Adapters.Add(New DefaultTreeItemAdapter)

    End Sub

    Protected Overrides Function PaintContents(ByVal Bounds As System.Drawing.Rectangle, ByVal YOffset As Integer, ByVal XOffset As Integer, ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) As System.Drawing.Size
        ' Hot spots are rebuilt on every paint so they always match the current layout and scroll
        ' position.
        ClearHotSpots()
        ' Painting starts a little below the top. For example, an expander size of 9 gives a start
        ' of 9 \ 2 + 6 = 10, and every top passed down has YOffset added.
        Dim SuggestedHeight As Integer = _ExpanderAttr.Size \ 2 + 6

        If _Root IsNot Nothing Then
            Dim ParentLineX As Integer = -1
            Dim ParentLineY As Integer = -1
            ' If the root is shown in the tree, we don't have to draw the tree lines
            ' for its children off to the left of their parent.  This is tidier.
            If _ShowRoot Then
                SuggestedHeight += PaintBranch(_Root, SuggestedHeight + YOffset, _ExpanderAttr.Size + 6, Bounds.Right, e.Graphics, _ColourScheme)
            Else
                Dim RootNode As ITreeItem = GetTreeItemInterface(_Root)
                If RootNode IsNot Nothing Then
                    With RootNode
                        For Count As Integer = 0 To .Count - 1
                            Dim Node As ITreeItem = GetTreeItemInterface(.Item(Count))
                            If Node IsNot Nothing Then
                                ' From the second top-level child onward, these values hold the x
                                ' of the first column and the y where that child begins.
                                If Count = 1 Then
                                    ParentLineX = _ExpanderAttr.Size + 6
                                    ParentLineY = SuggestedHeight + YOffset
                                End If
                                SuggestedHeight += PaintBranch(Node, SuggestedHeight + YOffset, _ExpanderAttr.Size + 6, Bounds.Right, e.Graphics, _ColourScheme, ParentLineX, ParentLineY)
                            End If
                        Next
                    End With
                End If
            End If

            ' The border is drawn only when a root is set.
            If _BorderWidth > 0 Then
                Using P As New Pen(_ColourScheme.Border(PaintArguments.DisplayState.Normal))
                    e.Graphics.DrawRectangle(P, 0, 0, Me.Width - 1, Me.Height - 1)
                End Using
            End If
        End If

        ' Only the height is meaningful to the caller. The width is a fixed 10, and the height is
        ' the start offset plus every painted row.
        Return New Size(10, SuggestedHeight)

    End Function

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Repaints when the root reports a change.
    ''' </summary>
    Private Sub _Root_Changed(ByVal Sender As Object, ByVal E As System.EventArgs)
        Invalidate()
    End Sub

    Private Sub _CheckBoxAttr_Changed(ByVal Sender As Object, ByVal E As System.EventArgs) Handles _CheckBoxAttr.Changed
        Invalidate()
    End Sub

    Private Sub _ExpanderAttr_Changed(ByVal Sender As Object, ByVal E As System.EventArgs) Handles _ExpanderAttr.Changed
        Invalidate()
    End Sub

#End Region

End Class

#Region " Predefined Items "

''' <summary>
''' A concrete node holding text, check and expand flags, and a list of child objects. Children can
''' be anything, but only ITreeItem children take part in Contains.
''' </summary>
Public Class TreeItem
    Implements ITreeItem

#Region " Private Data "

    Private _Expanded As Boolean = False

    Private _Checked As Boolean = False
    Private _Changed As Boolean = False
    Private _Text As String = ""
    ''' <summary>
    ''' Changes to the child list are relayed as this item's Changed event through
    ''' _SubItems_Changed.
    ''' </summary>
    Private WithEvents _SubItems As New ChangableList(Of Object)

#End Region

#Region " Construction \ Destruction "

    Public Sub New()
    End Sub
    Public Sub New(ByVal Text As String)
        _Text = Text
    End Sub
#End Region

#Region " ITreeItem "

    Friend Overridable Sub Add(ByVal Item As Object) Implements aiList(Of Object).Add
        _SubItems.Add(Item)
    End Sub
    ''' <summary>
    ''' Marks the item changed and notifies listeners. The tree repaints when this item is its root.
    ''' </summary>
    Overridable Sub Change() Implements IChangable.Change
        _Changed = True
        RaiseEvent Changed(Me, Nothing)
    End Sub
    Overridable Property Checked() As Boolean Implements ITreeItem.Checked
        Get
            Return _Checked
        End Get
        Set(ByVal value As Boolean)
            ' Setting the same check value is ignored, so no change event fires.
            If _Checked = value Then Exit Property

            _Checked = value

            Change()
        End Set
    End Property
    Overridable Sub Clear() Implements IList.Clear, aiList(Of Object).Clear
        _SubItems.Clear()
        Change()
    End Sub
    Overridable ReadOnly Property Count() As Integer Implements IList.Count, aiList(Of Object).Count
        Get
            Return _SubItems.Count
        End Get
    End Property
    Overridable Property Expanded() As Boolean Implements ITreeItem.Expanded
        Get
            Return _Expanded
        End Get
        Set(ByVal value As Boolean)
            ' Unlike Checked, every assignment raises a change, even when the value is the same.
            _Expanded = value
            Change()
        End Set
    End Property
    Overridable Function Item(ByVal Index As Integer) As Object Implements IList.Item, aiList(Of Object).Item
        Return _SubItems.Item(Index)
    End Function
    Overridable ReadOnly Property NeedsExpander() As Boolean Implements ITreeItem.NeedsExpander
        Get
            ' An expander appears whenever the item has at least one child, whether or not those
            ' children are visible.
            Return _SubItems.Count > 0
        End Get
    End Property
    Overridable Function Remove(ByVal Index As Integer) As Object Implements IList.Remove, aiList(Of Object).Remove
        ' The child is read before removal, and a Nothing child is left in place and reported by
        ' returning Nothing.
        Dim Obj As Object = _SubItems.Item(Index)
        If Obj Is Nothing Then Return Nothing

        _SubItems.Remove(Index)

        Change()

        Return Obj
    End Function
    Overridable ReadOnly Property Text() As String Implements ITreeItem.Text
        Get
            Return _Text
        End Get
    End Property

    ''' <summary>
    ''' True when Item is this node or is reached by searching recursively through ITreeItem
    ''' children. A plain child object equal to Item is not matched, because only ITreeItem children
    ''' are examined.
    ''' </summary>
    Public Overloads Function Contains(ByVal Item As Object) As Boolean Implements ITreeItem.Contains
        If Item Is Me Then Return True

        With _SubItems
            For Count As Integer = 0 To .Count - 1
                Dim Obj As ITreeItem = TryCast(.Item(Count), ITreeItem)
                If Obj IsNot Nothing AndAlso Obj.Contains(Item) Then Return True
            Next
        End With

        Return False
    End Function

    Public ReadOnly Property Visible() As Boolean Implements ITreeItem.Visible
        Get
            Return True
        End Get
    End Property

    Public Function Remove(ByVal Obj As Object) As Boolean Implements ITreeItem.Remove, aiList(Of Object).Remove
        If Not _SubItems.Contains(Obj) Then Return False
        _SubItems.Remove(Obj)
        Return True
    End Function

    Function IndexOf(ByVal Item As Object) As Integer Implements ITreeItem.IndexOf, aiList(Of Object).IndexOf
        IndexOf = _SubItems.IndexOf(Item)
    End Function

    Public Event Changed(ByVal Sender As Object, ByVal E As EventArgs) Implements ITreeItem.Changed

#End Region

#Region " Event Handlers "

    Private Sub _SubItems_Changed(ByVal Sender As Object, ByVal E As System.EventArgs) Handles _SubItems.Changed
        ' The sender passed on is the child list rather than this item.
        RaiseEvent Changed(Sender, E)
    End Sub

#End Region

#Region " Object Wrapper "

    ''' <summary>
    ''' Returns the node itself, so hot spots and events for a TreeItem report the TreeItem.
    ''' </summary>
    Public ReadOnly Property AsObject() As Object Implements IObjectWrapper.AsObject
        Get
            Return Me
        End Get
    End Property

#End Region

#Region " GetEnumerator "

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements ITreeItem.GetEnumerator, aiList(Of Object).GetEnumerator
        ' Enumeration goes through a read-only wrapper over the child list.
        Return New AIReadonlyListEnum(Of Object)(_SubItems)
    End Function

#End Region

End Class
#End Region

''' <summary>
''' Presents any object as a visible, always expanded, uncheckable leaf whose text is ToString; the
''' object is supplied by Load.
''' </summary>
Public Class DefaultTreeItemAdapter
    Implements ITreeItemAdapter, IPaintAdapter


    ''' <summary>
    ''' The object being presented; AsObject hands it back, so tree events report it rather than the
    ''' adapter.
    ''' </summary>
    Protected _Item As Object = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overridable Function Copy() As IAdapter Implements IAdapter.Copy
        ' Gives back a fresh adapter with no object loaded, so each wrapped object needs its own
        ' Load.
        Return New DefaultTreeItemAdapter
    End Function

    Public Overridable Function Load(ByVal Obj As Object) As Boolean Implements IAdapter.Load
        _Item = Obj
    End Function

    Public Overridable Function TestAdapter(ByVal item As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Check changes are discarded, so the row always reads unchecked.
    ''' </summary>
    Public Overridable Property Checked() As Boolean Implements ITreeItemAdapter.Checked
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Property Expanded() As Boolean Implements ITreeItemAdapter.Expanded
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable ReadOnly Property NeedsExpander() As Boolean Implements ITreeItemAdapter.NeedsExpander
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property Text() As String Implements ITreeItemAdapter.Text
        Get
            ' An adapter with nothing loaded shows an empty string and reports itself not visible.
            If _Item Is Nothing Then Return ""
            Return _Item.ToString
        End Get
    End Property

    Public Overridable ReadOnly Property Visible() As Boolean Implements ITreeItemAdapter.Visible
        Get
            Return (_Item IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The list members are inert: the adapter never has children, so Count is 0 and lookups return
    ''' Nothing, False or -1.
    ''' </summary>
    Public Overridable Sub Add(ByVal Obj As Object) Implements IList.Add
    End Sub

    Public Overridable Sub Clear() Implements IList.Clear
    End Sub

    Public Overridable Function Remove(ByVal index As Integer) As Object Implements IList.Remove
        Return Nothing
    End Function

    Public Overridable Function Remove(ByVal Obj As Object) As Boolean Implements IList.Remove
        Return False
    End Function

    Public Overridable Function Contains(ByVal Item As Object) As Boolean Implements IList.Contains
        Return False
    End Function

    Public Overridable ReadOnly Property Count() As Integer Implements IList.Count
        Get
            Return 0
        End Get
    End Property

    Public Overridable Function IndexOf(ByVal Item As Object) As Integer Implements IList.IndexOf
        Return -1
    End Function

    Public Overridable Function Item(ByVal Index As Integer) As Object Implements IList.Item
        Return Nothing
    End Function

#Region " Implement IPaintAdapter "

    Public Overridable Function Paint(ByVal Top As Integer, ByVal Left As Integer, ByVal Right As Integer, ByVal Args As PaintArguments, ByVal Sender As Object, ByVal e As System.Drawing.Graphics, ByRef ExpanderOffset As Integer) As System.Drawing.Rectangle Implements IPaintAdapter.Paint
        ' Painting is delegated to the shared basic-text routine, which also reports the expander
        ' offset back through the ByRef argument.
        Return DefaultPaintAdapter.PaintBasicText(Me.Text, Top, Left, Right, Args, Sender, e, ExpanderOffset)
    End Function

#End Region

#Region " IObjectWrapper & IChangable Support "

    Public Overridable ReadOnly Property AsObject() As Object Implements IObjectWrapper.AsObject
        Get
            Return _Item
        End Get
    End Property

    ''' <summary>
    ''' This class never raises the event in the code shown.
    ''' </summary>
    Public Event Changed(ByVal Sender As Object, ByVal E As EventArgs) Implements IChangable.Changed

#End Region

#Region " GetEnumerator "

    Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements IList.GetEnumerator
        Return Nothing
    End Function

#End Region

End Class

End Namespace
