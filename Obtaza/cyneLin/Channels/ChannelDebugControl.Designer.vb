Namespace cyneLin.Channels
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChannelDebugControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container
        Me.MainTab = New System.Windows.Forms.TabControl
        Me.tabGeneral = New System.Windows.Forms.TabPage
        Me.rtb_General = New System.Windows.Forms.RichTextBox
        Me.tabTrace = New System.Windows.Forms.TabPage
        Me.timer_Refresh = New System.Windows.Forms.Timer(Me.components)
        Me.TraceView = New Obtaza.cyneLin.Channels.ComTraceControl
        Me.MainTab.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        Me.tabTrace.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainTab
        '
        Me.MainTab.Controls.Add(Me.tabGeneral)
        Me.MainTab.Controls.Add(Me.tabTrace)
        Me.MainTab.Location = New System.Drawing.Point(3, 0)
        Me.MainTab.Name = "MainTab"
        Me.MainTab.SelectedIndex = 0
        Me.MainTab.Size = New System.Drawing.Size(841, 475)
        Me.MainTab.TabIndex = 0
        '
        'tabGeneral
        '
        Me.tabGeneral.Controls.Add(Me.rtb_General)
        Me.tabGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Padding = New System.Windows.Forms.Padding(3)
        Me.tabGeneral.Size = New System.Drawing.Size(833, 449)
        Me.tabGeneral.TabIndex = 0
        Me.tabGeneral.Text = "General"
        Me.tabGeneral.UseVisualStyleBackColor = True
        '
        'rtb_General
        '
        Me.rtb_General.Location = New System.Drawing.Point(6, 6)
        Me.rtb_General.Name = "rtb_General"
        Me.rtb_General.Size = New System.Drawing.Size(301, 437)
        Me.rtb_General.TabIndex = 0
        Me.rtb_General.Text = ""
        '
        'tabTrace
        '
        Me.tabTrace.Controls.Add(Me.TraceView)
        Me.tabTrace.Location = New System.Drawing.Point(4, 22)
        Me.tabTrace.Name = "tabTrace"
        Me.tabTrace.Padding = New System.Windows.Forms.Padding(3)
        Me.tabTrace.Size = New System.Drawing.Size(833, 449)
        Me.tabTrace.TabIndex = 1
        Me.tabTrace.Text = "Trace"
        Me.tabTrace.UseVisualStyleBackColor = True
        '
        'timer_Refresh
        '
        Me.timer_Refresh.Interval = 1000
        '
        'TraceView
        '
        Me.TraceView.Location = New System.Drawing.Point(3, 6)
        Me.TraceView.Name = "TraceView"
        Me.TraceView.Size = New System.Drawing.Size(796, 437)
        Me.TraceView.TabIndex = 0
        Me.TraceView.Trace = Nothing
        '
        'ChannelDebugControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.Controls.Add(Me.MainTab)
        Me.Name = "ChannelDebugControl"
        Me.Size = New System.Drawing.Size(869, 492)
        Me.MainTab.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tabTrace.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainTab As System.Windows.Forms.TabControl
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents tabTrace As System.Windows.Forms.TabPage
    Friend WithEvents timer_Refresh As System.Windows.Forms.Timer
    Friend WithEvents rtb_General As System.Windows.Forms.RichTextBox
    Private WithEvents TraceView As ComTraceControl

End Class
End Namespace
