' Shows a CommunicationTrace through a ComTraceFilter in a list, with a freeze checkbox, a paint
' adapter selector and a set of filter checkboxes. Setting Trace builds a new filter, gives it to
' the list and rebuilds the checkboxes by reflection from the filter's readable and writable
' Boolean properties. A click maps a box back to its property by name, so the filter state is kept
' only in the filter.
Imports System.Reflection

Namespace cyneLin.Channels
Friend Class ComTraceControl
    Private _Trace As CommunicationTrace = Nothing
    Private _Filter As ComTraceFilter
    Private _FilterBoxes As New List(Of CheckBox)

    Public Property Trace() As CommunicationTrace
        Get
            Return _Trace
        End Get
        Set(ByVal value As CommunicationTrace)
            ' The filter is cleared first so that UpdateCheckboxes shows no boxes when the new
            ' trace is Nothing. Each trace that is not Nothing gets its own new filter with
            ' default settings.
            _Filter = Nothing
            _Trace = value
            If _Trace IsNot Nothing Then
                _Filter = New ComTraceFilter(_Trace)
                lst_Trace.List = _Filter
                chk_Freeze.Checked = _Trace.IsFrozen
            Else
                lst_Trace.List = Nothing
            End If
            UpdateCheckboxes()
        End Set
    End Property

    ''' <summary>
    ''' Boxes are stacked down from Top 15, each placed below the previous one by its height. With
    ''' two boxes 24 high the last one ends at 63, so the group becomes 68 tall. Old boxes are
    ''' unhooked, removed and disposed first so that repeated rebuilds leave nothing behind.
    ''' </summary>
    Private Sub UpdateCheckboxes()
        Dim Left As Integer = 5
        Dim Top As Integer = 15
        For Each OldItem As CheckBox In _FilterBoxes
            RemoveHandler OldItem.Click, AddressOf FilterCheckClick
            grp_Filter.Controls.Remove(OldItem)
            OldItem.Dispose()
        Next
        _FilterBoxes.Clear()
        If _Filter IsNot Nothing Then
            For Each Info As PropertyInfo In _Filter.GetType.GetProperties()
                With Info
                    If Not .CanRead Or Not .CanWrite Then Continue For
                    If Not .PropertyType Is GetType(Boolean) Then Continue For
                    Dim NewItem As New CheckBox
                    NewItem.Checked = CBool(.GetValue(_Filter, New Object() {}))
                    ' Underscores become spaces in the label, so Show_Raw_Reads_And_Writes shows
                    ' as Show Raw Reads And Writes. FilterCheckClick reverses this mapping to find
                    ' the property.
                    NewItem.Text = .Name.Replace("_", " ")
                    NewItem.AutoSize = True
                    NewItem.Left = Left
                    NewItem.Top = Top
                    AddHandler NewItem.Click, AddressOf FilterCheckClick
                    Top += NewItem.Height
                    grp_Filter.Controls.Add(NewItem)
                    _FilterBoxes.Add(NewItem)
                End With
            Next
            grp_Filter.Height = Top + 5
        End If
    End Sub

    Private Sub FilterCheckClick(ByVal Sender As Object, ByVal EventArgs As System.EventArgs)
        If _Filter Is Nothing Then Return
        Dim Box As CheckBox = TryCast(Sender, CheckBox)
        If Box IsNot Nothing Then
            ' Turning the spaces back into underscores recovers the property name, which works
            ' because property names hold no spaces.
            Dim Name As String = Box.Text.Replace(" ", "_")
            For Each Info As PropertyInfo In _Filter.GetType.GetProperties()
                With Info
                    If .Name = Name Then
                        .SetValue(_Filter, Box.Checked, New Object() {})
                        Exit For
                    End If
                End With
            Next
        End If
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call. 

    End Sub

    Private Sub ComTraceControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        For Each Adapter As ComTracePaintAdapter In ComTracePaintAdapter.AvailableAdapters
            cbo_PaintFilter.Items.Add(Adapter)
        Next
        ' This needs at least one adapter in the list. Selecting item 0 fires
        ' SelectedIndexChanged, but the next line then replaces the list's adapter with a fresh
        ' DefaultComTracePaintAdapter.
        cbo_PaintFilter.SelectedItem = cbo_PaintFilter.Items(0)
        lst_Trace.DefaultPaintAdapter = New DefaultComTracePaintAdapter
    End Sub

    Private Sub cbo_PaintFilter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbo_PaintFilter.SelectedIndexChanged
        Dim Adapter As Obtaza.aiControlsNet.IPaintAdapter = TryCast(cbo_PaintFilter.SelectedItem, Obtaza.aiControlsNet.IPaintAdapter)
        If Adapter Is Nothing Then Return
        lst_Trace.DefaultPaintAdapter = Adapter
    End Sub

    ''' <summary>
    ''' This also runs on VisibleChanged, so the list fills the area below the freeze checkbox
    ''' whenever the control is shown.
    ''' </summary>
    Private Sub ComTraceControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize, Me.VisibleChanged
        With lst_Trace
            .Left = 0
            .Top = chk_Freeze.Bottom
            .Width = Me.ClientSize.Width
            .Height = Me.ClientSize.Height - .Top
        End With
    End Sub

    Private Sub chk_Freeze_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chk_Freeze.Click
        If _Trace Is Nothing Then Return
        _Trace.IsFrozen = chk_Freeze.Checked
    End Sub

    Private Sub btn_Filters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Filters.Click
        grp_Filter.Visible = Not grp_Filter.Visible
    End Sub
End Class
End Namespace
