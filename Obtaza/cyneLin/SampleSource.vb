' Sample channel keys; ArraySampleWriter's sorted list orders channels by these values.
Namespace cyneLin
Public Enum SampleSource As Integer
    AC_Voltage = 0
    DC_Voltage = 1
    DC_Current = 2
End Enum

End Namespace
