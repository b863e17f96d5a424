Namespace cyneLin
''' <summary>
''' Describes a pattern as a sequence of bytes
''' </summary>
''' <remarks></remarks>
Public Class BytePattern
    ''' <summary>
    ''' Defines the type of parity required
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CharacterParity
        ''' <summary>
        ''' No parity is required
        ''' </summary>
        ''' <remarks></remarks>
        None = 0
        ''' <summary>
        ''' Even parity is required
        ''' </summary>
        ''' <remarks></remarks>
        Even = 1
        ''' <summary>
        ''' Odd parity is required
        ''' </summary>
        ''' <remarks></remarks>
        Odd = 2
    End Enum
    ''' <summary>
    ''' The list of bytes
    ''' </summary>
    ''' <remarks></remarks>
    Protected _Bytes As New List(Of Byte)
    ''' <summary>
    ''' The checksum engine to use
    ''' </summary>
    ''' <remarks></remarks>
    Protected _Checksum As ChecksumCalculator = Nothing
    ''' <summary>
    ''' True if changes are to be inhibited
    ''' </summary>
    ''' <remarks></remarks>
    Private _InhibitChanges As Boolean = False
    ''' <summary>
    ''' Signals handlers that the pattern has changed across some or all of its extent
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="E"></param>
    ''' <remarks></remarks>
    Public Event Changed(ByVal Sender As Object, ByVal E As EventArgs)
    ''' <summary>
    ''' Creates a new byte pattern
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new instance
    ''' </summary>
    ''' <param name="Checksum">The checksum engine</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Checksum As ChecksumCalculator)
        ' The engine is fed every byte passed to Add; Nothing means no checksum is kept.
        _Checksum = Checksum
    End Sub
    ''' <summary>
    ''' Stops calculations from native state changes (such as clearing the array) from signalling an update
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This is a native state and is used to block certain actions in derived classes before
    ''' the subclass is fully initialised</remarks>
    Protected Property InhibitChanges() As Boolean
        Get
            Return _InhibitChanges
        End Get
        Set(ByVal value As Boolean)
            _InhibitChanges = value
        End Set
    End Property
    ''' <summary>
    ''' Signals a change of the pattern
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnChange()
        ' InhibitChanges suppresses both the subclass hook and the Changed event, so a subclass
        ' can fill the list before it is ready to react.
        If _InhibitChanges Then Exit Sub
        ' The hook runs before the event so that handlers see any state the subclass recalculates.
        OnBytesChanged()
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Child pattern instances should consider implementing this method to check their own internal state
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnBytesChanged()
    End Sub
    ''' <summary>
    ''' Gets the number of bytes in the array
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ByteCount() As Integer
        Get
            Return _Bytes.Count
        End Get
    End Property
    ''' <summary>
    ''' Gets the bytes in this pattern
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBytes() As Byte()
        Return _Bytes.ToArray()
    End Function
    ''' <summary>
    ''' Sets a byte to a value directly
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub SetByte(ByVal Index As Integer, ByVal Value As Byte)
        ' The checksum engine is not updated here; it only sees bytes passed to Add.
        _Bytes(Index) = Value
        OnChange()
    End Sub
    ''' <summary>
    ''' Gets the indexed byte
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetByte(ByVal index As Integer) As Byte
        Return _Bytes(index)
    End Function
    ''' <summary>
    ''' Gets or sets the pattern checksum calculator
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property Checksum() As ChecksumCalculator
        Get
            Return _Checksum
        End Get
        Set(ByVal value As ChecksumCalculator)
            _Checksum = value
            ' Existing bytes are not replayed into the new engine; only a change is signalled.
            Me.OnChange()
        End Set
    End Property
    ''' <summary>
    ''' Clears the byte pattern
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Clear()
        _Bytes.Clear()
        ' Clearing the engine along with the bytes keeps its running value in step with the list.
        If _Checksum IsNot Nothing Then _Checksum.Clear()
        Me.OnChange()
    End Sub
    ''' <summary>
    ''' Adds the given byte to the pattern
    ''' </summary>
    ''' <param name="Value">The value to add</param>
    ''' <remarks></remarks>
    Public Overridable Sub Add(ByVal Value As Byte)
        _Bytes.Add(Value)
        ' The byte is in the list before the checksum and the change signal, so handlers see it in
        ' place.
        If _Checksum IsNot Nothing Then _Checksum.Add(Value)
        Me.OnChange()
    End Sub
    ''' <summary>
    ''' Adds the supplied bytes to the pattern
    ''' </summary>
    ''' <param name="Value">The value.</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Value As Byte())
        ' Each byte goes through the single-byte Add, so Changed is raised once per byte.
        For Each v In Value
            Me.Add(v)
        Next
    End Sub
    ''' <summary>
    ''' Adds a character to the pattern, applying parity if necessary
    ''' </summary>
    ''' <param name="Value">The character to add</param>
    ''' <param name="Parity">The parity to add</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Value As Char, ByVal Parity As CharacterParity)
        Me.Add(CalculateParity(Value, Parity))
    End Sub
    ''' <summary>
    ''' Adds the characters in the given string to the pattern, applying parity if necessary
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <param name="Parity"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Value As String, ByVal Parity As CharacterParity)
        For Each c In Value
            Me.Add(c, Parity)
        Next
    End Sub
    ''' <summary>
    ''' Calculates the parity of the given value, adding parity if required
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <param name="Parity"></param>
    ''' <returns>The byte with parity</returns>
    ''' <remarks>The most significant bit of Value is set (indicating parity) to ensure that the total number of
    ''' set bits in the character is correct.  NO CHECKING takes place on whether the character is set before this
    ''' function is called, so callers should only call this function for true ASCII characters only.</remarks>
    Public Shared Function CalculateParity(ByVal Value As Char, ByVal Parity As CharacterParity) As Byte
        ' Encoding.ASCII replaces any character outside 0 to 127 with "?", so such characters are
        ' added as "?" with parity applied.
        Return CalculateParity(System.Text.Encoding.ASCII.GetBytes(CStr(Value))(0), Parity)
    End Function
    Public Shared Function CalculateParity(ByVal Character As Byte, ByVal Parity As CharacterParity) As Byte
        Dim BitCount As Integer = 0
        ' Only bits 0 to 6 are counted, because bit 7 is overwritten by the parity bit.
        For i = 0 To 6
            Dim v As Boolean = (Character And (1 << i)) <> 0
            If v Then BitCount += 1
        Next
        Select Case Parity
            ' Example: "A" (0x41) has two set bits, so even parity leaves 0x41 and odd parity
            ' gives 0xC1. With None, the byte is returned unchanged, bit 7 included.
            Case CharacterParity.Even : If BitCount Mod 2 <> 0 Then Character = CType(Character Or &H80, Byte) Else Character = CType(Character And &H7F, Byte)
            Case CharacterParity.Odd : If BitCount Mod 2 = 0 Then Character = CType(Character Or &H80, Byte) Else Character = CType(Character And &H7F, Byte)
        End Select
        Return Character
    End Function
End Class
End Namespace
