' Shows each failure the unit tester recorded as a list view row with its class, source and
' exception message, and keeps the list filling the form's client area on resize.
Imports System.Windows.Forms

Namespace aiLibrary
Public Class UnitTestFailuresDisplay

    Private Sub UnitTestFailures_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With lst_Failures
            .View = View.Details
            With .Columns
                .Add("Description")
                .Add("Class")
                .Add("Source")
                .Add("Exception")
            End With
            ' Reads the shared list as Execute left it when this form loads.
            For Each Failure As aiLibrary.UnitTest.UnitTester.Failure In Obtaza.aiLibrary.UnitTest.UnitTester.Failures
                With lst_Failures.Items.Add(Failure.Description).SubItems
                    .Add(Failure.ClassName)
                    .Add(Failure.Context)
                    ' Failures from AssertFailure carry no exception, so that cell stays blank.
                    If Not Failure.ex Is Nothing Then .Add(Failure.ex.Message)
                End With
            Next

            ' Sizing after the rows are added fits each width to its cell text.
            For Each col As ColumnHeader In .Columns
                col.AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            Next

        End With
    End Sub

    Private Sub UnitTestFailures_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        With lst_Failures
            .Left = 0
            .Top = 0
            .Width = ClientRectangle.Width
            .Height = ClientRectangle.Height
        End With
    End Sub

End Class
End Namespace
