Namespace cyneLin
''' <summary>
''' Describes a pattern coded as a sequence of bits
''' </summary>
''' <remarks></remarks>
Public Class BitPattern
    ''' <summary>
    ''' Bits are packed 32 per Integer word, least significant bit first. Bit i sits in word i \ 32
    ''' at offset i Mod 32, so bit 37 is bit 5 of word 1.
    ''' </summary>
    Private _Bits() As Integer = {}
    ''' <summary>
    ''' This counts bits added and can be less than 32 times the word count. High bits of the last
    ''' word are zero unless set through SetBit.
    ''' </summary>
    Private _BitCount As Integer = 0
    ''' <summary>
    ''' Gets the total number of words contained in the bit pattern
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property WordCount() As Integer
        Get
            Return _Bits.Length
        End Get
    End Property
    ''' <summary>
    ''' Gets one of the words in the pattern
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetWord(ByVal Index As Integer) As Integer
        Return _Bits(Index)
    End Function
    ''' <summary>
    ''' Gets the total number of bytes derived from this bit pattern
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property ByteCount() As Integer
        Get
            ' / is floating division here, so a partial byte rounds up: 9 bits give 2 bytes.
            Return CInt(Math.Ceiling(_BitCount / 8))
        End Get
    End Property
    ''' <summary>
    ''' Gets one of the bytes in the pattern
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetByte(ByVal Index As Integer) As Byte
        ' There are four bytes per word, and byte 0 is the lowest 8 bits of word 0. Byte 5 is
        ' therefore bits 8 to 15 of word 1.
        Dim Word = GetWord(Index \ 4)
        ' Shift binds tighter than And. And 255 discards the sign bits that >> copies in when bit
        ' 31 is set, keeping CByte in range.
        Return CByte(Word >> ((Index Mod 4) * 8) And 255)
    End Function
    ''' <summary>
    ''' Gets the index of the word containing the given bit
    ''' </summary>
    ''' <param name="BitIndex">The index of the bit in question</param>
    ''' <returns>The index of the word that contains the bit</returns>
    ''' <remarks></remarks>
    Private Function GetWordIndex(ByVal BitIndex As Integer) As Integer
        Return BitIndex \ 32
    End Function
    ''' <summary>
    ''' Gets the offset of the bit within the given word from BitIndex.GetWordIndex
    ''' </summary>
    ''' <param name="BitIndex">The index of the bit in question</param>
    ''' <returns>The offset of the given bit</returns>
    ''' <remarks></remarks>
    Private Function GetWordOffset(ByVal BitIndex As Integer) As Integer
        Return BitIndex Mod 32
    End Function
    ''' <summary>
    ''' Gets the number of bits in this pattern
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BitCount() As Integer
        Get
            Return _BitCount
        End Get
    End Property
    ''' <summary>
    ''' Adds a bit with the given value
    ''' </summary>
    ''' <param name="Value">TRUE for a set bit (1), FALSE for a cleared bit (0)</param>
    ''' <remarks></remarks>
    Public Sub AddBit(ByVal Value As Boolean)
        _BitCount += 1
        ' The count is raised first because SetBit is asked for the new last index. ReDim Preserve
        ' adds a zeroed word each time the count crosses a 32-bit boundary.
        Dim WordIndex = GetWordIndex(_BitCount - 1)
        If WordIndex >= _Bits.Count Then ReDim Preserve _Bits(WordIndex)
        SetBit(_BitCount - 1, Value)
    End Sub
    ''' <summary>
    ''' Sets or clears the given bit
    ''' </summary>
    ''' <param name="BitIndex">The index of the bit</param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub SetBit(ByVal BitIndex As Integer, ByVal Value As Boolean)
        Dim WordIndex = GetWordIndex(BitIndex)
        If WordIndex < 0 Or WordIndex >= _Bits.Count Then Throw New IndexOutOfRangeException("The bit index " & BitIndex & " is invalid or exceeds the number of bits present (" & _BitCount & ")")
        Dim WordOffset = GetWordOffset(BitIndex)
        If Value Then
            ' Offset 31 shifts into the sign bit, so words can be negative; readers mask rather
            ' than compare values.
            _Bits(WordIndex) = _Bits(WordIndex) Or (1 << WordOffset)
        Else
            _Bits(WordIndex) = _Bits(WordIndex) And Not (1 << WordOffset)
        End If
    End Sub
    ''' <summary>
    ''' Gets the value of the given bit
    ''' </summary>
    ''' <param name="BitIndex">The index of the bit</param>
    ''' <returns>TRUE if set (1), FALSE if cleared (0)</returns>
    ''' <remarks></remarks>
    Public Function GetBit(ByVal BitIndex As Integer) As Boolean
        Dim WordIndex = GetWordIndex(BitIndex)
        If WordIndex < 0 Or WordIndex >= _Bits.Count Then Throw New IndexOutOfRangeException("The bit index " & BitIndex & " is invalid or exceeds the number of bits present (" & _BitCount & ")")
        Dim WordOffset = GetWordOffset(BitIndex)
        Return (_Bits(WordIndex) And (1 << WordOffset)) <> 0
    End Function

    ''' <summary>
    ''' Clears the bit pattern
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        ' Resetting to an empty array means the next AddBit allocates from word 0 again.
        _BitCount = 0
        _Bits = {}
    End Sub
    ''' <summary>
    ''' Adds the given number of bits, all set
    ''' </summary>
    ''' <param name="Count"></param>
    ''' <remarks></remarks>
    Public Sub AddSetBits(ByVal Count As Integer)
        ' A zero or negative Count adds nothing.
        For i = 1 To Count
            AddBit(True)
        Next
    End Sub
    ''' <summary>
    ''' Adds the given number of bits, all cleared
    ''' </summary>
    ''' <param name="Count">The number of bits to add</param>
    ''' <remarks></remarks>
    Public Sub AddClearedBits(ByVal Count As Integer)
        For i = 1 To Count
            AddBit(False)
        Next
    End Sub
    ''' <summary>
    ''' Adds the given number of bits, alternating up and down
    ''' </summary>
    ''' <param name="Count">The number of bits to add</param>
    ''' <param name="StartWithSetBit">TRUE if the pattern should start with a set bit, else FALSE to start with a cleared bit</param>
    ''' <remarks></remarks>
    Public Sub AddAlternatingBits(ByVal Count As Integer, ByVal StartWithSetBit As Boolean)
        For i = 1 To Count
            ' Count 4 starting with a set bit gives 1, 0, 1, 0.
            AddBit(StartWithSetBit)
            StartWithSetBit = Not StartWithSetBit
        Next
    End Sub
    ''' <summary>
    ''' Adds the bits in the given byte, starting with the low order bit
    ''' </summary>
    ''' <param name="Value">The value to convert into a bit pattern</param>
    ''' <remarks></remarks>
    Public Sub AddByte_LSBFirst(ByVal Value As Byte)
        For i = 0 To 7
            ' 0x06 adds 0, 1, 1, 0, 0, 0, 0, 0.
            AddBit((Value And (1 << i)) <> 0)
        Next
    End Sub
    ''' <summary>
    ''' Adds the bits in the given byte, starting with the high order bit
    ''' </summary>
    ''' <param name="Value">The value to convert into a bit pattern</param>
    ''' <remarks></remarks>
    Public Sub AddByte_MSBFirst(ByVal Value As Byte)
        For i = 0 To 7
            ' 0x06 adds 0, 0, 0, 0, 0, 1, 1, 0.
            AddBit((Value And (1 << (7 - i))) <> 0)
        Next
    End Sub
End Class
End Namespace
