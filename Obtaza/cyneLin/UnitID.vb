' Holds a 64-bit unit identifier that is parsed from, and rendered as, exactly 16 hex digits. A
' stored 0 means invalid. Both constructors turn malformed input, 0 and -1 (all F digits) into
' that invalid 0. Equality and ordering return False whenever either side is invalid.
Namespace cyneLin

    Public Class UnitID

        Private _Value As Long = Nothing


        Public Sub New(ByVal UnitID As String)
            MyBase.New()
            If True Then
                UnitID = UnitID.Trim
                ' Malformed text leaves _Value at 0, making the instance invalid without throwing.
                If Not IsUnitIDFormatValid(UnitID) Then Return
                ' Sixteen hex digits with the high bit set parse as a negative Long, so
                ' "FFFFFFFFFFFFFFFF" gives -1, which the next line turns into 0.
                Me._Value = Long.Parse(UnitID, System.Globalization.NumberStyles.HexNumber)
                If (Me._Value = -1) Then Me._Value = 0
            End If
        End Sub

        Public Sub New(ByVal UnitID As Long)
            MyBase.New()
            If True Then
                If ((UnitID = -1) Or (UnitID = 0)) Then Return
                Me._Value = UnitID
            End If
        End Sub

        Public ReadOnly Property AsLong() As Long
            Get
                Return _Value
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return (Me._Value <> 0)
            End Get
        End Property

        Public Shared Operator =(ByVal V1 As UnitID, ByVal V2 As UnitID) As Boolean
            If ((V1 Is Nothing) AndAlso (V2 Is Nothing)) Then Return True
            If ((V1 Is Nothing) Xor (V2 Is Nothing)) Then Return False
            ' Two invalid IDs are unequal, yet Nothing = Nothing is True.
            If (Not V1.IsValid OrElse Not V2.IsValid) Then Return False
            Return (V1._Value = V2._Value)
        End Operator

        Public Shared Operator <>(ByVal V1 As UnitID, ByVal V2 As UnitID) As Boolean
            Return Not (V1 = V2)
        End Operator

        Public Shared Operator >(ByVal V1 As UnitID, ByVal V2 As UnitID) As Boolean
            If (Not V1.IsValid OrElse Not V2.IsValid) Then Return False
            Return (V1._Value > V2._Value)
        End Operator

        Public Shared Operator <(ByVal V1 As UnitID, ByVal V2 As UnitID) As Boolean
            If (Not V1.IsValid OrElse Not V2.IsValid) Then Return False
            Return (V1._Value < V2._Value)
        End Operator

        Public Shared Operator &(ByVal X As String, ByVal X2 As UnitID) As String
            Return X & X2.ToString
        End Operator

        Public Shared Operator &(ByVal X As UnitID, ByVal X2 As String) As String
            Return X.ToString & X2
        End Operator

        Public Shared Widening Operator CType(ByVal X As UnitID) As Long
            Return X._Value
        End Operator

        Public Shared Function IsUnitIDFormatValid(ByVal Value As String) As Boolean
            ' No trimming happens here, so a caller passing untrimmed text gets False for a
            ' 17-character value. A Nothing argument throws.
            If (Value.Length <> 16) Then Return False
            For i As Integer = 0 To Value.Length - 1
                ' Uppercasing lets lowercase hex digits pass.
                Dim c As Char = UCase(Value.Chars(i))
                If c >= "A"c AndAlso c <= "F"c Then Continue For
                If c >= "0"c AndAlso c <= "9"c Then Continue For
                Return False
            Next
            Return True
        End Function

        Public Overrides Function ToString() As String
            ' 255 gives "00000000000000FF" and an invalid ID gives sixteen zeros. A negative value
            ' shows its full 16-digit two's-complement form.
            Return Right(StrDup(16, "0") & Hex(Me._Value).ToUpper, 16)
        End Function

    End Class
End Namespace
