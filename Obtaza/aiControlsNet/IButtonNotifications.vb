Namespace aiControlsNet

    ''' <summary>
    ''' Represents control capabilities
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IButtonNotifications

        ''' <summary>
        ''' Raised When The Button is Clicked
        ''' </summary>
        ''' <param name="Sender">Represents the Sender</param>
        ''' <param name="e">Redundant</param>
        Event ButtonClick(ByVal Sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Raised When The Button is Pushed Down
        ''' </summary>
        ''' <param name="Sender">Represents the Sender</param>
        ''' <param name="e">Redundant</param>
        Event ButtonDown(ByVal Sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Raised When The Button is Released
        ''' </summary>
        ''' <param name="Sender">Represents the Sender</param>
        ''' <param name="e">Redundant</param>
        Event ButtonUp(ByVal Sender As Object, ByVal e As EventArgs)

    End Interface

End Namespace
