Namespace cyneLin
    ''' <summary>
    ''' Bytes are added one at a time. Value is an array so wider checksums fit; one-byte checksums
    ''' read Value(0).
    ''' </summary>
    Public MustInherit Class ChecksumCalculator
        ''' <summary>
        ''' Resets the checksum value to 0
        ''' </summary>
        Public MustOverride Sub Clear()

        ''' <summary>
        ''' Adds a byte to the checksum
        ''' </summary>
        ''' <param name="Value">The data to add to the checksum</param>
        ''' <remarks>Depending on the type of checksum, overflow or overrun of the checksum is possible.</remarks>
        Public MustOverride Sub Add(Value As Byte)

        ''' <summary>
        ''' Gets the current value of the checksum as a byte
        ''' </summary>
        ''' <remarks>The value of the checksum must be represented in little endian order</remarks>
        Public MustOverride ReadOnly Property Value As Byte()
    End Class
End Namespace
