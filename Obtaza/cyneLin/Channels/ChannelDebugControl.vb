' Shows a live debug view of one Channel. Link stores the channel and hands its Trace to the
' TraceView tab. A timer rebuilds the General tab text from DebugTraceReporter reports on each
' tick, and the timer runs only while the control is visible. The resize handler stretches the tab
' control and both tab contents to fill the available space.
Imports System.Windows.Forms

Namespace cyneLin.Channels
Friend Class ChannelDebugControl

    Private _Channel As Channel = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Overridable Sub Link(ByVal DebugChannel As Channel)
        _Channel = DebugChannel
        If _Channel IsNot Nothing Then
            TraceView.Trace = _Channel.Trace
        Else
            TraceView.Trace = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Also wired to visibility and tab-selection changes, so each tab's content is sized against
    ''' its page's current ClientSize and not a stale one.
    ''' </summary>
    Private Sub ChannelDebugControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize, Me.VisibleChanged, MainTab.SelectedIndexChanged
        With MainTab
            .Left = 0 : .Top = 0 : .Width = Me.Size.Width : .Height = Me.Size.Height
        End With

        With rtb_General
            .Left = 0 : .Top = 0
            .Width = Me.tabGeneral.ClientSize.Width
            .Height = Me.tabGeneral.ClientSize.Height
        End With

        With TraceView
            .Left = 0 : .Top = 0
            .Width = Me.tabTrace.ClientSize.Width
            .Height = Me.tabTrace.ClientSize.Height
        End With

    End Sub

    Private Sub OnVisibilityChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Me.timer_Refresh.Enabled = Me.Visible
    End Sub


    Private Sub RefreshDisplay(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer_Refresh.Tick
        ' With no channel linked, the last text stays on screen.
        If _Channel Is Nothing Then Return
        Using SW As New System.IO.StringWriter

            SW.WriteLine(DebugTraceReporter.HorizontalLine("Channel Info"))
            DebugTraceReporter.GetReport(_Channel, SW, 0)

            SW.WriteLine(DebugTraceReporter.HorizontalLine("Statistics"))
            DebugTraceReporter.GetReport(_Channel.Statistics, SW, 0)

            ' The whole report is rebuilt and replaces the text on every tick.
            rtb_General.Text = SW.ToString
        End Using

    End Sub

    Private Sub ChannelDebugControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class
End Namespace
