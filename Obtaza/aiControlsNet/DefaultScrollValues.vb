' Holds a scrollbar's range, current value, visible span and orientation, and raises RangeChanged
' or ValueChanged when they change. The range, span and orientation setters report through
' RangeChanged. Only the Value setter reports ValueChanged, and it first clamps its input to the
' current limits.
Namespace aiControlsNet
Public Class DefaultScrollValues
  Implements IScrollValues

#Region " Properties "

  ''' <summary>
  ''' The defaults give a range of 0 to 100, with the value in the middle and a span of 1.
  ''' </summary>
  Private _MaxValue As Double = 100
  Private _MinValue As Double = 0
  Private _Value As Double = 50
  Private _Span As Double = 1
  Private _Orientation As IScrollValues.ScrollValueOrientation = IScrollValues.ScrollValueOrientation.MaximumAtTopLeft

#End Region

  Public Event ValueChanged As IScrollValues.ValueChangedEventHandler Implements IScrollValues.ValueChanged
  Public Event RangeChanged As IScrollValues.RangeChangedEventHandler Implements IScrollValues.RangeChanged

#Region " Notification "

  Protected Sub NotifyValueChanged()
    RaiseEvent ValueChanged(Me, EventArgs.Empty)
  End Sub

  Protected Sub NotifyRangeChanged()
    RaiseEvent RangeChanged(Me, EventArgs.Empty)
  End Sub

#End Region


  Public Overridable Property MaximumValue() As Double Implements IScrollValues.MaximumValue
    Get
      Return _MaxValue
    End Get
    Set(ByVal Value As Double)
      ' Assigning the current maximum again raises nothing. Changing a limit leaves _Value as it
      ' is; clamping happens only when Value is next set.
      If _MaxValue = Value Then Return
      _MaxValue = Value
      NotifyRangeChanged()
    End Set
  End Property

  Public Overridable Property MinimumValue() As Double Implements IScrollValues.MinimumValue
    Get
      Return _MinValue
    End Get
    Set(ByVal Value As Double)
      If _MinValue = Value Then Exit Property
      _MinValue = Value
      NotifyRangeChanged()
    End Set
  End Property

  Public Overridable Property Value() As Double Implements IScrollValues.Value
    Get
      Return _Value
    End Get
    Set(ByVal Value As Double)
      ' The maximum is applied before the minimum, so if the limits are crossed the minimum wins.
      ' Example: with a range of 0 to 100, setting 150 stores 100, and ValueChanged is raised only
      ' if the value was not already 100.
      If Value > _MaxValue Then Value = _MaxValue
      If Value < _MinValue Then Value = _MinValue
      If _Value = Value Then Return
      _Value = Value
      NotifyValueChanged()
    End Set
  End Property

  Public Overridable Property Span() As Double Implements IScrollValues.Span
    Get
      Return _Span
    End Get
    Set(ByVal Value As Double)
      ' Unlike the other setters, this one raises RangeChanged even when the span is unchanged.
      _Span = Value
      NotifyRangeChanged()
    End Set
  End Property

  Public Overridable Property Orientation() As IScrollValues.ScrollValueOrientation Implements IScrollValues.Orientation
    Get
      Return _Orientation
    End Get
    Set(ByVal value As IScrollValues.ScrollValueOrientation)
      If value = _Orientation Then Exit Property
      _Orientation = value
      NotifyRangeChanged()
    End Set
  End Property

End Class
End Namespace
