Namespace cyneLin
''' <summary>
''' Marks an object that describes what an aiDevice can do (see Capabilities).
''' </summary>
Public Interface ICapabilities
End Interface
End Namespace
