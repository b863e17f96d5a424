Namespace aiLibrary

    ''' <summary>
    ''' Mutable Counter counting up and cannot be set to negative values
    ''' </summary>
    ''' <remarks>This is complaint with the base class (ie It works) but does kill my idea of being CLS compliant
    ''' 
    ''' The maximum possible value that can be stored in the counter based on the 64bit signed Integer is:
    ''' +/- 9,223,372,036,854,775,807 
    ''' 
    ''' 2 bytes: 32,767
    ''' 4 bytes: 2,147,483,647
    ''' 8 bytes: 9,223,372,036,854,775,807
    ''' </remarks>
    Public Class MutableSaturatingUpCounter
        Inherits Counter

        ''' <summary>
        ''' Only the value is cleared; the units stay.
        ''' </summary>
        Public Sub Reset()
            Me._Value = 0
        End Sub

        Public Sub New(Optional ByVal Units As String = "")
            Me._Units = Units
        End Sub

        Protected Sub New(ByVal Counter As MutableSaturatingUpCounter)
            Me._Value = Counter.Value
            Me._Units = Counter.Units
        End Sub


        ''' <summary>
        ''' Add a specified Value to the current counter. If there is no space for the required value, then the counter should saturate
        ''' </summary>
        ''' <param name="ValueToSum">The value to be added</param>
        ''' <exception cref="System.ArgumentException">Up-staturating counters cannot take a negative value arguement</exception>
        Public Sub Add(ByVal ValueToSum As Int64)
            ' Zero is a no-op.
            If ValueToSum = 0 Then Exit Sub
            If ValueToSum < 0 Then Throw New System.ArgumentException("You cannot add a negative value to an up-only counter")
            ' The value never goes below zero here, so this subtraction cannot overflow. With
            ' Value = MaxValue - 5, Space is 5.
            Dim Space As Int64 = Int64.MaxValue - Me._Value
            ' A sum that would reach MaxValue stops there, which also keeps the addition below
            ' from raising OverflowException.
            If Space <= ValueToSum Then Me._Value = Int64.MaxValue : Exit Sub
            Me._Value += ValueToSum
        End Sub

        ''' <summary>
        ''' Increment the counter by 1. If the counter is saturated already then it stays at maximum
        ''' </summary>
        Public Sub Increment()
            ' Stops at MaxValue, so the increment never overflows.
            If Me._Value = Int64.MaxValue Then Exit Sub
            Me._Value += 1
        End Sub


        ''' <summary>
        ''' True makes RateMonitor turn a negative change, for example after Reset, into a rate of
        ''' zero.
        ''' </summary>
        Public Overrides ReadOnly Property IsUpCounter() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Creates a new Counter object that is an exact copy of the current one
        ''' </summary>
        ''' <returns>The new Counter</returns>
        Public Overrides Function Copy() As Counter
            Return New MutableSaturatingUpCounter(Me)
        End Function

    End Class
End Namespace
