Imports Obtaza.aiControlsNet

Namespace cyneLin.Channels
Partial Class ComTraceControl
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

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DefaultReportPaintAdapter1 As aiControlsNet.DefaultReportPaintAdapter = New Obtaza.aiControlsNet.DefaultReportPaintAdapter
        Dim ChangableList1 As Obtaza.aiLibrary.Collections.ChangableList(Of Object) = New Obtaza.aiLibrary.Collections.ChangableList(Of Object)
        Me.lst_Trace = New Obtaza.aiControlsNet.aiReportList
        Me.chk_Freeze = New System.Windows.Forms.CheckBox
        Me.grp_Filter = New System.Windows.Forms.GroupBox
        Me.btn_Filters = New System.Windows.Forms.Button
        Me.cbo_PaintFilter = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'lst_Trace
        '
        Me.lst_Trace.BackColor = System.Drawing.Color.White
        Me.lst_Trace.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lst_Trace.CanScrollHorizontally = False
        Me.lst_Trace.CanScrollVertically = True
        Me.lst_Trace.DefaultPaintAdapter = DefaultReportPaintAdapter1
        Me.lst_Trace.ItemMargin = 2
        Me.lst_Trace.List = ChangableList1
        Me.lst_Trace.Location = New System.Drawing.Point(12, 32)
        Me.lst_Trace.Name = "lst_Trace"
        Me.lst_Trace.Numbered = False
        Me.lst_Trace.Selectable = True
        Me.lst_Trace.Size = New System.Drawing.Size(649, 380)
        Me.lst_Trace.TabIndex = 0
        '
        'chk_Freeze
        '
        Me.chk_Freeze.Appearance = System.Windows.Forms.Appearance.Button
        Me.chk_Freeze.AutoSize = True
        Me.chk_Freeze.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chk_Freeze.Location = New System.Drawing.Point(12, 3)
        Me.chk_Freeze.Name = "chk_Freeze"
        Me.chk_Freeze.Size = New System.Drawing.Size(55, 23)
        Me.chk_Freeze.TabIndex = 1
        Me.chk_Freeze.Text = "Freeze"
        Me.chk_Freeze.UseVisualStyleBackColor = True
        '
        'grp_Filter
        '
        Me.grp_Filter.Location = New System.Drawing.Point(73, 32)
        Me.grp_Filter.Name = "grp_Filter"
        Me.grp_Filter.Size = New System.Drawing.Size(211, 169)
        Me.grp_Filter.TabIndex = 2
        Me.grp_Filter.TabStop = False
        Me.grp_Filter.Text = "Filters"
        Me.grp_Filter.Visible = False
        '
        'btn_Filters
        '
        Me.btn_Filters.Location = New System.Drawing.Point(73, 3)
        Me.btn_Filters.Name = "btn_Filters"
        Me.btn_Filters.Size = New System.Drawing.Size(63, 23)
        Me.btn_Filters.TabIndex = 3
        Me.btn_Filters.Text = "Filters"
        Me.btn_Filters.UseVisualStyleBackColor = True
        '
        'cbo_PaintFilter
        '
        Me.cbo_PaintFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbo_PaintFilter.FormattingEnabled = True
        Me.cbo_PaintFilter.Location = New System.Drawing.Point(142, 5)
        Me.cbo_PaintFilter.Name = "cbo_PaintFilter"
        Me.cbo_PaintFilter.Size = New System.Drawing.Size(238, 21)
        Me.cbo_PaintFilter.TabIndex = 4
        '
        'ComTraceControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cbo_PaintFilter)
        Me.Controls.Add(Me.btn_Filters)
        Me.Controls.Add(Me.grp_Filter)
        Me.Controls.Add(Me.chk_Freeze)
        Me.Controls.Add(Me.lst_Trace)
        Me.Name = "ComTraceControl"
        Me.Size = New System.Drawing.Size(676, 423)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lst_Trace As Obtaza.aiControlsNet.aiReportList
    Friend WithEvents chk_Freeze As System.Windows.Forms.CheckBox
    Friend WithEvents grp_Filter As System.Windows.Forms.GroupBox
    Friend WithEvents btn_Filters As System.Windows.Forms.Button
    Friend WithEvents cbo_PaintFilter As System.Windows.Forms.ComboBox

End Class
End Namespace
