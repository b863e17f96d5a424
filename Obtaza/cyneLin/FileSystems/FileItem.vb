Namespace cyneLin.FileSystems
''' <summary>Classes derived from this class describe items to be written to
''' an analyzer flash system file, or received from flash file reading
''' calls</summary>
Friend MustInherit Class FileItem
    ''' <summary>
    ''' These numbers are written into the item header and matched by the Create factory, so
    ''' changing a value changes the file format.
    ''' </summary>
    Public Enum eItemType As Integer
        ''' <summary>The item holds a 4-byte little-endian integer.</summary>
        IntegerItem = 1

        ''' <summary>The item holds a floating point number stored as a
        ''' null-terminated UTF8-encoded string</summary>
        FloatItem = 2

        ''' <summary>A string item can store a string up to 64 characters long</summary>
        StringItem = 3

        ''' <summary>The item holds a null-terminated UTF-8 string of any length</summary>
        BigStringItem = 4

        ''' <summary>The item holds binary data</summary>
        BinaryItem = 5
    End Enum

    ''' <summary>
    ''' Set only by the constructors. New rejects negative numbers.
    ''' </summary>
    Private _Number As Integer

    ''' <summary>True if the data length is not the same as the actual
    ''' length (i.e. only part of the data was loaded).</summary>
    Protected _PartiallyLoaded As Boolean = False

    ''' <summary>Stores the actual length of the item's data area on the device,
    ''' used when the item is only partially loaded.</summary>
    Protected _ActualLength As Integer = 0

    ''' <summary>Loads the internally visible item value
    ''' from data read from the device flash system file.</summary>
    ''' <param name="Data">The data read from the flash system file.</param>
    ''' <param name="ActualLength">The length of the 'real' data if the
    ''' stored data is only the head of the actual item.</param>
    ''' <param name="PartiallyLoaded">True if the data was only head of actual data.</param>
    Friend MustOverride Sub LoadItemData(ByVal Data() As Byte, ByVal ActualLength As Integer, ByVal PartiallyLoaded As Boolean)

    ''' <summary>Gets item data in APF data format (as exchanged with devices)</summary>
    Friend MustOverride Function GetAPFData() As String

    ''' <summary>Sets item data in APF data format (as exchanged with devices)</summary>
    Friend MustOverride Sub SetAPFData(ByVal APFValue As String)

    ''' <summary>Encodes the item's value as a byte-array to be written
    ''' out to the flash system file.</summary>
    ''' <remarks>The item type and number will be encoded in the flash file
    ''' system.</remarks>
    Protected MustOverride Function EncodeItemValue() As Byte()

    ''' <summary>Gets the length of the item's data, not including the 12-byte
    ''' item header.</summary>
    Protected MustOverride ReadOnly Property Length As Integer

    ''' <summary>Returns a byte array that can be
    ''' written into a device file system.</summary>
    ''' <remarks>The array includes the 12-byte item header that
    ''' encodes the item number, type and length of the stored data</remarks>
    Friend Function Encode() As Byte()
        ' The layout is a 12-byte header followed by the value bytes returned by the subclass.
        Dim V() As Byte = Me.EncodeItemValue
        ' The upper bound is 11 + V.Length, so the size is 12 plus the value length. A 4-byte
        ' integer value gives a 16-byte array.
        Dim Result(0 To 11 + V.Length) As Byte
        ' Header bytes 0-3 hold the item number, 4-7 the item type and 8-11 the value length. Each
        ' is written in the host's byte order, which is little-endian on Windows.
        Call BitConverter.GetBytes(Number).CopyTo(Result, 0)
        Call BitConverter.GetBytes(Me.ItemType).CopyTo(Result, 4)
        ' V.Length counts encoded bytes, not the characters counted by the Length property.
        Call BitConverter.GetBytes(V.Length).CopyTo(Result, 8)
        Call V.CopyTo(Result, 12)
        Return Result
    End Function

    ''' <summary>True if the data length is not the same as the actual
    ''' length (i.e. only part of the data was loaded).</summary>
    Public ReadOnly Property IsPartiallyLoaded() As Boolean
        Get
            Return _PartiallyLoaded
        End Get
    End Property

    ''' <summary>Gets the flash item number.</summary>
    Public ReadOnly Property Number() As Integer
        Get
            Return _Number
        End Get
    End Property

    ''' <summary>Gets the amount of storage space that was
    ''' occupied on the device - not necessarily the same as the
    ''' size of the data held in the item.</summary>
    Public ReadOnly Property SizeOnDisk() As Integer
        Get
            ' All items have 12 bytes of header data.
            If IsPartiallyLoaded Then
                ' A partially loaded item reports the device's full data length, not the length of
                ' the loaded head. An ActualLength of 500 gives 512.
                Return _ActualLength + 12
            Else : Return Length + 12
            End If
        End Get
    End Property

    ''' <summary>Type of this item.</summary>
    Public MustOverride ReadOnly Property ItemType() As eItemType

    ''' <summary>Returns a short string that identifies the type
    ''' of this item in human language.</summary>
    Public MustOverride ReadOnly Property TypeDescription As String

    ''' <summary>Returns the value of this item as its default
    ''' object type.</summary>
    Public MustOverride ReadOnly Property ValueAsObject As Object

    ''' <summary>Gets the value of this item, translated if necessary
    ''' to type string, or the default value, if the defined value
    ''' is not a text string or cannot be translated</summary>
    Public MustOverride Function GetValue(ByVal DefaultValue As String) As String

    ''' <summary>Gets the value of this item, translated if necessary
    ''' to type double, or the default value, if the defined value
    ''' is not numeric or cannot be translated</summary>
    Public MustOverride Function GetValue(ByVal DefaultValue As Double) As Double

    ''' <summary>Gets the value of this item, translated if necessary
    ''' to type integer, or the default value, if the defined value
    ''' is not numeric or cannot be translated</summary>
    Public MustOverride Function GetValue(ByVal DefaultValue As Integer) As Integer

    ''' <summary>Creates an independent copy of an item. Changes to one will not
    ''' effect the other.</summary>
    Public MustOverride Function Copy() As FileItem

