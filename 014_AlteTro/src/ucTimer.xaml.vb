' Repeats a timed cycle on a BackgroundWorker, filling Progressbar1 during each cycle and raising
' TimerTick when it ends, for as long as Run stays true. Run and Interval are dependency
' properties whose change callbacks copy the new values into _IsRunning and _Interval, which are
' the fields the worker thread reads. Setting Run to true starts the first cycle, and each
' completed cycle checks Run again before starting the next.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Public Class ucTimer
    Public Shared ReadOnly RunProperty As DependencyProperty =
     DependencyProperty.Register("Run", GetType(Boolean), GetType(ucTimer),
     New FrameworkPropertyMetadata(False,
     New PropertyChangedCallback(AddressOf OnRunChanged)))

    Public Shared ReadOnly IntervalProperty As DependencyProperty =
      DependencyProperty.Register("Interval", GetType(Integer), GetType(ucTimer),
      New FrameworkPropertyMetadata(0,
      New PropertyChangedCallback(AddressOf OnIntervalChanged)))
    ''' <summary>
    ''' Created on the first Run = true and restarted after every completed cycle.
    ''' </summary>
    Dim WithEvents BWTimer As BackgroundWorker
    Dim _Interval As Double
    Dim _IsRunning As Boolean
    Public Event TimerTick(sender As Object, Interval As Integer)
    Public Property Run() As Boolean
        Get
            Return GetValue(RunProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(RunProperty, value)
        End Set
    End Property

    Private Shared Sub OnRunChanged(ByVal d As DependencyObject,
     ByVal e As DependencyPropertyChangedEventArgs)

        CType(d, ucTimer).OnRunChanged(
          CType(e.OldValue, Boolean), CType(d, ucTimer).Run)
    End Sub

    Protected Overridable Sub OnRunChanged(ByVal oldRun As Boolean,
     ByVal newRun As Boolean)
        ' The worker loop reads this on each step, so clearing Run ends a running cycle early, and
        ' the completion handler then stops the repeat.
        _IsRunning = newRun
        If newRun = True Then
            If BWTimer Is Nothing Then
                BWTimer = New BackgroundWorker
            End If
            ' Keeps RunWorkerAsync from being called while a cycle is still in progress, which
            ' BackgroundWorker rejects.
            If BWTimer.IsBusy = False Then
                BWTimer.RunWorkerAsync()
            End If
        Else

        End If
    End Sub




    Public Property Interval() As Integer
        Get
            Return CInt(GetValue(IntervalProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(IntervalProperty, value)
        End Set
    End Property

    Private Shared Sub OnIntervalChanged(ByVal d As DependencyObject,
     ByVal e As DependencyPropertyChangedEventArgs)

        CType(d, ucTimer).OnIntervalChanged(
          CType(e.OldValue, Integer), CType(d, ucTimer).Interval)
    End Sub

    Protected Overridable Sub OnIntervalChanged(ByVal oldInterval As Integer,
     ByVal newInterval As Integer)
        _Interval = newInterval
    End Sub

    Private Sub BWTimer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWTimer.DoWork
        If _Interval > 99 Then
            Dim i As Integer
            Dim si As Integer = 1
            Dim dt As DateTime = Date.Now
            ' Splits the interval into 100 steps, so 1000 ms gives 10 ms sleeps with i going from
            ' 0 to 99 in steps of 1.
            Dim sleeptime As Integer = CInt(_Interval / 100)
            ' Short intervals use 10 coarser steps instead, so 200 ms gives sleeptime 2*10 = 20 ms
            ' with i going 0, 10, ... 90.
            If _Interval < 250 Then
                si = 10
                sleeptime = sleeptime * 10
            End If
            ' The loop ends on elapsed time, on Run being cleared, or once i passes 99, whichever
            ' comes first.
            While Date.Now.Subtract(dt).TotalMilliseconds < _Interval - 0
                If _IsRunning = False Then
                    Exit While
                End If
                If i > 99 Then
                    Exit While
                End If
                ' Progressbar1 belongs to the UI thread, so each update goes through the
                ' Dispatcher.
                Dispatcher.Invoke(Sub()
                                      Progressbar1.Value = i
                                  End Sub)
                i = i + si
                System.Threading.Thread.Sleep(sleeptime)
            End While
        Else
            ' Intervals of 99 ms or less show a random fill and sleep once, and Math.Max turns a
            ' negative interval into no wait.
            Dispatcher.Invoke(Sub()
                                  Progressbar1.Value = Rnd() * 100
                              End Sub)
            System.Threading.Thread.Sleep(Math.Max(0, _Interval))
        End If
    End Sub

    ''' <summary>
    ''' Raised on the thread that started the worker; it raises TimerTick and restarts only while
    ''' Run is still true.
    ''' </summary>
    Private Sub BWTimer_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWTimer.RunWorkerCompleted
        If Run = False Then
            Return
        End If
        RaiseEvent TimerTick(Me, Interval)
        If BWTimer.IsBusy = False Then
            BWTimer.RunWorkerAsync()
        End If
    End Sub
End Class
