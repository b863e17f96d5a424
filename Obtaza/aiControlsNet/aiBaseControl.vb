' Holds the control's adapter list and default painter, and resolves which object should handle a
' given item. TryAdapter hands back a loaded copy of the first matching adapter, so the registered
' prototypes stay unchanged. GetPaintableInterface loads and returns the registered painter
' instance itself, and falls back to the default painter.
Namespace aiControlsNet

Public Class aiBaseControl

  Protected _Adapters As New List(Of IAdapter)
  Dim _DefaultPaintAdapter As IPaintAdapter = New DefaultPaintAdapter()
  Dim _MaximumRefreshLatency As Integer = 50

  Protected Property MaximumRefreshLatency() As Integer
    Get
      Return _MaximumRefreshLatency
    End Get
    Set(ByVal value As Integer)
      ' Zero or negative latencies are ignored, which keeps the previous value (50 by default).
      If value <= 0 Then Exit Property
      _MaximumRefreshLatency = value
    End Set
  End Property

  ''' <summary>
  ''' Has the standard event-handler signature so it can be attached to any change event to trigger
  ''' a repaint.
  ''' </summary>
  Protected Sub Change(ByVal Sender As Object, ByVal E As System.EventArgs)
    Invalidate()
  End Sub

  Public ReadOnly Property Adapters() As List(Of IAdapter)
    Get
      Return _Adapters
    End Get
  End Property

  Public Property DefaultPaintAdapter() As IPaintAdapter
    Get
      Return _DefaultPaintAdapter
    End Get
    Set(ByVal value As IPaintAdapter)
      ' Null is ignored so that GetPaintableInterface always has a default painter to fall back
      ' on.
      If value Is Nothing Then Exit Property
      _DefaultPaintAdapter = value
      Invalidate()
    End Set
  End Property

  Protected Function TryAdapter(ByVal Item As Object, ByVal AdapterType As Type) As IAdapter
    For Each Adapter In _Adapters
      ' Adapters are tried in list order, and the first one that implements the requested type and
      ' passes TestAdapter wins.
      If Not Adapter.GetType.GetInterfaces.Contains(AdapterType) Then Continue For
      If Not Adapter.TestAdapter(Item) Then Continue For
      Dim Copy = Adapter.Copy()
      Copy.Load(Item)
      Return Copy
    Next
    Return Nothing
  End Function

  Protected Function GetPaintableInterface(ByVal Item As Object) As IPaintableItem
    ' Items that can paint themselves take priority over any adapter.
    Dim Paintable = TryCast(Item, IPaintableItem)
    If Paintable IsNot Nothing Then Return Paintable

    For Each Adapter In _Adapters
      Dim Provider As IPaintAdapter = TryCast(Adapter, IPaintAdapter)
      If Provider Is Nothing Then Continue For
      ' The first painter whose Load returns True wins, and it is returned as the registered
      ' instance rather than a copy.
      If Provider.Load(Item) Then Return Provider
    Next
    If _DefaultPaintAdapter.Load(Item) Then Return _DefaultPaintAdapter

    Return Nothing
  End Function

End Class

End Namespace
