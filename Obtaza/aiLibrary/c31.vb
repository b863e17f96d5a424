Namespace aiLibrary
Public Class C31

    ''' <summary>
    ''' BitConverter reads four bytes at Index in machine byte order, so Data needs at least Index +
    ''' 4 bytes.
    ''' </summary>
    Public Shared Function C31toIEEE(ByVal Data() As Byte, ByVal Index As Int32) As Single
        'Taken from http://uaudio.uaudio.com/quadralcopy/download/footnotes.txt

        '-----< define retval >-----
        Dim sCompressed As Int32
        '-----< define accumulator and bitfield values >-----
        Dim lBitValue As Int64
        '-----< build the 32-bit compressed value >-----
        sCompressed = BitConverter.ToInt32(Data, Index)
        '-----< if any bit is set, special case the zeros >-----
        If (sCompressed And &HFF000000&) = &H80000000& Then 's and 1 bit set?
            ' A top byte of &H80 is handled as zero whatever the other bits hold, so the result is
            ' 0.0.
            lBitValue = &H0&
        Else
            If (sCompressed And &H800000) = &H0& Then 'is 1-bit set in data?
                lBitValue = ((((sCompressed Xor &H80000000&) And &HFF000000&) - &H1000000&) >> 1) + (sCompressed And &H7FFFFF)
            Else
                lBitValue = (((((sCompressed Xor &H80000000&) And &HFF000000&) - &H1000000&) >> 1) + ((Not sCompressed) + 1& And &HFFFFFF&)) Or &H80000000&
            End If
        End If
        lBitValue = lBitValue And &HFFFFFFFE&
        '-----< return true value >-----
        Return BitConverter.ToSingle(BitConverter.GetBytes(CUInt(lBitValue)), 0)
    End Function
End Class
End Namespace
