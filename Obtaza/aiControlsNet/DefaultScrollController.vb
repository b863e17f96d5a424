Namespace aiControlsNet
Public Class DefaultScrollController
  Implements IScrollController

  Public Sub WhenSliderGrabbed(ByVal Sender As aiScroll) Implements IScrollController.WhenSliderGrabbed

  End Sub

  Public Sub WhenSliderReleased(ByVal Sender As aiScroll) Implements IScrollController.WhenSliderReleased

  End Sub

  Public Sub WhenSliderDragged(ByVal Sender As aiScroll) Implements IScrollController.WhenSliderDragged

  End Sub

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Calculates the slider position and dimensions.
  ''' </summary>
  ''' <param name="Values">
  '''   Values being represented on the scrollbar.
  ''' </param>
  ''' <param name="RelativePosition">
  '''   The slider top as percentage of _TrackRange
  ''' </param>
  ''' <param name="RelativeLength">
  '''   Length of the slider as percentage of _TrackRange 
  ''' </param>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Sub CalculateSliderPositionAndDimensions(ByVal Values As IScrollValues, ByRef RelativePosition As Double, ByRef RelativeLength As Double) Implements IScrollController.CalculateSliderPositionAndDimensions
    ' Defaults are assigned before the early exits. With no values or an empty range, the slider
    ' sits at the start at half length.
    RelativePosition = 0
    RelativeLength = 50

    If Values Is Nothing Then Exit Sub

    Dim Max As Double = Values.MaximumValue
    Dim Min As Double = Values.MinimumValue

    If Max = Min Then Exit Sub

    Select Case Values.Orientation
      Case IScrollValues.ScrollValueOrientation.MaximumAtBottomRight
        RelativePosition = 100 * (Values.Value - Min) / (Max - Min)
      Case IScrollValues.ScrollValueOrientation.MaximumAtTopLeft
        ' For example, with range 0 to 100 and value 25, this gives 75, so the maximum is at the
        ' top. MaximumAtBottomRight gives 25.
        RelativePosition = 100 * (Values.Value - Max) / (Min - Max)
    End Select
    ' Span is taken as a share of the range. For example, span 10 over 0 to 100 gives 10. Abs
    ' keeps reversed ranges positive.
    RelativeLength = 100 * System.Math.Abs(Values.Span) / System.Math.Abs(Max - Min)
    If RelativeLength < 5 Then
      RelativeLength = 5
    ElseIf RelativeLength > 95 Then
      RelativeLength = 95
    End If
  End Sub

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Given the relative slider position, calculate the appropriate scrollbar
  '''   value.
  ''' </summary>
  ''' <param name="Values">
  '''   Values to scroll
  ''' </param>
  ''' <param name="RelativePosition">
  '''   Position as percentage.
  ''' </param>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Function CalcualteValueFromSliderPosition( _
                                                  ByVal Values As IScrollValues, _
                                                  ByVal RelativePosition As Double) As Double Implements IScrollController.CalcualteValueFromSliderPosition
    If Values Is Nothing Then Return 0
    ' This is the inverse of the mapping above. For example, position 75 with MaximumAtTopLeft
    ' gives 25. Any other orientation returns 0.
    Select Case Values.Orientation
      Case IScrollValues.ScrollValueOrientation.MaximumAtBottomRight
        Return ((RelativePosition) * (Values.MaximumValue - Values.MinimumValue) / 100) + Values.MinimumValue
      Case IScrollValues.ScrollValueOrientation.MaximumAtTopLeft
        Return ((100 - RelativePosition) * (Values.MaximumValue - Values.MinimumValue) / 100) + Values.MinimumValue
    End Select
  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''   Performs the scrolling action independent on the object performing it.
  ''' </summary>
  ''' <param name="Sender">
  '''   The scrollbar whose values are scrolled.
  ''' </param>
  ''' <param name="Direction"></param>
  ''' <remarks></remarks>
  ''' -----------------------------------------------------------------------------
  Public Sub Scroll(ByVal Sender As aiScroll, _
                    ByVal Source As IScrollController.ScrollSource, _
                    ByVal Direction As IScrollController.ScrollDirection) Implements IScrollController.Scroll
    If Sender Is Nothing Then Exit Sub
    With Sender
      ' Track and wheel steps move by Span, and button steps by a third of it. For example, span 9
      ' gives 3 for a button.
      Dim V As Double = .Values.Span
      With Sender
        Select Case Source
          Case IScrollController.ScrollSource.Track, IScrollController.ScrollSource.MouseWheel
          Case IScrollController.ScrollSource.Button
            V /= 3
        End Select
      End With
      ' A zero or negative span still moves by 1.
      If V <= 0 Then
        V = 1
      End If
      Select Case Sender.Values.Orientation
        Case IScrollValues.ScrollValueOrientation.MaximumAtBottomRight
          V = -V
        Case IScrollValues.ScrollValueOrientation.MaximumAtTopLeft
      End Select
      ' With MaximumAtTopLeft, Up increases the value. The Value setter clamps the result to the
      ' range.
      If Direction = IScrollController.ScrollDirection.Down Then V = -V
      With Sender.Values
        .Value = .Value + V
      End With
    End With
  End Sub

End Class
End Namespace
