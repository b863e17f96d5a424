' Declares two exceptions for invalid and unsupported media; their Friend constructors let only
' code in this assembly create them.
Namespace aiLibrary
    Public Class InvalidMediaException
        Inherits ApplicationException

        Friend Sub New(ByVal Msg As String)
            MyBase.New(Msg)
        End Sub
    End Class

    Public Class UnsupportedMediaException
        Inherits ApplicationException
        Friend Sub New(ByVal Msg As String)
            MyBase.New(Msg)
        End Sub
    End Class

End Namespace
