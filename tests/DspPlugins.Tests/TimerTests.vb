' Covers the two timer plugins under the aliases T005 and T031. Single steps are driven by
' invoking their private step methods through CallPrivate, free of timer threads. The running
' tests switch Run on and poll Value against a deadline, so a stalled timer fails instead of
' hanging. They also check that T031 steps only while Connect is on, and that its OneShot ends by
' clearing Run and putting Value back to Minimum.
Imports T005 = DSP___TimerMilliSeconds.clsNumericUpDownTimer
Imports T031 = DSP___Timer.clsNumericUpDownTimer

Public Class TimerTests

    ''' <summary>One step of 005 (TimerTrigger_Tick): step, wrap above Maximum and below Minimum, bounce.</summary>
    <Theory>
    <InlineData(0, 2000, 10, 1, False, 11, 1)>
    <InlineData(100, 200, 100, 250, False, 150, 250)>
    <InlineData(100, 2000, 100, -5, False, 1995, -5)>
    <InlineData(0, 2000, 0, -1, False, 1999, -1)>
    <InlineData(0, 2000, 1999, 2, True, 2000, -2)>
    <InlineData(0, 2000, 1, -2, True, 0, 2)>
    Public Sub Step005_WrapsAndBounces(min As Single, max As Single, start As Single, interval As Single, bounce As Boolean, expected As Single, expectedInterval As Single)
        Dim t As New T005 With {.Minimum = min, .Maximum = max, .Value = start, .Interval = interval, .ForwardBackMode = bounce}
        ' A worked row: Minimum 100, Maximum 200, Value 100 and Interval 250 give 350, which is
        ' above Maximum, and the expected Value is 150; with bounce on, 1999 + 2 stops at 2000 and
        ' Interval flips to -2.
        CallPrivate(t, "TimerTrigger_Tick", Nothing, EventArgs.Empty)
        Assert.Equal(expected, t.Value)
        Assert.Equal(expectedInterval, t.Interval)
    End Sub

    ''' <summary>One step of 031 (DoWork): step, wrap above Maximum, countdown between inverted bounds, wrap below the lower bound.</summary>
    <Theory>
    <InlineData(0, 2000, 10, 1, 11)>
    <InlineData(100, 200, 100, 250, 150)>
    <InlineData(10, 0, 10, -3, 7)>
    <InlineData(10, 0, 1, -3, 8)>
    Public Sub Step031_WrapsAndCountsDown(min As Single, max As Single, start As Single, interval As Single, expected As Single)
        ' Bounds may be inverted: with Minimum 10 and Maximum 0, an Interval of -3 counts down,
        ' and from 1 the step to -2 falls below the lower bound 0 and is expected back as 8.
        Dim t As New T031 With {.Minimum = min, .Maximum = max, .Interval = interval, .Value = start}
        CallPrivate(t, "DoWork")
        Assert.Equal(expected, t.Value)
    End Sub

    ''' <summary>031 bounce turns at either end and stays in the range, whichever order the bounds are set in.</summary>
    <Theory>
    <InlineData(0, 10, 8, 1, "9 10 10 9 8 7")>
    <InlineData(10, 0, 4, -2, "2 0 0 2 4 6")>
    Public Sub Bounce031_GoesUpAndBackDownInTheRange(min As Single, max As Single, start As Single, interval As Single, expected As String)
        Dim t As New T031 With {.Minimum = min, .Maximum = max, .Interval = interval, .Value = start, .ForwardBackMode = True}
        Dim seen As New List(Of Single)
        For i = 1 To 6
            CallPrivate(t, "DoWork")
            seen.Add(t.Value)
        Next
        ' The expected sequences hold each end for one extra tick before the direction turns, as
        ' in 9 10 10 9 on the way up to 10.
        Assert.Equal(expected, String.Join(" ", seen))
    End Sub

    <Fact>
    Public Sub Timer031_StepsOnlyWhileConnected()
        Dim t As New T031 With {.IntervallMilliSeconds = 20}
        t.Run = True
        Threading.Thread.Sleep(100)
        ' Run alone, with Connect off, must leave Value untouched.
        Assert.Equal(0F, t.Value)
        t.Connect = True
        Dim sw = Stopwatch.StartNew
        While t.Value = 0 AndAlso sw.ElapsedMilliseconds < 3000
            Threading.Thread.Sleep(10)
        End While
        ' Run is cleared before the assert so the timer stops stepping.
        t.Run = False
        Assert.NotEqual(0F, t.Value)
    End Sub

    <Fact>
    Public Sub Timer005_Running_StepsValueOnItsThread()
        Dim t As New T005 With {.IntervallMilliSeconds = 1, .Connect = True}
        t.Run = True
        Dim sw = Stopwatch.StartNew
        While t.Value < 3 AndAlso sw.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(5)
        End While
        t.Run = False
        Assert.True(t.Value >= 3)
    End Sub

    ''' <summary>031's OneShot: Run starts from Minimum, runs to the end once, stops itself and goes back to Minimum.</summary>
    <Theory>
    <InlineData(0, 5, 1, 5)>
    <InlineData(10, 0, -2, 0)>
    Public Sub OneShot031_RunsOnceToTheEndAndStops(min As Single, max As Single, interval As Single, lastStep As Single)
        Dim t As New T031 With {.Minimum = min, .Maximum = max, .Interval = interval, .IntervallMilliSeconds = 1, .OneShot = True, .Connect = True}
        Dim seen As New List(Of Single)
        ' The handler may run on the timer's thread, so the list is locked, and only changes of
        ' Value are recorded.
        AddHandler t.PropertyChanged, Sub(g)
                                          SyncLock seen
                                              If seen.Count = 0 OrElse seen(seen.Count - 1) <> t.Value Then seen.Add(t.Value)
                                          End SyncLock
                                      End Sub
        t.Run = True
        Dim sw = Stopwatch.StartNew
        While t.Run AndAlso sw.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(5)
        End While
        Threading.Thread.Sleep(100) ' the Run setter puts Value back to Minimum just after clearing Run
        Assert.False(t.Run)
        Assert.Equal(min, t.Value)
        SyncLock seen
            Assert.Contains(lastStep, seen)
            ' Every recorded value must lie between the two bounds, whichever of them is the
            ' larger.
            Assert.True(seen.All(Function(v) v >= Math.Min(min, max) AndAlso v <= Math.Max(min, max)))
        End SyncLock
    End Sub
End Class
