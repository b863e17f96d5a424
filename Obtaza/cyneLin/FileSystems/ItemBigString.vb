Imports System.Text

Namespace cyneLin.FileSystems
''' <summary>Describes a flash item to be written to flash, resulting in the same format written to a device file system</summary>
Friend Class ItemBigString
    Inherits FileItem

    Protected _Value As String = ""
    Private US As New System.Text.UTF8Encoding

    Public Sub New(ByVal Number As Integer, Optional ByVal Value As String = "")
        MyBase.New(Number)
        ' Unlike ItemString, the Value setter puts no limit on length.
        Me.Value = Value
    End Sub

    Friend Sub New(ByVal CopyFrom As ItemBigString)
        MyBase.New(CopyFrom)
        ' Strings are immutable, so sharing the reference keeps the copy independent.
        _Value = CopyFrom._Value
    End Sub

    ''' <summary>Returns the value of the item</summary>
    Public Overrides ReadOnly Property ValueAsObject As Object
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>The value assigned to this item.</summary>
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

    Protected Overrides ReadOnly Property Length As Integer
        Get
            ' Counts characters plus one for the null terminator, so "abc" gives 4. This equals
            ' the encoded byte count only when every character takes one UTF-8 byte.
            Return _Value.Length + 1
        End Get
    End Property

    ''' <summary>Sets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Sub SetAPFData(APFValue As String)
        _Value = APFValue
    End Sub

    Friend Overrides Sub LoadItemData(ByVal Data() As Byte, ByVal ActualLength As Integer, ByVal PartiallyLoaded As Boolean)
        ' Drops one trailing null byte if there is one. Data without a terminator is decoded
        ' whole.
        If Data.Count > 0 AndAlso Data(UBound(Data)) = 0 Then ReDim Preserve Data(UBound(Data) - 1)
        _Value = US.GetString(Data)
    End Sub

    Protected Overrides Function EncodeItemValue() As Byte()
        ' A single null terminator is appended, so "abc" encodes to 4 bytes.
        Return US.GetBytes(_Value & vbNullChar)
    End Function

    Public Overrides ReadOnly Property ItemType() As FileItem.eItemType
        Get
            Return eItemType.BigStringItem
        End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
        Get
            Return "Big String"
        End Get
    End Property

    ''' <summary>Creates a copy of this item</summary>
    Public Overrides Function Copy() As FileItem
        Return New ItemBigString(Me)
    End Function

    ''' <summary>Gets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Function GetAPFData() As String
        Return _Value
    End Function

    ''' <summary>Compares the value of this instance to another, for the purpose of providing a short parseable difference instruction.</summary>
    ''' <param name="Difference">a string which is not nothing will be filled with a difference message if any is found.</param>
    Protected Overloads Overrides Function CompareToItem(ByVal Item As FileItem, Optional ByRef [Difference] As String = Nothing) As Boolean
        Dim I As ItemBigString = TryCast(Item, ItemBigString)
        If I Is Nothing Then

            If [Difference] IsNot Nothing Then [Difference] = "Items are different types"
            Return False
        End If
        If _Value <> I.Value Then
            If [Difference] IsNot Nothing Then
                [Difference] = "Items have different values"
                ' Both values are quoted only when their combined length is under 50 characters,
                ' which keeps the message short.
                If _Value.Length + I.Value.Length < 50 Then [Difference] &= ": one is '" & _Value & "' the other is '" & I.Value & "'"
            End If
            Return False
        End If
        Return True
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As String) As String
        Return _Value
    End Function

    ''' <summary>
    ''' Text is never converted to a number; the default is always returned.
    ''' </summary>
    Public Overrides Function GetValue(ByVal DefaultValue As Double) As Double
        Return DefaultValue
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As Integer) As Integer
        Return DefaultValue
    End Function
End Class
End Namespace
