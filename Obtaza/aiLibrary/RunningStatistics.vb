Imports System.Math

Namespace aiLibrary

    ''' <summary>
    ''' A basic class to track the Mean and Standard Deviation of a set of values as they come in
    ''' </summary>
    Public Class RunningStatistics

        ''' <summary>
        ''' _Sum2 is the sum of squares. With _Sum and _Count it gives the variance without keeping
        ''' the values.
        ''' </summary>
        Protected _Sum As Double = 0
        Protected _Sum2 As Double = 0
        Protected _Count As Int64 = 0
        ''' <summary>
        ''' Max and Min are 0 until the first value arrives; read them only when Count &gt; 0.
        ''' </summary>
        Protected _Max As Double = 0
        Protected _Min As Double = 0

        ''' <summary>
        ''' The number of channels that are contained in the running set
        ''' </summary>
        Public ReadOnly Property Count() As Long
            Get
                Return _Count
            End Get
        End Property


        ''' <summary>
        ''' The current mean of the data set
        ''' </summary>
        Public ReadOnly Property Mean() As Double
            Get
                If _Count <= 0 Then Return 0
                Return _Sum / _Count
            End Get
        End Property

        ''' <summary>
        ''' The current variance of the data set
        ''' </summary>
        Public ReadOnly Property Variance() As Double
            Get
                If _Count <= 1 Then Return 0
                ' Example: 2, 4, 6 gives Sum 12 and Sum2 56, so (56 - 144 / 3) / 2 = 4.
                ' Subtracting two close large numbers can round to slightly below zero.
                Return (_Sum2 - _Sum * _Sum / _Count) / (_Count - 1)
            End Get
        End Property

        ''' <summary>
        ''' The current Standard Deviation of the data set
        ''' </summary>
        Public ReadOnly Property StandardDeviation() As Double
            Get
                If _Count <= 1 Then Return 0
                Dim Var As Double = Me.Variance
                ' Guards Sqrt against that rounding.
                If Var <= 0 Then Return 0
                Return Sqrt(Var)
            End Get
        End Property

        ''' <summary>
        ''' The largest data value in the current set
        ''' </summary>
        Public ReadOnly Property Maximum() As Double
            Get
                Return _Max
            End Get
        End Property

        ''' <summary>
        ''' The smallest data value in the current set
        ''' </summary>
        Public ReadOnly Property Minimum() As Double
            Get
                Return _Min
            End Get
        End Property


        Public Sub New()
        End Sub

        Public Overrides Function ToString() As String
            Return "N=" & Me._Count & " Mean=" & UnitsFormatter.FormatEngineering(Me.Mean, "", 3, 7, True) & " Max=" & UnitsFormatter.FormatEngineering(Me.Maximum, "", 3, 7, True) & " Min=" & UnitsFormatter.FormatEngineering(Me.Minimum, "", 3, 7, True) & " Stdev=" & UnitsFormatter.FormatEngineering(Me.StandardDeviation, "", 3, 7, True)
        End Function

    End Class

    ''' <summary>
    ''' The base class only reads; adding and resetting values happen only through this subclass.
    ''' </summary>
    Public Class MutableRunningStatistics
        Inherits RunningStatistics

        ''' <summary>
        ''' Adds a new DATA point to the set. Since this class The Mean and Variance can be readily updated on the fly without re-reading the whole set. 
        ''' </summary>
        Public Sub Update(ByVal Value As Double)
            ' At Int64.MaxValue further values are ignored, so the count never overflows.
            If _Count = Int64.MaxValue Then Exit Sub
            ' The first value sets both Max and Min, so the zero defaults never take part in the
            ' comparison.
            If _Count = 0 Then
                Me._Max = Value
                Me._Min = Value
            Else
                If Value > Me._Max Then Me._Max = Value
                If Value < Me._Min Then Me._Min = Value
            End If
            _Sum += Value
            _Sum2 += (Value * Value)
            _Count += 1
        End Sub

        ''' <summary>
        ''' Reset the current running Data set
        ''' </summary>
        Public Sub Reset()
            _Sum = 0
            _Sum2 = 0
            _Count = 0
            ' Back to the zero defaults; the next Update sets them from its value.
            _Max = 0
            _Min = 0

        End Sub

    End Class

End Namespace
