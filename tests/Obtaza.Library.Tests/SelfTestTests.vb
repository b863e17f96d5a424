''' <summary>
''' The library's own self-test, UnitTester.Execute, which ends in a modal message box and, when
''' something failed, a modal failures dialog. A timer on the same UI thread reads and closes each
''' modal window, so nothing waits for a user under the X server.
''' </summary>
<Collection("WinForms")>
Public Class SelfTestTests

    ''' <summary>
    ''' Runs Execute over an assembly and returns, per modal window shown, its type name and the
    ''' rows of any list it holds.
    ''' </summary>
    Private Shared Function ExecuteClosingModals(ByVal Target As Reflection.Assembly) As List(Of String)
        Dim Shown As New List(Of String)
        ControlTests.OnUIThread(
            Sub()
                Using Closer As New Windows.Forms.Timer With {.Interval = 100}
                    AddHandler Closer.Tick,
                        Sub()
                            For Each F In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(W) W.Modal).ToArray()
                                Dim Rows = F.Controls.OfType(Of Windows.Forms.ListView)().SelectMany(Function(L) L.Items.Cast(Of Windows.Forms.ListViewItem)()).Select(Function(I) I.Text)
                                Shown.Add(F.GetType().Name & String.Concat(Rows.Select(Function(R) "|" & R)))
                                F.Close()
                            Next
                        End Sub
                    Closer.Start()
                    aiLibrary.UnitTest.UnitTester.Execute(Target)
                End Using
            End Sub)
        Return Shown
    End Function

    <Fact>
    Public Sub LibrarySelfTestPassesAndSaysSoInABox()
        Dim Shown = ExecuteClosingModals(GetType(SignalLevel).Assembly)
        Assert.Empty(aiLibrary.UnitTest.UnitTester.Failures)
        Assert.Equal({"MessageBoxForm"}, Shown)
    End Sub

    <Fact>
    Public Sub FailuresAreListedInTheDialog()
        Dim Shown = ExecuteClosingModals(GetType(SelfTestTests).Assembly)
        Assert.Equal(2, aiLibrary.UnitTest.UnitTester.Failures.Count)
        Assert.Equal("MessageBoxForm", Shown(0))
        Dim Dialog = Assert.Single(Shown.Skip(1))
        Assert.StartsWith("UnitTestFailuresDisplay|", Dialog)
        Assert.Contains("|Thrown by a self-test", Dialog)
        Assert.Contains("|Asserted by a self-test", Dialog)
    End Sub

    ''' <summary>
    ''' Two self-tests in this assembly, found only by UnitTester.Execute: one throws, one asserts.
    ''' </summary>
    <aiLibrary.UnitTest.UnitTestMethod()>
    Private Shared Sub Throwing()
        Throw New InvalidOperationException("Thrown by a self-test")
    End Sub

    <aiLibrary.UnitTest.UnitTestMethod()>
    Private Shared Sub Asserting()
        aiLibrary.UnitTest.UnitTester.AssertFailure("Asserted by a self-test")
    End Sub

End Class