#Region "Exist to be overloaded"
    ''' <summary>Provides a short string that describes the
    ''' contents of the item</summary>
    Public Overrides Function ToString() As String
        ' Example: "IntegerItem Item #3 Length=16 PartiallyLoaded= False".
        Return System.Enum.GetName(GetType(eItemType), Me.ItemType) _
            & " Item #" & Number & " Length=" & SizeOnDisk & " PartiallyLoaded= " & IsPartiallyLoaded
    End Function

    ''' <summary>Compares the item to another. If the difference is flagged, a short English-language comment
    ''' is inserted into the difference parameter</summary>
    ''' <param name="Difference">a string which is not nothing will be filled with a difference message if any is found.</param>
    Public Function CompareTo(ByVal Item As FileItem, Optional ByRef Difference As String = Nothing) As Boolean
        ' The exact runtime types must match. The checks stop at the first mismatch, so Difference
        ' only ever describes one cause.
        If Not System.Object.Equals(Me.GetType, Item.GetType) Then
            If Difference IsNot Nothing Then Difference = "Items are different types: One is " & Me.TypeDescription & " and the other is " & Item.TypeDescription
            Return False
        End If
        If Me.Number <> Item.Number Then
            If Difference IsNot Nothing Then Difference = "Items have different item numbers : One is " & Me.Number & " and the other is " & Item.Number
            Return False
        End If
        If Me.IsPartiallyLoaded <> Item.IsPartiallyLoaded Then
            If Difference IsNot Nothing Then Difference = "One item is partially loaded and the other is not"
            Return False
        End If
        ' CompareToItem relies on the type, number and partial-load checks above having passed.
        Return CompareToItem(Item, Difference)
    End Function
#End Region

    Public Sub New(ByVal Number As Integer)
        '
        ' Number values must be >= 0.
        '
        If Number < 0 Then Throw New System.ArgumentException("Cannot create flash item with invalid number " & Number)
        _Number = Number
    End Sub

    ''' <summary>
    ''' The partial-load state is copied so that the copy reports the same SizeOnDisk as the source.
    ''' </summary>
    Friend Sub New(ByVal CopyFrom As FileItem)
        _Number = CopyFrom.Number
        _PartiallyLoaded = CopyFrom._PartiallyLoaded
        _ActualLength = CopyFrom._ActualLength
    End Sub

    ''' <summary>Loads the internally visible item value from data read from the device flash system file.</summary>
    Friend Sub LoadData(ByVal Data() As Byte, ByVal ActualLength As Integer, ByVal PartiallyLoaded As Boolean)
        ' The base state is recorded before the subclass decodes Data. If LoadItemData throws,
        ' these flags have already changed.
        _PartiallyLoaded = PartiallyLoaded
        _ActualLength = ActualLength
        Call LoadItemData(Data, ActualLength, PartiallyLoaded)
    End Sub

    ''' <summary>Compares the value of this instance to another, for the purpose of providing a short parseable difference instruction.</summary>
    ''' <param name="Difference">a string which is not nothing will be filled with a difference message if any is found.</param>
    ''' <remarks>When this is called, the caller has already compared the two items as having the same type, number, and partially loaded state.</remarks>
    Protected MustOverride Function CompareToItem(ByVal Item As FileItem, Optional ByRef [Difference] As String = Nothing) As Boolean

    ''' <summary>Creates a new item from a type and number.</summary>
    Public Shared Function Create(ByVal [Type] As Integer, ByVal [Number] As Integer) As FileItem
        ' These Case values must follow eItemType. New items get empty or zero values, and a float
        ' starts as "0". An unknown type throws instead of returning Nothing.
        Select Case [Type]
            Case eItemType.BigStringItem : Return New ItemBigString(Number, "")
            Case eItemType.BinaryItem : Return New ItemBinary(Number)
            Case eItemType.FloatItem : Return New ItemFloat(Number, "0")
            Case eItemType.IntegerItem : Return New ItemInteger(Number, 0)
            Case eItemType.StringItem : Return New ItemString(Number, "")
            Case Else : Throw New NotSupportedException("Unsupported flash item type " & [Type])
        End Select
    End Function

    ''' <summary>Creates a new item from type and number</summary>
    ''' <remarks>Item number must be 0 or greater. Item type defines the data format of the stored value</remarks>
    Public Shared Function Create(ByVal [Type] As FileItem.eItemType, ByVal [Number] As Integer) As FileItem
        ' Convert.ToInt32 gives the enum's underlying value, so both overloads go through the same
        ' Select.
        Return Create(Convert.ToInt32([Type]), Number)
    End Function
End Class
End Namespace
