' Provides the shared base for the unit-bearing measures. Each subclass wraps one UnitQuantity,
' and this class exposes its number and unit suffix, string formatting, ordering and equality, and
' conversion to Double. Subclasses add factories that choose the unit and arithmetic that works on
' Value. The comparison and equality operators here serve any subclass that does not declare its
' own, as SignalLevel does for some of them.
Namespace cyneLin

''' <summary>
''' Value with both absolute magnitude and a unit of measure
''' </summary>
Public MustInherit Class PhysicalMeasure
    Implements IConvertible

    ''' <summary>
    ''' Set once by the constructor and never reassigned. It is Friend so that subclasses such as
    ''' Phase and SignalLevel can reach the unit-aware quantity directly.
    ''' </summary>
    Friend ReadOnly _Value As UnitQuantity = Nothing

    Friend Sub New(ByVal Value As UnitQuantity)
        _Value = Value
    End Sub

    Public ReadOnly Property Value() As Double
        Get
            ' Raw magnitude in whatever unit the subclass chose, such as farads, hertz or degrees;
            ' the unit itself is dropped.
            Return _Value.Value
        End Get
    End Property

    Public ReadOnly Property Units() As String
        Get
            ' The suffix is trimmed so that leading or trailing spaces do not appear in the unit
            ' text.
            Return _Value.Suffix.Trim
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' An unset quantity yields an empty string instead of failing, which also covers
        ' concatenation through the & operators.
        If _Value Is Nothing Then Return ""
        Return _Value.ToString
    End Function

    Public Shared Widening Operator CType(ByVal X As PhysicalMeasure) As Double
        ' Widening lets any measure be used where a Double is expected, giving the raw magnitude;
        ' a Nothing measure throws here.
        Return X._Value.Value
    End Operator

    Public Shared Operator /(ByVal Numerator As PhysicalMeasure, ByVal Denominator As PhysicalMeasure) As UnitlessQuantity
        ' Dividing two measures delegates to UnitQuantity division and yields a dimensionless
        ' ratio; SignalLevel declares its own version that works in Vrms.
        Return Numerator._Value / Denominator._Value
    End Operator

    Public Shared Operator >(ByVal x1 As PhysicalMeasure, ByVal x2 As PhysicalMeasure) As Boolean
        'Invariant dictates this
        If x1 Is Nothing OrElse x2 Is Nothing Then Return False
        ' Unlike the other ordering operators, which compare the UnitQuantity objects, this one
        ' compares the raw Double magnitudes.
        Return x1.Value > x2.Value
    End Operator

    Public Shared Operator >=(ByVal x1 As PhysicalMeasure, ByVal x2 As PhysicalMeasure) As Boolean
        'Invariant dictates this
        If x1 Is Nothing OrElse x2 Is Nothing Then Return False
        Return x1._Value >= x2._Value
    End Operator

    Public Shared Operator <(ByVal x1 As PhysicalMeasure, ByVal x2 As PhysicalMeasure) As Boolean
        'Invariant dictates this
        If x1 Is Nothing OrElse x2 Is Nothing Then Return False
        Return x1._Value < x2._Value
    End Operator

    Public Shared Operator <=(ByVal x1 As PhysicalMeasure, ByVal x2 As PhysicalMeasure) As Boolean
        'Invariant dictates this
        If x1 Is Nothing OrElse x2 Is Nothing Then Return False
        Return x1._Value <= x2._Value
    End Operator

    Public Shared Operator =(ByVal X1 As PhysicalMeasure, ByVal X2 As PhysicalMeasure) As Boolean
        ' Two Nothing values are equal and one Nothing makes them unequal; otherwise the result is
        ' whatever UnitQuantity's = operator decides.
        If X1 Is Nothing AndAlso X2 Is Nothing Then Return True
        If X1 Is Nothing Xor X2 Is Nothing Then Return False
        Return X1._Value = X2._Value
    End Operator

    Public Shared Operator <>(ByVal X1 As PhysicalMeasure, ByVal X2 As PhysicalMeasure) As Boolean
        ' Defined through = so that the Nothing handling stays identical.
        Return Not X1 = X2
    End Operator

    Public Shared Operator &(ByVal X1 As PhysicalMeasure, ByVal X2 As String) As String
        ' Concatenation relies on ToString, so a measure appears with its unit text, as the "1.00
        ' Vrms" check in SignalLevel's unit test shows.
        Return X1.ToString & X2
    End Operator

    Public Shared Operator &(ByVal X1 As String, ByVal X2 As PhysicalMeasure) As String
        Return X1 & X2.ToString
    End Operator

    Private Function GetTypeCode() As System.TypeCode Implements System.IConvertible.GetTypeCode
        Return TypeCode.Double
    End Function

    Private Function ToBoolean(ByVal provider As System.IFormatProvider) As Boolean Implements System.IConvertible.ToBoolean
    End Function

    Private Function ToByte(ByVal provider As System.IFormatProvider) As Byte Implements System.IConvertible.ToByte
    End Function

    Private Function ToChar(ByVal provider As System.IFormatProvider) As Char Implements System.IConvertible.ToChar
    End Function

    Private Function ToDateTime(ByVal provider As System.IFormatProvider) As Date Implements System.IConvertible.ToDateTime
    End Function

    Private Function ToDecimal(ByVal provider As System.IFormatProvider) As Decimal Implements System.IConvertible.ToDecimal
    End Function

    Private Function ToDouble(ByVal provider As System.IFormatProvider) As Double Implements System.IConvertible.ToDouble
        Return _Value.Value
    End Function

    Private Function ToInt16(ByVal provider As System.IFormatProvider) As Short Implements System.IConvertible.ToInt16
    End Function

    Private Function ToInt32(ByVal provider As System.IFormatProvider) As Integer Implements System.IConvertible.ToInt32
    End Function

    Private Function ToInt64(ByVal provider As System.IFormatProvider) As Long Implements System.IConvertible.ToInt64
    End Function

    Private Function ToSByte(ByVal provider As System.IFormatProvider) As SByte Implements System.IConvertible.ToSByte
    End Function

    Private Function ToSingle(ByVal provider As System.IFormatProvider) As Single Implements System.IConvertible.ToSingle
    End Function

    Private Function IConvertible_ToString(ByVal provider As System.IFormatProvider) As String Implements System.IConvertible.ToString
        Return _Value.ToString
    End Function

    Private Function ToType(ByVal conversionType As System.Type, ByVal provider As System.IFormatProvider) As Object Implements System.IConvertible.ToType
        Return _Value.Value
    End Function

    Private Function ToUInt16(ByVal provider As System.IFormatProvider) As UShort Implements System.IConvertible.ToUInt16
    End Function

    Private Function ToUInt32(ByVal provider As System.IFormatProvider) As UInteger Implements System.IConvertible.ToUInt32
    End Function

    Private Function ToUInt64(ByVal provider As System.IFormatProvider) As ULong Implements System.IConvertible.ToUInt64
    End Function
End Class

End Namespace
