' Sums the added bytes in an Integer. It reports the byte that brings that sum to zero modulo 256.
Namespace cyneLin
    Public Class InvertedModulusChecksumCalculator
        Inherits ChecksumCalculator

        Private _Value As Integer = 0

        Public Overrides Sub Add(Value As Byte)
            _Value += Value
        End Sub

        Public Overrides Sub Clear()
            _Value = 0
        End Sub

        Public Overrides ReadOnly Property Value As Byte()
            Get
                Dim Output(0) As Byte
                ' For example, a sum of &H134 gives -&H134 And &HFF = &HCC, because &H134 + &HCC =
                ' &H200.
                Output(0) = Convert.ToByte(-_Value And &HFF)
                Return Output
            End Get
        End Property
    End Class
End Namespace
