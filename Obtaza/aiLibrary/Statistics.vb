Imports System.Math
Imports System.Linq

Namespace aiLibrary

    ''' <summary>
    ''' Collection of Standard, non-running Statistic functions that can be applied to an array of known values
    ''' </summary>
    Public Class Statistics
        ''' <summary>
        ''' Calculate the standard deviation of a list of values. For Poisson Noise this should be SQRT(Mean)
        ''' </summary>
        ''' <param name="Values">The list of values to check</param>
        ''' <param name="Meanvalue">Returns the mean value of the data set</param>
        ''' <returns>The STD of the data set</returns>
        Public Shared Function StdDev(ByVal Values As Double(), Optional ByRef Meanvalue As Double = 0) As Double
            ' Empty input returns 0 and leaves Meanvalue unchanged.
            If Values.Count <= 0 Then Return 0
            Meanvalue = Mean(Values)
            Dim Sum As Double = 0
            For Q As Integer = 0 To Values.Count - 1
                Sum += (Values(Q) - Meanvalue) * (Values(Q) - Meanvalue)
            Next
            ' Sample deviation divides by Count - 1. Example: {2,4,6} has mean 4 and Sum 8, so
            ' Sqrt(8 / 2) = 2. A single value gives Sum 0 and returns 0, so the division by zero
            ' is never reached.
            If Sum > 0 Then Return Sqrt(Sum / (Values.Count - 1))
            Return 0
        End Function

        ''' <summary>
        ''' Calculate the average of a sequence of values
        ''' </summary>
        ''' <param name="Values">A list of the values included in the average</param>
        ''' <returns>The average of the values</returns>
        Public Shared Function Mean(ByVal Values As Double()) As Double
            If Values.Count <= 0 Then Return 0
            Dim Sum As Double = 0
            For Q As Integer = 0 To Values.Count - 1
                Sum += Values(Q)
            Next
            Return Sum / Values.Count
        End Function
    End Class
End Namespace
