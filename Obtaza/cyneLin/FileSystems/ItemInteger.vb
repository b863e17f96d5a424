Namespace cyneLin.FileSystems
''' <summary>Represents a 4-byte integer
''' as an item of a flash file system</summary>
''' <remarks>Integers are encoded in little-endian order.
''' Integer items always occupy a fixed amount of disk space</remarks>
Friend Class ItemInteger
    Inherits FileItem

    Protected _Value As Integer

    Public Sub New(ByVal Number As Integer, Optional ByVal Value As Integer = 0)
        MyBase.New(Number)
        _Value = Value
    End Sub

    Friend Sub New(ByVal CopyFrom As ItemInteger)
        MyBase.New(CopyFrom)
        _Value = CopyFrom._Value
    End Sub

    Public Property Value() As Integer
        Get
            Return _Value
        End Get
        Set(ByVal value As Integer)
            _Value = value
        End Set
    End Property

    Public Overrides ReadOnly Property ValueAsObject As Object
        Get
            Return _Value
        End Get
    End Property

    Protected Overrides ReadOnly Property Length As Integer
        Get
            ' Always 4, so a fully loaded integer item has a SizeOnDisk of 16.
            Return 4
        End Get
    End Property

    ''' <summary>Sets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Sub SetAPFData(APFValue As String)
        ' TryParse writes directly into _Value. On failure it sets _Value to 0 before the
        ' exception is thrown.
        If Not Integer.TryParse(APFValue, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, Me._Value) Then
            Throw New ArgumentException("APF value '" & APFValue & "' is not in expected integer format")
        End If
    End Sub

    ''' <summary>Loads the value of a integer item from device-read data</summary>
    Friend Overrides Sub LoadItemData(ByVal Data() As Byte, ByVal ActualLength As Integer, ByVal PartiallyLoaded As Boolean)
        ' Only exactly 4 bytes are accepted, so truncated or partially loaded integer data throws.
        If Data.Count <> 4 Then Throw New ArgumentException("Integer item must be 4 bytes not " & Data.Count)
        ' Read in the host's byte order, matching EncodeItemValue, which is little-endian on
        ' Windows.
        _Value = BitConverter.ToInt32(Data, 0)
    End Sub

    Protected Overrides Function EncodeItemValue() As Byte()
        Return BitConverter.GetBytes(_Value)
    End Function

    Public Overrides ReadOnly Property ItemType() As FileItem.eItemType
        Get
            Return eItemType.IntegerItem
        End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
        Get
            Return "Integer Number"
        End Get
    End Property

    ''' <summary>Creates a copy of this item</summary>
    Public Overrides Function Copy() As FileItem
        Return New ItemInteger(Me)
    End Function

    ''' <summary>Gets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Function GetAPFData() As String
        ' The "0" format with the invariant culture gives plain digits and no group separators, so
        ' -1234 becomes "-1234".
        Return _Value.ToString("0", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Compares the value of this instance to another, for the purpose of providing a short parseable difference instruction.</summary>
    ''' <param name="Difference">a string which is not nothing will be filled with a difference message if any is found.</param>
    Protected Overloads Overrides Function CompareToItem(ByVal Item As FileItem, Optional ByRef [Difference] As String = Nothing) As Boolean
        Dim I As ItemInteger = TryCast(Item, ItemInteger)
        If I Is Nothing Then
            If [Difference] IsNot Nothing Then [Difference] = "Items are different types"
            Return False
        End If
        If _Value <> I.Value Then
            If [Difference] IsNot Nothing Then [Difference] = "Items have different values : one is " & _Value & " the other is " & I.Value
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' An integer converts to every form, so the default values are ignored.
    ''' </summary>
    Public Overrides Function GetValue(ByVal DefaultValue As String) As String
        Return _Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As Double) As Double
        Return Convert.ToDouble(_Value)
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As Integer) As Integer
        Return _Value
    End Function
End Class
End Namespace
