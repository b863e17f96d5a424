Imports Obtaza.aiLibrary.UnitsFormatter

Namespace cyneLin
'''<summary>Describes a complex number</summary>
''' <remarks>This class is intentionally atomic (immutable)</remarks>
Public Class ComplexNumber
    ''' <summary>
    ''' The complex number zero
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Zero As New ComplexNumber(0.0, 0.0)
    ''' <summary>
    ''' The complex number representing infinity
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Infinity As New ComplexNumber(Double.PositiveInfinity, Double.PositiveInfinity)
    ''' <summary>
    ''' The real part of this complex number
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _Real As Double
    ''' <summary>
    ''' The imaginary part of this complex number
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _Imaginary As Double
    ''' <summary>
    ''' Creates a complex number with the given parameters
    ''' </summary>
    ''' <param name="Real">The real part of the number</param>
    ''' <param name="Imaginary">The imaginary part of the number</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Real As Double, ByVal Imaginary As Double)
        ' Instances are immutable, so shared values such as Zero and Infinity can be handed out
        ' without copying.
        _Real = Real
        _Imaginary = Imaginary
    End Sub
    Public ReadOnly Property Magnitude() As Double
        Get
            ' An infinite part makes the magnitude infinite even when the other part is NaN, which
            ' the square root alone would not give.
            If IsInfinite Then Return Double.PositiveInfinity
            Return Math.Sqrt(_Real * _Real + _Imaginary * _Imaginary)
        End Get
    End Property
    ''' <summary>
    ''' Gets whether this number describes positive or negative infinity
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsInfinite() As Boolean
        Get
            ' NaN parts do not count as infinite.
            Return Double.IsInfinity(_Real) OrElse Double.IsInfinity(_Imaginary)
        End Get
    End Property
    ''' <summary>
    ''' Gets the real part of the number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Real() As Double
        Get
            Return _Real
        End Get
    End Property
    ''' <summary>
    ''' Gets the imaginary part of the number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Imaginary() As Double
        Get
            Return _Imaginary
        End Get
    End Property
    ''' <summary>
    ''' Converts this number into a string
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Both parts are formatted in engineering notation with no unit, in the form "a + jb".
        Return FormatEngineering(Me.Real, "", 3, 3, True) & " + j" & FormatEngineering(Me.Imaginary, "", 3, 3, True)
    End Function
    ''' <summary>
    ''' Divides the first number by the second
    ''' </summary>
    ''' <param name="N">The dividend</param>
    ''' <param name="D">The divisor</param>
    ''' <returns>The result</returns>
    ''' <remarks></remarks>
    Public Shared Operator /(ByVal N As Double, ByVal D As ComplexNumber) As ComplexNumber
        ' A real dividend is treated as N + j0, so 1.0 / Z gives the admittance of Z.
        Return New ComplexNumber(N, 0.0) / D
    End Operator
    ''' <summary>
    ''' Divides the first number by the second
    ''' </summary>
    ''' <param name="N">The dividend</param>
    ''' <param name="D">The divisor</param>
    ''' <returns>The result</returns>
    ''' <remarks>Refer to <see href="http://mathworld.wolfram.com/Each ComplexNumber.html"> MathWorld</see>
    ''' for reference implementation</remarks>
    Public Shared Operator /(ByVal N As ComplexNumber, ByVal D As ComplexNumber) As ComplexNumber
        If N Is Nothing OrElse D Is Nothing Then Throw New NullReferenceException
        ' DD is the squared magnitude of D; multiplying by the conjugate keeps both divisions
        ' real. Example: 1 / (3 + j4) = (3 - j4) / 25 = 0.12 - j0.16. A zero divisor makes DD
        ' zero, giving infinite or NaN parts, so ParallelCombination tests for zero first.
        Dim DD As Double = D._Real * D._Real + D._Imaginary * D._Imaginary
        Return New ComplexNumber((N._Real * D._Real + N._Imaginary * D._Imaginary) / DD, (N._Imaginary * D._Real - N._Real * D._Imaginary) / DD)
    End Operator
    ''' <summary>
    ''' Adds the two numbers together
    ''' </summary>
    ''' <param name="X">The first number</param>
    ''' <param name="Y">The second number</param>
    ''' <returns>The result</returns>
    ''' <remarks></remarks>
    Public Shared Operator +(ByVal X As ComplexNumber, ByVal Y As ComplexNumber) As ComplexNumber
        If X Is Nothing OrElse Y Is Nothing Then Throw New NullReferenceException
        Return New ComplexNumber(X.Real + Y.Real, X.Imaginary + Y.Imaginary)
    End Operator
    ''' <summary>
    ''' Subtracts the second from the first
    ''' </summary>
    ''' <param name="X">The first number</param>
    ''' <param name="Y">The second number</param>
    ''' <returns>The result</returns>
    ''' <remarks></remarks>
    Public Shared Operator -(ByVal X As ComplexNumber, ByVal Y As ComplexNumber) As ComplexNumber
        If X Is Nothing OrElse Y Is Nothing Then Throw New NullReferenceException
        Return New ComplexNumber(X.Real - Y.Real, X.Imaginary - Y.Imaginary)
    End Operator
    ''' <summary>
    ''' Multiplies the two numbers together
    ''' </summary>
    ''' <param name="X">The first number</param>
    ''' <param name="Y">The second number</param>
    ''' <returns>The result</returns>
    ''' <remarks>Refer to <see href="http://mathworld.wolfram.com/Each ComplexNumber.html"> MathWorld</see>
    ''' for reference implementation</remarks>
    Public Shared Operator *(ByVal X As ComplexNumber, ByVal Y As ComplexNumber) As ComplexNumber
        ' (a + jb)(c + jd) = (ac - bd) + j(ad + bc). For example, (1 + j2)(3 + j4) = -5 + j10.
        Return New ComplexNumber(X.Real * Y.Real - X.Imaginary * Y.Imaginary, X.Real * Y.Imaginary + X.Imaginary * Y.Real)
    End Operator
    ''' <summary>
    ''' Multiplies the two numbers together
    ''' </summary>
    ''' <param name="X">The first number</param>
    ''' <param name="Y">The second number</param>
    ''' <returns>The result</returns>
    ''' <remarks></remarks>
    Public Shared Operator *(ByVal X As Double, ByVal Y As ComplexNumber) As ComplexNumber
        Return New ComplexNumber(X, 0.0) * Y
    End Operator
    ''' <summary>
    ''' Multiplies the two numbers together
    ''' </summary>
    ''' <param name="X">The first number</param>
    ''' <param name="Y">The second number</param>
    ''' <returns>The result</returns>
    ''' <remarks></remarks>
    Public Shared Operator *(ByVal X As ComplexNumber, ByVal Y As Double) As ComplexNumber
        ' Multiplication is commutative, so this reuses the Double-first overload.
        Return Y * X
    End Operator
End Class
End Namespace
