Namespace cyneLin.HAL
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HALFirmwareDebugForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainTab = New System.Windows.Forms.TabControl
        Me.tabChannel = New System.Windows.Forms.TabPage
        Me.MainTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainTab
        '
        Me.MainTab.Controls.Add(Me.tabChannel)
        Me.MainTab.Location = New System.Drawing.Point(12, 12)
        Me.MainTab.Name = "MainTab"
        Me.MainTab.SelectedIndex = 0
        Me.MainTab.Size = New System.Drawing.Size(980, 600)
        Me.MainTab.TabIndex = 0
        '
        'tabChannel
        '
        Me.tabChannel.Location = New System.Drawing.Point(4, 22)
        Me.tabChannel.Name = "tabChannel"
        Me.tabChannel.Padding = New System.Windows.Forms.Padding(3)
        Me.tabChannel.Size = New System.Drawing.Size(972, 574)
        Me.tabChannel.TabIndex = 1
        Me.tabChannel.Text = "Communications and Trace"
        Me.tabChannel.UseVisualStyleBackColor = True
        '
        'HALFirmwareDebugForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1005, 626)
        Me.Controls.Add(Me.MainTab)
        Me.Name = "HALFirmwareDebugForm"
        Me.Text = "ApplicationDebugForm"
        Me.MainTab.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Protected WithEvents MainTab As System.Windows.Forms.TabControl
    Friend WithEvents tabChannel As System.Windows.Forms.TabPage
End Class
End Namespace
