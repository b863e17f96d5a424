Imports System.Text
Imports Obtaza.aiLibrary

Namespace cyneLin.FileSystems
''' <summary>Represents a floating-point number stored as a UTF-8 encoded string
''' as an item of a flash file system</summary>
Friend Class ItemFloat
    Inherits FileItem
    Private US As New System.Text.UTF8Encoding

    ''' <summary>
    ''' The number is kept as text exactly as it is stored on the device. The Double Value property
    ''' parses this text on every read.
    ''' </summary>
    Protected _Value As String = "" 'item's value as a string

    Friend Sub New(ByVal Number As Integer, Optional ByVal Value As String = "0")
        MyBase.New(Number)
        ' The text is stored unchecked here, unlike in SetAPFData and LoadItemData, which both
        ' parse it.
        Me._Value = Value
    End Sub

    Friend Sub New(ByVal CopyFrom As ItemFloat)
        MyBase.New(CopyFrom)
        _Value = CopyFrom._Value
    End Sub

    ''' <summary>Returns the value of the item</summary>
    Public Overrides ReadOnly Property ValueAsObject As Object
        Get
            Return _Value
        End Get
    End Property

    Public Sub New(ByVal Number As Integer, ByVal Value As Double)
        MyBase.New(Number)
        Me.Value = Value
    End Sub

    ''' <summary>Sets the value of this flash item to a
    ''' double-precision floating point value.</summary>
    Public Property Value() As Double
        Get
            ' Parsed with the invariant culture, so '.' is the decimal point. This throws if the
            ' stored text is not a number.
            Return Double.Parse(_Value, System.Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Double)
            ' The invariant culture is passed so that the stored text does not depend on the
            ' user's locale.
            Me._Value = UnitsFormatter.FormatSigFigs(value, System.Globalization.CultureInfo.InvariantCulture, 8, 10, True)
        End Set
    End Property

    Protected Overrides ReadOnly Property Length As Integer
        Get
            ' Counts characters plus the terminator, so "1.5" gives 4.
            Return _Value.Length + 1
        End Get
    End Property

    ''' <summary>Sets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Sub SetAPFData(APFValue As String)
        Dim DValue As Double
        ' A bad value is rejected before it is stored, so the item stays unchanged. Accepted text
        ' is kept verbatim, not reformatted.
        If Not Double.TryParse(APFValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, DValue) Then
            Throw New ArgumentException("APF value '" & APFValue & "' is not in expected float format")
        End If
        Me._Value = APFValue
    End Sub

    ''' <summary>Loads the value of a floating-point item from device-read data</summary>
    Friend Overrides Sub LoadItemData(ByVal Data() As Byte, ByVal ActualLength As Integer, ByVal PartiallyLoaded As Boolean)
        If Data.Length > 0 AndAlso Data(UBound(Data)) = 0 Then ReDim Preserve Data(UBound(Data) - 1)
        _Value = US.GetString(Data)
        Dim X As Double
        ' If the text does not parse, this throws with Critical severity after _Value has already
        ' been replaced.
        If Not Double.TryParse(_Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, X) Then
            Throw New FileSystemException("Floating Flash item " & Number & " contains illegal value " & _Value, Nothing, ExceptionSeverity.Critical)
        End If
    End Sub

    ''' <summary>Encodes the item value as a null-terminated UTF-8 string
    ''' to be added to a device file system</summary>
    Protected Overrides Function EncodeItemValue() As Byte()
        Return US.GetBytes(_Value & vbNullChar)
    End Function

    ''' <summary>Describes the type of item so that it can be encoded in the
    ''' device file system</summary>
    Public Overrides ReadOnly Property ItemType() As FileItem.eItemType
        Get
            Return eItemType.FloatItem
        End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
        Get
            Return "Floating Point Number"
        End Get
    End Property

    ''' <summary>Creates a copy of this item</summary>
    Public Overrides Function Copy() As FileItem
        Return New ItemFloat(Me)
    End Function

    ''' <summary>Gets item data in APF data format (as exchanged with devices)</summary>
    Friend Overrides Function GetAPFData() As String
        Return _Value
    End Function

    ''' <summary>Compares the value of this instance to another, for the purpose of providing a short parseable difference instruction.</summary>
    ''' <param name="Difference">a string which is not nothing will be filled with a difference message if any is found.</param>
    Protected Overloads Overrides Function CompareToItem(ByVal Item As FileItem, Optional ByRef [Difference] As String = Nothing) As Boolean
        Dim I As ItemFloat = TryCast(Item, ItemFloat)
        If I Is Nothing Then
            If [Difference] IsNot Nothing Then [Difference] = "Items are different types"
            Return False
        End If
        ' The stored texts are compared, not the numbers, so "1.0" and "1" count as different.
        If _Value <> I._Value Then
            If [Difference] IsNot Nothing Then
                [Difference] = "Items have different values"
                If _Value.Length + I._Value.Length < 50 Then [Difference] &= ": one is '" & _Value & "' the other is '" & I._Value & "'"
            End If
            Return False
        End If
        Return True
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As String) As String
        ' Returns the stored text; the default is never used.
        Return _Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As Double) As Double
        Return Value
    End Function

    Public Overrides Function GetValue(ByVal DefaultValue As Integer) As Integer
        ' Convert.ToInt32 rounds to the nearest integer, with ties to even: 2.5 gives 2 and 3.5
        ' gives 4. Values outside the Integer range throw OverflowException.
        Return Convert.ToInt32(Value)
    End Function

    ''' <summary>
    ''' Widening, so an ItemFloat can stand wherever a Double is expected. The conversion throws if
    ''' the stored text does not parse.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal X As ItemFloat) As Double
        Return X.Value
    End Operator
End Class
End Namespace
