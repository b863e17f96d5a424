Imports System.Math
Imports System.Linq

Namespace aiLibrary

    ''' <summary>
    ''' Collection of Utilities for fitting mathematical functions to existing data
    ''' </summary>
    Public Class CurveFitting
        ''' <summary>
        ''' This calculates the least-squares-regression value of a supplied set of data (eg. to fit the data to a Line)
        ''' </summary>
        ''' <param name="X">An array of X values (indepedant variable)</param>
        ''' <param name="Y">An array of Y values (dependant variable)</param>
        ''' <param name="M">Returns the value of M in MX</param>
        ''' <param name="B">Returns the value of B </param>
        ''' <remarks></remarks>
        Shared Sub LinearLeastSquaresRegression(ByVal X() As Double, ByVal Y() As Double,
                                                Optional ByRef M As Double = 0, Optional ByRef B As Double = 0)
            If X.Count() <> Y.Count Then Throw (New ArgumentException("You must supply the same number of dependent and independent variables"))
            Dim N As Integer = X.Count()

            Dim Sxx As Double = 0, Sx As Double = 0, Sxy As Double = 0, Sy As Double = 0
            For Q As Integer = 0 To N - 1
                Sxx += X(Q) * X(Q)
                Sx += X(Q)
                ' Sxy and Sy hold negated sums; the signs in the formulas below undo that.
                ' Example: points (0,1),(1,3),(2,5) give Sxx=5, Sx=3, Sxy=-13, Sy=-9, N=3.
                Sxy += -X(Q) * Y(Q)
                Sy += -Y(Q)
            Next

            ' For that example B = (-45 + 39) / (9 - 15) = 1 and M = -(3 - 13) / 5 = 2. Empty
            ' input or identical X values give a zero divisor, which yields NaN or Infinity, not
            ' an exception.
            B = (Sy * Sxx - Sxy * Sx) / (Sx * Sx - N * Sxx)
            M = -(B * Sx + Sxy) / Sxx
        End Sub

    End Class
End Namespace
