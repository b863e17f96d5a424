Option Strict On

Imports System.Timers
Imports System.Math

Namespace aiLibrary

    ''' <summary>
    ''' This class is designed to track the rate at which a counter is changing
    ''' </summary>
    Public MustInherit Class RateMonitor
        Protected _Counter As Counter = Nothing

        ''' <summary>
        ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so Update runs there,
        ''' alongside any thread reading Rate.
        ''' </summary>
        Private WithEvents _Timer As Timer = Nothing
        Private _Interval As Double = 0

        Protected _Rate As Double = 0
        Protected _Stopwatch As New Diagnostics.Stopwatch
        ''' <summary>
        ''' Held as Double; Int64 values above 2^53 lose precision.
        ''' </summary>
        Protected _PreviousValue As Double = 0
        Private ReadOnly _UpdateLock As New Object


        Protected Sub New(ByVal CounterToMonitor As Counter)
            Me._Counter = CounterToMonitor
            ' The baseline is taken at construction, so the first rate covers the time since then.
            _PreviousValue = CounterToMonitor.Value
            _Stopwatch.Start()
        End Sub


        Protected Sub New(ByVal CounterToMonitor As Counter, ByVal UpdateInterval As Double)
            Me.New(CounterToMonitor)
            ' The interval is in milliseconds; anything under 500 ms becomes 500 ms.
            If UpdateInterval < 500 Then UpdateInterval = 500
            Me._Timer = New Timer(UpdateInterval)
            _Timer.Start()
        End Sub

        ''' <summary>
        ''' This is the COUNTER object whose value is being monitored by the current Rate Monitor object
        ''' </summary>
        Public ReadOnly Property MonitoredValue() As Counter
            Get
                Return _Counter
            End Get
        End Property

        ''' <summary>
        ''' The current rate at which the underlying counter is changing
        ''' </summary>
        Public ReadOnly Property Rate() As Double
            Get
                Return _Rate
            End Get
        End Property


        Private Sub _Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _Timer.Elapsed
            ' Disabled while Update runs, so Elapsed calls cannot overlap; re-enabling restarts
            ' the interval.
            _Timer.Enabled = False
            Me.Update()
            _Timer.Enabled = True
        End Sub

        ''' <summary>
        ''' Since asychronous timers are unreliable - this method was added to sync the update to the rate.
        ''' </summary>
        Protected Overridable Sub Update()
            If _Counter Is Nothing Then
                Me._Rate = 0
                Exit Sub
            End If
            ' Example: a rise of 1000 over 2500 ms gives 400 per second. Calls within the same
            ' millisecond read 0 and are divided by 1 second instead.
            SyncLock _UpdateLock
                Dim Time As Double = _Stopwatch.ElapsedMilliseconds / 1000 'In SECONDS
                If Time <= 0 Then Time = 1
                With _Stopwatch
                    ' Restarted straight after the read, so the next period starts here.
                    .Reset()
                    .Start()
                End With
                Dim NowValue As Double = Me._Counter.Value
                Dim NewRate As Double = (NowValue - _PreviousValue) / Time
                If NewRate < 0 Then
                    If Me._Counter.IsUpCounter Then NewRate = 0
                End If
                _Rate = NewRate
                _PreviousValue = NowValue
            End SyncLock
        End Sub

        Public Overrides Function ToString() As String
            Dim Unit As String = _Counter.Units
            If Unit.Length <> 0 Then Unit += "/sec"
            Return UnitsFormatter.FormatEngineering(Me._Rate, Unit, 3, 7, True)
        End Function


    End Class
End Namespace
