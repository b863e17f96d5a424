' Marks a type with a new AI5620BootloaderInfo, passed to the base attribute.
Namespace cyneLin

	Friend Class AI5620BootloaderAttribute
		Inherits HALBootloaderAttribute

		Public Sub New()
			MyBase.New(New AI5620BootloaderInfo)
		End Sub
	End Class

End Namespace
