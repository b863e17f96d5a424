' Makes the abstract rate monitor creatable and lets callers trigger the rate calculation directly
' rather than only through the base timer.
Namespace aiLibrary

    Public Class MutableRateMonitor
        Inherits RateMonitor


        Public Sub New(ByVal CounterToMonitor As Counter)
            MyBase.New(CounterToMonitor)
        End Sub

        ''' <summary>
        ''' The base constructor raises any interval under 500 ms to 500.
        ''' </summary>
        Public Sub New(ByVal CounterToMonitor As Counter, ByVal UpdateInterval As Double)
            MyBase.New(CounterToMonitor, UpdateInterval)
        End Sub

        Public Overloads Sub Update()
            MyBase.Update()
        End Sub

    End Class

End Namespace
