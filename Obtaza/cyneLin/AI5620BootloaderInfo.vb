' Describes the bootloader by passing the fixed values 5620 and 1 to its base.
Namespace cyneLin

	Friend Class AI5620BootloaderInfo
		Inherits HALBootloaderInfo

		Public Sub New()
			MyBase.New(5620, 1)
		End Sub

	End Class
End Namespace
