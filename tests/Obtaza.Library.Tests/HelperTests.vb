''' <summary>
''' The aiLibrary helpers the library leans on: statistics, curve fitting, queues and lists,
''' counters and rates, task progress and the C31 float format of 5620 status frames.
''' </summary>
Public Class HelperTests

    <Fact>
    Public Sub StatisticsAndRegressionAgree()
        Assert.Equal(2.0, aiLibrary.Statistics.Mean({1.0, 2.0, 3.0}))
        ' This is the sample deviation, divided by n − 1: squared deviations 1 + 0 + 1 = 2, and
        ' √(2 / 2) = 1. The population deviation would be about 0.816.
        Assert.Equal(1.0, aiLibrary.Statistics.StdDev({1.0, 2.0, 3.0}), 9)
        Dim Running = New aiLibrary.MutableRunningStatistics()
        ' The values come out of order, so the minimum and maximum are neither the first nor the
        ' last value.
        For Each V In {3.0, 1.0, 2.0}
            Running.Update(V)
        Next
        Assert.Equal(3L, Running.Count)
        Assert.Equal(2.0, Running.Mean, 9)
        Assert.Equal(1.0, Running.StandardDeviation, 9)
        Assert.Equal(1.0, Running.Minimum)
        Assert.Equal(3.0, Running.Maximum)
        Dim M As Double, B As Double
        ' The points (0,1), (1,3) and (2,5) lie on y = 2x + 1, so the slope M is 2 and the
        ' intercept B is 1 exactly.
        aiLibrary.CurveFitting.LinearLeastSquaresRegression({0.0, 1.0, 2.0}, {1.0, 3.0, 5.0}, M, B)
        Assert.Equal(2.0, M, 9)
        Assert.Equal(1.0, B, 9)
    End Sub

    <Fact>
    Public Sub FIFOKeepsOrderAndAppliesItsOverflowRule()
        ' Capacity 2, dropping the oldest: every Enqueue succeeds, 1 is dropped when 3 arrives,
        ' and 2 comes out first.
        Dim Oldest = New aiLibrary.Collections.FIFO(Of Integer)(2, aiLibrary.Collections.FIFO(Of Integer).OverflowBehaviour.DropOldest)
        For I = 1 To 3
            Assert.True(Oldest.Enqueue(I))
        Next
        Assert.Equal(2, Oldest.Length)
        Assert.Equal(2, Oldest.DeQueue())
        ' After these changes, WaitUntilChanged returns True even with a zero timeout.
        Assert.True(Oldest.WaitUntilChanged(0))
        ' The default overflow behaviour keeps what is queued and refuses the new item, so Enqueue
        ' of "b" returns False.
        Dim Newest = New aiLibrary.Collections.FIFO(Of String)(1)
        Assert.True(Newest.Enqueue("a"))
        Assert.False(Newest.Enqueue("b"))
        Assert.Equal("a", Newest.DeQueue())
        ' DeQueue on an empty queue returns Nothing instead of throwing.
        Assert.Null(Newest.DeQueue())
    End Sub

    <Fact>
    Public Sub ChangableListAndMailboxTellOfNewItems()
        Dim L = New aiLibrary.Collections.ChangableList(Of Object)
        Dim Changes = 0
        ' The count runs as follows: adding "x" (1), adding Inner (2), Inner's own add passing up
        ' (3), removing Inner (4). Removal also unhooks Inner, so adding "z" counts nothing.
        AddHandler L.Changed, Sub(S, E) Changes += 1
        L.Add("x")
        Dim Inner = New aiLibrary.Collections.ChangableList(Of Object)
        L.Add(Inner)
        Inner.Add("y")
        Assert.Equal(3, Changes)
        Assert.True(L.Remove(Inner))
        Inner.Add("z")
        Assert.Equal(4, Changes)
        Assert.Equal(New Object() {"x"}, L.Cast(Of Object)().ToArray())
        Dim Box = New aiLibrary.Mailbox(Of String)
        Box.AddMail("x")
        Box.AddMail("y")
        ' CheckMail returns the mail in arrival order and empties the box.
        Assert.Equal({"x", "y"}, Box.CheckMail())
        Assert.Empty(Box.CheckMail())
    End Sub

    <Fact>
    Public Sub CounterSaturatesAndItsRateFollowsIt()
        Dim C = New aiLibrary.MutableSaturatingUpCounter("B")
        Dim Rate = New aiLibrary.MutableRateMonitor(C)
        C.Add(5)
        Assert.Equal(5L, C.Value)
        Threading.Thread.Sleep(50)
        Rate.Update()
        ' 5 counts over at least 50 ms give at most 100 per second. The lower bound of 0.5 allows
        ' up to 10 s on a slow machine.
        Assert.InRange(Rate.Rate, 5 / 10.0, 5 / 0.05)
        Rate.Update()
        ' A second update with no new counts gives a rate of 0.
        Assert.Equal(0.0, Rate.Rate)
        Assert.Throws(Of ArgumentException)(Sub() C.Add(-1))
        ' 5 + (MaxValue − 6) = MaxValue − 1. Adding 1 reaches MaxValue and saturates, and further
        ' adds leave it there.
        C.Add(Int64.MaxValue - 6)
        C.Add(1)
        Assert.True(C.IsSaturated)
        C.Add(1)
        Assert.Equal(Int64.MaxValue, C.Value)
    End Sub

    <Fact>
    Public Sub TaskProgressSharesOutThePercentage()
        Dim Reports As New List(Of Tuple(Of Double, String()))
        Dim Mediator = New aiLibrary.TaskProgressMediator(Sub(P, M) Reports.Add(Tuple.Create(P, M)))
        Mediator.FirstTask(4, "erase")
        Mediator.NewTask("write")
        Mediator.TaskProgress(50, {"block 3"})
        ' Four tasks weigh 25% each; with erase done and write half done, (1 + 0.5) / 4 = 37.5%.
        ' The given messages come first and the task name last.
        Assert.Equal(37.5, Reports.Last().Item1, 9)
        Assert.Equal({"block 3", "write"}, Reports.Last().Item2)
        ' 500 is clamped to the whole task: (1 + 1) / 4 = 50%.
        Mediator.TaskProgress(500, {})
        Assert.Equal(50.0, Reports.Last().Item1, 9)
    End Sub

    <Fact>
    Public Sub C31FloatsConvertToIEEE()
        ' As these values show, the last byte is a signed exponent and the three bytes before it a
        ' mantissa whose top bit is the sign. Exponent 0 with fraction 0 gives 1.0.
        Assert.Equal(1.0F, aiLibrary.C31.C31toIEEE({0, 0, 0, 0}, 0))
        ' Exponent 0x80 (−128) stands for zero.
        Assert.Equal(0.0F, aiLibrary.C31.C31toIEEE({0, 0, 0, &H80}, 0))
        ' Exponent −1 gives 2^−1 = 0.5.
        Assert.Equal(0.5F, aiLibrary.C31.C31toIEEE({0, 0, 0, &HFF}, 0))
        ' The second argument is a byte offset. From index 2 the bytes are 0, 0, 0x40, 5: fraction
        ' 0.5 and exponent 5, so 1.5 × 32 = 48.
        Assert.Equal(48.0F, aiLibrary.C31.C31toIEEE({9, 9, 0, 0, &H40, 5}, 2))
        ' A negative mantissa with fraction 0 counts as −2, so −2 × 2^−1 = −1.
        Assert.Equal(-1.0F, aiLibrary.C31.C31toIEEE({0, 0, &H80, &HFF}, 0))
        ' The sign plus fraction 0.5 give (−2 + 0.5) × 2^5 = −48.
        Assert.Equal(-48.0F, aiLibrary.C31.C31toIEEE({0, 0, &HC0, 5}, 0))
    End Sub

End Class
