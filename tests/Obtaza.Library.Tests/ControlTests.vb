''' <summary>
''' The aiControlsNet controls hosted on a form under the X server: rows of the report list paint
''' and take clicks, its scroll bar moves the rows, and the toggle button flips on a click.
''' </summary>
<Collection("WinForms")>
Public Class ControlTests

    ''' <summary>
    ''' Runs a WinForms action on its own STA thread, as a program's UI thread would, and fails
    ''' rather than hangs if it never returns.
    ''' </summary>
    Friend Shared Sub OnUIThread(ByVal Action As Action)
        ' An exception thrown on the new thread would not reach the test thread, so it is kept
        ' here and rethrown after Join.
        Dim Failure As Exception = Nothing
        Dim T As New Threading.Thread(Sub()
                                          Try
                                              Action()
                                          Catch ex As Exception
                                              Failure = ex
                                          End Try
                                      End Sub)
        ' As a background thread it does not keep the process alive if the action is still hung
        ' after the timeout.
        T.IsBackground = True
        ' WinForms needs a single-threaded apartment, and the apartment must be set before Start.
        T.SetApartmentState(Threading.ApartmentState.STA)
        T.Start()
        ' Join waits up to 30 s; False means the action is still running.
        Assert.True(T.Join(30000), "The UI thread is blocked")
        ' Wrapping the exception keeps the original, with its stack trace, as InnerException.
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub

    ''' <summary>
    ''' A left click: the cursor is put over the point, then the control gets its press and release.
    ''' </summary>
    Private Shared Sub Click(ByVal C As Windows.Forms.Control, ByVal X As Integer, ByVal Y As Integer)
        Windows.Forms.Cursor.Position = C.PointToScreen(New Drawing.Point(X, Y))
        ' OnMouseDown and OnMouseUp are protected, so reflection calls them directly and no window
        ' message is involved. The event arguments carry client coordinates.
        For Each Handler In {"OnMouseDown", "OnMouseUp"}
            GetType(Windows.Forms.Control).GetMethod(Handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
                .Invoke(C, {New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, X, Y, 0)})
        Next
        ' Lets queued messages, such as repaints caused by the click, run before the caller
        ' asserts.
        Windows.Forms.Application.DoEvents()
    End Sub

    <Fact>
    Public Sub ReportListRowsPaintAndScrollWithItsBar()
        OnUIThread(
            Sub()
                Dim Rows As New aiLibrary.Collections.ChangableList(Of Object)
                ' Thirty rows are enough for the 100-pixel-high list to show a visible scroll bar.
                For I = 0 To 29
                    Rows.Add("row " & I)
                Next
                Dim List As New aiControlsNet.aiReportList With {.Size = New Drawing.Size(200, 100), .List = Rows}
                Dim Clicked As Object = Nothing
                AddHandler List.ClickOnItem, Sub(Item) Clicked = Item
                Using Host As New Windows.Forms.Form With {.ClientSize = New Drawing.Size(240, 160), .StartPosition = Windows.Forms.FormStartPosition.Manual}
                    Host.Controls.Add(List)
                    ' Showing the form creates the window handles that the controls paint into.
                    Host.Show()
                    List.CanScrollVertically = True
                    ' Paints now, so the rows are laid out before the first click.
                    List.Refresh()
                    Click(List, 10, 3)
                    Assert.Equal("row 0", Clicked)
                    ' Which row sits at y = 60 depends on the row height, so only "not row 0" is
                    ' checked. The item is kept for the last check.
                    Click(List, 10, 60)
                    Dim Lower = CStr(Clicked)
                    Assert.NotEqual("row 0", Lower)

                    ' Of the list's child scroll bars, exactly one is expected to be visible.
                    Dim Bar = List.Controls.OfType(Of aiControlsNet.aiScroll)().Single(Function(S) S.Visible)
                    Dim Moves = 0
                    AddHandler Bar.ValueChanged, Sub(S, E) Moves += 1
                    ' The lowest button on the bar is taken as the one that scrolls down.
                    Dim DownButton = Bar.Controls.OfType(Of aiControlsNet.aiControlButton)().OrderBy(Function(B) B.Top).Last()
                    Click(DownButton, 2, 2)
                    Assert.Equal(1, Moves)
                    Assert.True(Bar.Values.Value > 0)
                    List.Refresh()
                    ' After one step down, the top row is no longer row 0.
                    Click(List, 10, 3)
                    Assert.NotEqual("row 0", Clicked)
                    ' Setting Value directly scrolls back to the top. The same point then hits the
                    ' same row as before, so the row hit depends only on the point and the scroll
                    ' value.
                    Bar.Values.Value = 0
                    List.Refresh()
                    Click(List, 10, 60)
                    Assert.Equal(Lower, Clicked)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub ToggleButtonFlipsOnEachClickAndRaisesItsEvent()
        OnUIThread(
            Sub()
                Dim Toggle As New aiControlsNet.aiToggleButton With {.Size = New Drawing.Size(40, 20), .Location = New Drawing.Point(10, 10)}
                Dim Clicks = 0
                AddHandler Toggle.ButtonClick, Sub(S, E) Clicks += 1
                Using Host As New Windows.Forms.Form With {.ClientSize = New Drawing.Size(100, 60), .StartPosition = Windows.Forms.FormStartPosition.Manual}
                    Host.Controls.Add(Toggle)
                    Host.Show()
                    Click(Toggle, 20, 10)
                    Assert.True(Toggle.IsButtonDepressed)
                    Assert.Equal(1, Clicks)
                    Click(Toggle, 20, 10)
                    Assert.False(Toggle.IsButtonDepressed)
                    Assert.Equal(2, Clicks)
                    ' A disabled toggle neither changes state nor raises ButtonClick.
                    Toggle.Enabled = False
                    Click(Toggle, 20, 10)
                    Assert.False(Toggle.IsButtonDepressed)
                    Assert.Equal(2, Clicks)
                End Using
            End Sub)
    End Sub

End Class
