Namespace aiControlsNet

    ''' <summary>
    ''' Represents capabilities for values for a scrollbar control
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IScrollValues

        ''' <summary>
        ''' Represents the maximum value
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property MaximumValue() As Double

        ''' <summary>
        ''' Represents the minimum value of the scroll dialog
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property MinimumValue() As Double

        ''' <summary>
        ''' Represents the value of the scroll dialog
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Value() As Double

        ''' <summary>
        ''' Represents the span of the scroll dialog
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Span() As Double

        ''' <summary>
        ''' Determines the Orientation of the Scroll Value
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Orientation() As ScrollValueOrientation

        ''' <summary>
        ''' Raised when the value changes
        ''' </summary>
        ''' <remarks></remarks>
        Event ValueChanged(ByVal Sender As Object, ByVal EventArgs As System.EventArgs)

        ''' <summary>
        ''' Raised when the range changes
        ''' </summary>
        ''' <remarks></remarks>
        Event RangeChanged(ByVal Sender As Object, ByVal EventArgs As System.EventArgs)

        ''' <summary>
        ''' Enumeration of orientation
        ''' </summary>
        ''' <remarks></remarks>
        Enum ScrollValueOrientation As Integer

            ''' <summary>
            ''' Represents the situation where the maximum is displayed at top
            ''' (only special case for vertical scroll bars)
            ''' </summary>
            ''' <remarks></remarks>
            MaximumAtTopLeft

            ''' <summary>
            ''' Represents the situation where the maximum is at the bottom or right
            ''' </summary>
            ''' <remarks></remarks>
            MaximumAtBottomRight

        End Enum

    End Interface

End Namespace
