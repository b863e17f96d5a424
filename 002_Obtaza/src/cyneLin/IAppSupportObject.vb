Namespace cyneLin
''' <summary>
''' With no access modifier this interface is Friend, visible only inside this assembly.
''' </summary>
Interface IAppSupportObject

    Sub Shutdown()

End Interface


End Namespace
