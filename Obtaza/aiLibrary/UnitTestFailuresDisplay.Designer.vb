Namespace aiLibrary
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UnitTestFailuresDisplay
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
        Me.lst_Failures = New System.Windows.Forms.ListView()
        Me.SuspendLayout()
        '
        'lst_Failures
        '
        Me.lst_Failures.Location = New System.Drawing.Point(3, 12)
        Me.lst_Failures.Name = "lst_Failures"
        Me.lst_Failures.Size = New System.Drawing.Size(483, 423)
        Me.lst_Failures.TabIndex = 2
        Me.lst_Failures.UseCompatibleStateImageBehavior = False
        Me.lst_Failures.View = System.Windows.Forms.View.Details
        '
        'UnitTestFailuresDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(498, 504)
        Me.Controls.Add(Me.lst_Failures)
        Me.Name = "UnitTestFailuresDisplay"
        Me.Text = "UnitTestFailures"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lst_Failures As System.Windows.Forms.ListView
End Class
End Namespace
