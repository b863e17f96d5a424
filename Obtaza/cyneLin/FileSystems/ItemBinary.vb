Namespace cyneLin.FileSystems
''' <summary>Describes a flash item to be written to flash, resulting in the same format written to a device file system</summary>
Friend Class ItemBinary
    Inherits FileItem

    ''' <summary>
    ''' The empty array lets Length, Encode and CompareToItem run on an item built from a number
    ''' alone.
    ''' </summary>
    Protected _Value() As Byte = {}

    Public Sub New(ByVal Number As Integer, ByVal Value() As Byte)
        MyBase.New(Number)
        ' The caller's array reference is stored without copying, so later edits to that array
        ' change the item.
        Me.Value = Value
    End Sub

    Friend Sub New(ByVal Number As Integer)
        MyBase.New(Number)
    End Sub

    Friend Sub New(ByVal CopyFrom As ItemBinary)
        MyBase.New(CopyFrom)
        ' The copy refers to the same byte array as the source.
        _Value = CopyFrom._Value
    End Sub

    ''' <summary>Returns the value of the item</summary>
    Public Overrides ReadOnly Property ValueAsObject As Object
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>Sets or reads the binary array assigned to this item</summary>
    Public Property Value() As Byte()
        Get
            Return _Value
        End Get
        Set(ByVal value() As Byte)
            _Value = value
        End Set
    End Property

    Protected Overrides ReadOnly Property Length As Integer
        Get
            Return _Value.Length
        End Get
    End Property

    ''' <summary>Sets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Sub SetAPFData(APFValue As String)
        ' In APF form, binary data is Base64 text. Text that is not valid Base64 makes Convert
        ' throw a FormatException.
        _Value = Convert.FromBase64String(APFValue)
    End Sub

    Friend Overrides Sub LoadItemData(ByVal Data() As Byte, ByVal ActualLength As Integer, ByVal PartiallyLoaded As Boolean)
        ' The array is stored as given. For a partially loaded item it holds only the head, while
        ' SizeOnDisk uses ActualLength.
        _Value = Data
    End Sub

    Protected Overrides Function EncodeItemValue() As Byte()
        Return _Value
    End Function

    Public Overrides ReadOnly Property ItemType() As FileItem.eItemType
        Get
            Return eItemType.BinaryItem
        End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
        Get
            Return "Binary Data"
        End Get
    End Property

    ''' <summary>Creates a copy of this item</summary>
    Public Overrides Function Copy() As FileItem
        Return New ItemBinary(Me)
    End Function

    ''' <summary>Gets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Function GetAPFData() As String
        Return Convert.ToBase64String(_Value)
    End Function

    ''' <summary>Compares the value of this instance to another, for the purpose of providing a short parseable difference instruction.</summary>
    ''' <param name="Difference">a string which is not nothing will be filled with a difference message if any is found.</param>
    Protected Overloads Overrides Function CompareToItem(ByVal Item As FileItem, Optional ByRef [Difference] As String = Nothing) As Boolean
        Dim I As ItemBinary = TryCast(Item, ItemBinary)
        If I Is Nothing Then
            If [Difference] IsNot Nothing Then [Difference] = "Items are different types"
            Return False
        End If
        ' Lengths are compared first so that the loop below can index both arrays safely.
        If _Value.Length <> I.Value.Length Then
            If [Difference] IsNot Nothing Then [Difference] = "The binary data values have different length: one has " & Me._Value.Length & " bytes, the other has " & I.Value.Length
            Return False
        End If

        Dim CountDifferent As Integer = 0
        For I_ As Integer = 0 To _Value.Length - 1
            If _Value(I_) <> I.Value(I_) Then
                ' When no Difference string is supplied, the first differing byte ends the
                ' comparison.
                If [Difference] Is Nothing Then Return False
                CountDifferent += 1
            End If
            ' Counting stops once more than 50 bytes differ, so a large mismatch does not scan the
            ' whole array.
            If CountDifferent > 50 Then
                If [Difference] IsNot Nothing Then [Difference] = "Binary data values differ by at least 50 byte values"
                Return False
            End If
        Next I_
        ' Example: 3 differing bytes give "Binary data values differ by 3 byte values".
        If CountDifferent > 0 Then
            If [Difference] IsNot Nothing Then [Difference] = "Binary data values differ by " & CountDifferent & " byte values"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Binary data never converts; every GetValue overload returns the default.
    ''' </summary>
    Public Overrides Function GetValue(ByVal DefaultValue As String) As String
        Return DefaultValue
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As Double) As Double
        Return DefaultValue
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As Integer) As Integer
        Return DefaultValue
    End Function
End Class
End Namespace
