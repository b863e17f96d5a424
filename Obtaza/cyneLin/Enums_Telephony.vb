' Line state and polarity codes; Disconnected and Normal are zero, which makes them the defaults.
Namespace cyneLin
Public Enum Telephone_Line_State As Integer
    Disconnected = 0
    Off_Hook = 1
    On_Hook = 2
    In_Use = 3
End Enum

Public Enum Telephone_Line_Polarity As Integer
    Normal = 0
    Reversed = 1
End Enum

End Namespace
