Namespace cyneLin
''' <summary>
''' A sink for recorded samples.
''' </summary>
Public Interface ISampleWriter
    ReadOnly Property IsFinished() As Boolean
End Interface
End Namespace
