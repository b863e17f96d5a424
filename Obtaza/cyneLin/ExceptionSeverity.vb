' Two severity levels; Critical is 0, so it is the default.
Namespace cyneLin
Public Enum ExceptionSeverity As Integer
    Critical
    Minor
End Enum
End Namespace
