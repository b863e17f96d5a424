' Wraps a serial number in the range 1 to 999999, written as "SN" followed by six digits. Parse
' and Create are the only ways to build one. Out-of-range or malformed input gives an instance
' holding -1 rather than an exception. IsValid governs ToString, equality and ordering: an invalid
' serial prints as an empty string and never compares equal or ordered to anything.
Namespace cyneLin
    Public Class SerialNumber

        ''' <summary>
        ''' Holds -1 for any rejected input, otherwise a value from 1 to 999999.
        ''' </summary>
        Private _Number As Integer = Nothing


        Public ReadOnly Property ToInteger() As Integer
            Get
                Return _Number
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return (_Number > 0)
            End Get
        End Property

        Public ReadOnly Property IsDemoUnit() As Boolean
            Get
                ' 129905 Mod 10000 is 9905, which is at least 9900, so it is a demo unit; 129899
                ' gives 9899, so it is not.
                Return (Me.IsValid And (Me._Number Mod 10000 >= 9900))
            End Get
        End Property

        Public Overrides Function ToString() As String
            If Not IsValid Then Return ""
            ' The number is padded to six digits, so 1234 gives "SN001234", which parses back.
            Return "SN" & _Number.ToString("000000")
        End Function

        Private Sub New(ByVal Number As Integer)
            If True Then
                ' Both 0 and 1000000 become -1.
                If Number <= 0 Or Number > 999999 Then
                    _Number = -1
                Else
                    _Number = Number
                End If
            End If
        End Sub


        Private Sub New(ByVal Serial As String)
            If True Then
                Serial = Serial.Trim
                If Not IsValidFormat(Serial) Then
                    _Number = -1
                Else
                    ' The six characters were already checked as digits, so Parse cannot fail
                    ' here. "SN000000" still yields 0, which IsValid rejects.
                    _Number = Integer.Parse(Serial.Substring(2), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        End Sub


        Public Overloads Shared Function Parse(ByVal Serial As String) As SerialNumber
            ' A Nothing argument throws here, before any validation.
            Return New SerialNumber(Serial.Trim)
        End Function


        Public Overloads Shared Function Create(ByVal Number As Integer) As SerialNumber
            Return New SerialNumber(Number)
        End Function


        Public Function NextSerialNumber() As SerialNumber
            ' SN000041 gives SN000042. 999999 gives 1000000 and an invalid -1 gives 0, and both of
            ' those results are invalid.
            Return New SerialNumber(_Number + 1)
        End Function

        Public Shared Function IsValidFormat(ByVal Serial As String) As Boolean
            If True Then
                Serial = Serial.Trim
                ' The check is case-sensitive, so "sn001234" is rejected.
                If Not Serial.StartsWith("SN") Then Return False
                If Serial.Length <> 8 Then Return False
                For i As Integer = 2 To 7
                    ' Only ASCII digits pass, which is what keeps the later Integer.Parse from
                    ' failing.
                    If Serial.Chars(i) < "0"c OrElse Serial.Chars(i) > "9"c Then Return False
                Next
                Return True
            End If
        End Function


        Public Shared Operator &(ByVal X As String, ByVal X2 As SerialNumber) As String
            ' An invalid serial contributes an empty string, so "Unit " & invalid gives "Unit ".
            Return X & X2.ToString
        End Operator


        Public Shared Operator &(ByVal X As SerialNumber, ByVal X2 As String) As String
            Return X.ToString & X2
        End Operator

        Public Shared Operator =(ByVal V1 As SerialNumber, ByVal V2 As SerialNumber) As Boolean
            If ((V1 Is Nothing) AndAlso (V2 Is Nothing)) Then Return True
            If ((V1 Is Nothing) Xor (V2 Is Nothing)) Then Return False
            ' Invalid operands are never equal, even the same instance with itself; only two
            ' Nothing references compare equal.
            If (Not V1.IsValid OrElse Not V2.IsValid OrElse (V1._Number <> V2._Number)) Then Return False
            Return True
        End Operator

        Public Shared Operator <>(ByVal V1 As SerialNumber, ByVal V2 As SerialNumber) As Boolean
            Return Not (V1 = V2)
        End Operator

        Public Shared Operator >(ByVal V1 As SerialNumber, ByVal V2 As SerialNumber) As Boolean
            ' If either operand is invalid, both > and < return False.
            If (Not V1.IsValid OrElse Not V2.IsValid OrElse (V1._Number <= V2._Number)) Then Return False
            Return True
        End Operator

        Public Shared Operator <(ByVal V1 As SerialNumber, ByVal V2 As SerialNumber) As Boolean
            If (Not V1.IsValid OrElse Not V2.IsValid OrElse (V1._Number >= V2._Number)) Then Return False
            Return True
        End Operator

        ''' <summary>
        ''' Widening, so a SerialNumber can be passed where a String is expected. An invalid serial
        ''' converts to "".
        ''' </summary>
        Public Shared Widening Operator CType(ByVal X As SerialNumber) As String
            Return X.ToString
        End Operator

    End Class
End Namespace
