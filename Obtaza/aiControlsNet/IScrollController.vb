Namespace aiControlsNet

    ''' <summary>
    ''' Scrollbar implementation
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IScrollController

        ''' <summary>
        ''' Represents the scroll direction
        ''' </summary>
        ''' <remarks></remarks>
        Enum ScrollDirection As Integer

            ''' <summary>
            ''' Up
            ''' </summary>
            ''' <remarks></remarks>
            Up

            ''' <summary>
            ''' Down
            ''' </summary>
            ''' <remarks></remarks>
            Down

        End Enum

        ''' <summary>
        ''' Represents the scroll source
        ''' </summary>
        ''' <remarks></remarks>
        Enum ScrollSource As Integer

            ''' <summary>
            ''' Button
            ''' </summary>
            ''' <remarks></remarks>
            Button

            ''' <summary>
            ''' Track
            ''' </summary>
            ''' <remarks></remarks>
            Track

            ''' <summary>
            ''' MouseWheel
            ''' </summary>
            ''' <remarks></remarks>
            MouseWheel

            ''' <summary>
            ''' Represents some other action
            ''' </summary>
            ''' <remarks></remarks>
            Other

        End Enum

        ''' <summary>
        ''' Calculates the proper Slider Position and Dimensions From a Set of Scroll Value
        ''' </summary>
        ''' <param name="Values">Represents the Scroll Values</param>
        ''' <param name="RelativePosition">Represents the Relative Position Slider</param>
        ''' <param name="RelativeLength">Represents the Relative Length of the Slider</param>
        ''' <remarks></remarks>
        Sub CalculateSliderPositionAndDimensions(ByVal Values As IScrollValues, _
                                                 ByRef RelativePosition As Double, _
                                                 ByRef RelativeLength As Double)

        ''' <summary>
        ''' Calculates The New Scroll Value from the Slider Position
        ''' </summary>
        ''' <param name="Values"></param>
        ''' <param name="RelativePosition"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function CalcualteValueFromSliderPosition(ByVal Values As IScrollValues, _
                                                  ByVal RelativePosition As Double) As Double

        ''' <summary>
        ''' Event Handler for When The Slider is Clicked
        ''' </summary>
        ''' <param name="Sender"></param>
        ''' <remarks></remarks>
        Sub WhenSliderGrabbed(ByVal Sender As aiScroll)

        ''' <summary>
        ''' Event Handler for When the Slider is Released
        ''' </summary>
        ''' <param name="Sender"></param>
        ''' <remarks></remarks>
        Sub WhenSliderReleased(ByVal Sender As aiScroll)

        ''' <summary>
        ''' Event Handler for When the Slider is Dragged
        ''' </summary>
        ''' <param name="Sender"></param>
        ''' <remarks></remarks>
        Sub WhenSliderDragged(ByVal Sender As aiScroll)

        ''' <summary>
        ''' Scroll Event
        ''' </summary>
        ''' <param name="Sender">Represents the Sending Scroll Bar</param>
        ''' <param name="Source">Represents the Source of the Scroll Event</param>
        ''' <param name="Direction">Represents the Scrolling Direction</param>
        ''' <remarks></remarks>
        Sub Scroll(ByVal Sender As aiScroll, ByVal Source As ScrollSource, ByVal Direction As ScrollDirection)

    End Interface

End Namespace
