' HAL data types are the character codes of 'N' and 'S', and ReadWriteAccess is 1 + 2.
Namespace cyneLin.HAL

    Friend Enum HALDataType
        NumericValue = Asc("N"c)
        StringValue = Asc("S"c)
    End Enum

    Friend Enum HALAccessMode
        ReadOnlyAccess = 1
        WriteOnlyAccess = 2
        ReadWriteAccess = 3
    End Enum

End Namespace
