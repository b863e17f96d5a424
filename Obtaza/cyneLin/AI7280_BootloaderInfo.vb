' Registers the AI-7280 bootloader description (7280, 1) as an attribute usable on bootloader
' classes.
Namespace cyneLin
Friend Class AI7280BootloaderInfo
    Inherits HALBootloaderInfo
    Public Sub New()
        MyBase.New(7280, 1)
    End Sub
End Class
Friend Class AI7280BootloaderAttribute
    Inherits HALBootloaderAttribute
    Public Sub New()
        MyBase.New(New AI7280BootloaderInfo)
    End Sub
End Class
End Namespace
