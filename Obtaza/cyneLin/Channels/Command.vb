' Holds one command string with a reference number, an optional trace name and a flag for whether
' a reply is expected; because the constructor is Protected, code outside the class and its
' subclasses gets instances through the shared Create factory.
Option Explicit On
Option Strict On
Namespace cyneLin.Channels

    Friend Class Command
        Inherits Communication
        Public ReadOnly RefNum As Integer = 0
        Public ReadOnly CommandText As String = ""
        Public ReadOnly ExpectResponse As Boolean = True

        Protected Sub New(RefNum As Integer, Command As String, Optional ExpectResponse As Boolean = True, Optional TraceName As String = "")
            Me.RefNum = RefNum
            Me.CommandText = Command
            _TraceName = TraceName
            Me.ExpectResponse = ExpectResponse
        End Sub
        ''' <summary>
        ''' When no trace name is set, TraceName falls back to this text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Command " & CommandText
        End Function

        Friend Shared Function Create(RefNum As Integer, Command As String, Optional ExpectResponse As Boolean = True, Optional TraceName As String = "") As Command
            Return New Command(RefNum, Command, ExpectResponse, TraceName)
        End Function

    End Class


End Namespace
