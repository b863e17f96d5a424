' Shows one HALFirmwareDevice in a tabbed debug window: Link binds the device once and places its
' debug control on the channel tab, while one handler refits the tabs and that control to the
' client area.
Namespace cyneLin.HAL
Friend Class HALFirmwareDebugForm

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private _App As HALFirmwareDevice = Nothing
    Private _ChannelControl As Control = Nothing

    Friend Overridable Sub Link(ByVal App As HALFirmwareDevice)

        ' Tested before the null check, so relinking throws even with Nothing; a first Link with
        ' Nothing leaves the form unlinked.
        If Not _App Is Nothing Then Throw New ResourceConflictException("This debug form is already linked to a HAL application!")
        If App Is Nothing Then Return

        _App = App
        Me.Text = _App.ToString

        _ChannelControl = App.CreateDebugControl
        If Not _ChannelControl Is Nothing Then
            Me.MainTab.TabPages("tabChannel").Controls.Add(_ChannelControl)
            _ChannelControl.Show()
        End If

    End Sub

    Private Sub HALFirmwareDebugForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize, Me.Activated, Me.VisibleChanged

        With Me.MainTab
            .Left = 0
            .Top = 0
            .Width = Me.ClientSize.Width
            .Height = Me.ClientSize.Height
        End With

        ' CreateDebugControl may return Nothing, so the child is only fitted when one was added.
        If Not _ChannelControl Is Nothing Then
            With _ChannelControl
                .Top = 0
                .Left = 0
                .Width = Me.tabChannel.ClientSize.Width
                .Height = Me.tabChannel.ClientSize.Height
            End With
        End If

    End Sub

    Private Sub HALFirmwareDebugForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
End Namespace
