' Abstract check box look under GraphicalEllement; XPCheckBoxStyle derives from it.
Namespace aiControlsNet
Public MustInherit Class CheckBoxStyle
    Inherits GraphicalEllement

End Class
End Namespace
