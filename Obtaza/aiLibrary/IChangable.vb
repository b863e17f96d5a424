' Declares the Changed event that objects raise after their values are edited.
Namespace aiLibrary

Public Interface IChangable

    Event Changed(ByVal Sender As Object, ByVal E As EventArgs)

End Interface

End Namespace
