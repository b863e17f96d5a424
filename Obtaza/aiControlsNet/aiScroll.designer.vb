Namespace aiControlsNet
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class aiScroll
    Inherits aiHotTrackingControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Control Designer
    ' It can be modified using the Control Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' aiScroll
        ' 
        Me.SuspendLayout()
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "aiScroll"
        Me.Size = New System.Drawing.Size(336, 320)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
