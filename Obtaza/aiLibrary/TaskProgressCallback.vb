' Progress callback that takes a completion percentage and an array of message lines.
Namespace aiLibrary

Public Delegate Sub TaskProgressCallback(ByVal PercentComplete As Double, ByVal Message As String())

End Namespace
