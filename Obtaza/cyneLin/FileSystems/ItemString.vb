Imports System.Text

Namespace cyneLin.FileSystems
''' <summary>Represents a string in a string item in a flash file system</summary>
''' <remarks>Strings are restricted to 64 characters length</remarks>
Friend Class ItemString
    Inherits FileItem
    Private US As New System.Text.UTF8Encoding

    ''' <summary>
    ''' There is no initializer because both constructors assign this field.
    ''' </summary>
    Protected _Value As String

    Public Sub New(ByVal Number As Integer, Optional ByVal Value As String = "")
        MyBase.New(Number)
        Me.Value = Value
    End Sub

    Friend Sub New(ByVal CopyFrom As ItemString)
        MyBase.New(CopyFrom)
        _Value = CopyFrom._Value
    End Sub

    ''' <summary>Returns the value of the item</summary>
    Public Overrides ReadOnly Property ValueAsObject As Object
        Get
            Return _Value
        End Get
    End Property

    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            ' The limit counts UTF-16 characters, not encoded bytes. Nothing is stored when the
            ' check fails.
            If value.Length > 64 Then
                Throw New ArgumentOutOfRangeException("Cannot assign string value of length " & value.Length & ": String file items are limited to 64 characters.")
            End If
            _Value = value
        End Set
    End Property

    Protected Overrides ReadOnly Property Length As Integer
        Get
            Return _Value.Length + 1
        End Get
    End Property

    ''' <summary>Sets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Sub SetAPFData(APFValue As String)
        ' LoadItemData does not apply the 64-character check that the Value setter
        ' applies.
        Me.Value = APFValue
    End Sub

    Friend Overrides Sub LoadItemData(ByVal Data() As Byte, ByVal ActualLength As Integer, ByVal PartiallyLoaded As Boolean)
        ' Drops one trailing null byte if there is one. A 64-character value read back has no
        ' terminator and is decoded whole.
        If Data.Count > 0 AndAlso Data(UBound(Data)) = 0 Then ReDim Preserve Data(UBound(Data) - 1)
        _Value = US.GetString(Data)
    End Sub

    ''' <summary>Encodes the value as UTF-8, adding a null terminator
    ''' if the string is shorter than 64 characters</summary>
    Protected Overrides Function EncodeItemValue() As Byte()
        ' A 64-character value fills the field and is written without a terminator. Shorter values
        ' get one null byte, so "abc" gives 4 bytes.
        If _Value.Length < 64 Then
            Return US.GetBytes(_Value & vbNullChar)
        Else : Return US.GetBytes(_Value)
        End If
    End Function

    Public Overrides ReadOnly Property ItemType() As FileItem.eItemType
        Get
            Return eItemType.StringItem
        End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
        Get
            Return "String"
        End Get
    End Property

    ''' <summary>Creates a copy of this item</summary>
    Public Overrides Function Copy() As FileItem
        Return New ItemString(Me)
    End Function

    ''' <summary>Gets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Function GetAPFData() As String
        Return _Value
    End Function

    ''' <summary>Compares the value of this instance to another, for the purpose of providing a short parseable difference instruction.</summary>
    ''' <param name="Difference">a string which is not nothing will be filled with a difference message if any is found.</param>
    Protected Overloads Overrides Function CompareToItem(ByVal Item As FileItem, Optional ByRef [Difference] As String = Nothing) As Boolean
        Dim I As ItemString = TryCast(Item, ItemString)
        If I Is Nothing Then
            If [Difference] IsNot Nothing Then [Difference] = "Items are different types"
            Return False
        End If
        If _Value <> I.Value Then
            If [Difference] IsNot Nothing Then
                [Difference] = "Items have different values"
                ' Both values are quoted only when their combined length is under 50 characters.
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
