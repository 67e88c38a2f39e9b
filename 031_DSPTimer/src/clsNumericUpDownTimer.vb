' A stepping counter plugin that adds Interval to Value once per IntervallMilliSeconds while Run
' and Connect are both set. A BackgroundWorker only does the waiting. Its DoWork handler polls the
' flags and the elapsed time, and its completion handler takes the step through DoWork and
' restarts the worker, so each cycle is wait, step, wait again. Value is clamped to the bounds and
' mirrored into ValueInteger. A step past a bound wraps, reverses the interval in ForwardBackMode,
' or in OneShot mode clears Run. Every setter that changes state raises OnPropertyChanged with the
' instance Guid.
Imports System.ComponentModel
Imports MAINInterface.TB.Projects
Imports System.Threading

Public Class clsNumericUpDownTimer
    Inherits MAINInterface.TB.Projects.PluginManager.clsDspTemplate
    ''' <summary>
    ''' One worker serves every cycle, and each start is guarded by IsBusy because Run, Connect and
    ''' the completion handler can all try to start it.
    ''' </summary>
    Private WithEvents BackgroundWorker As New BackgroundWorker

    ''' <summary>
    ''' Holds the whole-number mirror of Value; the Value setter writes it on every set, and callers
    ''' may also set it directly.
    ''' </summary>
    Private _ValueInteger As Single

    Property ValueInteger() As Single
        Get
            Return CInt(_ValueInteger)
        End Get
        Set(ByVal value As Single)
            Dim _roundedValue As Single
            ' Rounds to the nearest whole number with the default to-even midpoint rule, so 2.5
            ' becomes 2 and 3.5 becomes 4; CInt then stores that whole value back in a Single.
            _roundedValue = Math.Round(value, 0)
            value = CInt(_roundedValue)
            ' Comparing with the getter skips the change event when the rounded result is
            ' unchanged; for example, 4.2 after 4.4 both give 4.
            If ValueInteger = value Then Exit Property
            _ValueInteger = value
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private _Value As Single

    Property Value() As Single
        Get
            Return _Value
        End Get
        Set(ByVal value As Single)
            Dim _NewValue As Single

            _NewValue = value
            If Single.IsNaN(value) Then value = 0
            If Single.IsInfinity(value) Then value = 0
            'only value between minium and maximum shall be allowed
            ' With Minimum 0 and Maximum 2000, an input of 2500 is stored as 2000.
            _NewValue = Math.Max(Math.Min(_NewValue, Math.Max(_Minimum, _Maximum)), Math.Min(_Minimum, _Maximum))
            ' ValueInteger is updated before the equality check below, so it follows the clamped
            ' value even when Value itself does not change.
            ValueInteger = _NewValue
            If _Value = _NewValue Then Exit Property

            _Value = _NewValue
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private _Minimum As Single = 0

    ''' <summary>
    ''' Neither bound setter reclamps Value, so a new range only takes effect on the next Value set
    ''' or timer step.
    ''' </summary>
    Property Minimum() As Single
        Get
            Return _Minimum
        End Get
        Set(ByVal value As Single)
            If _Minimum = value Then Exit Property
            _Minimum = value
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private _Maximum As Single = 2000

    Property Maximum() As Single
        Get
            Return _Maximum
        End Get
        Set(ByVal value As Single)
            If _Maximum = value Then Exit Property
            _Maximum = value
            OnPropertyChanged(Me.Guid)
        End Set
    End Property


    ''' <summary>
    ''' The step added to Value each cycle; it may be negative to count down, and ForwardBackMode
    ''' flips its sign at a bound.
    ''' </summary>
    Private _Interval As Single = 1

    Property Interval() As Single
        Get
            Return _Interval
        End Get
        Set(ByVal value As Single)
            If _Interval = value Then Exit Property
            _Interval = value
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private _OneShot As Boolean
    ''' <summary>
    ''' Determines if timer is running once or endless.
    ''' </summary>
    ''' <value>true or false</value>
    ''' <returns>true or false</returns>
    Property OneShot() As Boolean
        Get
            Return _OneShot
        End Get
        Set(ByVal value As Boolean)
            If _OneShot = value Then Exit Property
            _OneShot = value
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private _IntervallMilliSeconds As Single

    Property IntervallMilliSeconds() As Single
        Get
            Return _IntervallMilliSeconds
        End Get
        Set(ByVal value As Single)
            If _IntervallMilliSeconds = value Then Exit Property
            _IntervallMilliSeconds = value
            ' The clamp keeps the period non-negative for the worker's sleep; a negative input
            ' becomes 0, which ends each wait on its first check.
            _IntervallMilliSeconds = Math.Max(Math.Min(_IntervallMilliSeconds, Integer.MaxValue), 0)
            OnPropertyChanged(Me.Guid)
        End Set
    End Property


    ''' <summary>
    ''' Turning Run on starts a cycle if none is waiting; turning it off only clears the flag, which
    ''' the worker loop and completion handler then observe.
    ''' </summary>
    Overrides Property Run() As Boolean
        Get
            Return _Run
        End Get
        Set(ByVal value As Boolean)
            If _Run = value Then Exit Property
            _Run = value
            ' In OneShot mode every change of Run, on or off, resets Value to Minimum through the
            ' clamping Value setter.
            If OneShot = True Then
                Me.Value = Minimum
            End If
            If _Run Then
                If Not BackgroundWorker.IsBusy Then BackgroundWorker.RunWorkerAsync()
            End If
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(ByVal value As Boolean)
            MyBase.Connect = value
            ' The worker only keeps going while connected, so connecting a running timer starts it.
            If _Run And _Connect Then
                If Not BackgroundWorker.IsBusy Then BackgroundWorker.RunWorkerAsync()
            End If
        End Set
    End Property

    ''' <summary>
    ''' When set, a step past a bound stops at that bound and reverses Interval instead of wrapping.
    ''' </summary>
    Private _ForwardBackMode As Boolean

    Property ForwardBackMode() As Boolean
        Get
            Return _ForwardBackMode
        End Get
        Set(ByVal value As Boolean)
            If _ForwardBackMode = value Then Exit Property
            _ForwardBackMode = value
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    ''' <summary>
    ''' With the default Interval 1 and bounds 0 to 2000, this 100 ms period counts up by one about
    ''' ten times a second.
    ''' </summary>
    Sub New()
        IntervallMilliSeconds = 100
        _ClassDescription = "Timer by using backgroundworker and some features like negative interval"
    End Sub


    ' Run the background operation 
    Private Sub DoWork()

        ' Works on a local copy and writes it back through Value, so the clamp, the ValueInteger
        ' update and the change event all apply to the result.
        Dim ResultValue As Single = _Value
        Dim _min As Single
        Dim _max As Single
        _min = _Minimum
        _max = _Maximum
        ResultValue += _Interval

        ' In OneShot mode a step that leaves the range clears Run and leaves Value unwritten. With
        ' bounds 0 to 2000 and Interval 1, a step from 2000 to 2001 passes both tests, stops the
        ' run, and the Run setter then resets Value to Minimum.
        If _OneShot Then
            If _Interval > 0 Then
                If ResultValue > _min Then
                    If ResultValue > _max Then
                        ' close run
                        Run = False
                        Exit Sub
                    End If
                Else
                    If ResultValue < _min Then
                        ' close run
                        Run = False
                        Exit Sub
                    End If
                End If
            Else
                If ResultValue < _min Then
                    If ResultValue < _max Then
                        ' close run
                        Run = False
                        Exit Sub
                    End If
                Else
                    If ResultValue > _min Then
                        ' close run
                        Run = False
                        Exit Sub
                    End If
                End If
            End If
        End If
        ' Wrap and bounce work between the lower and the higher bound, whichever order they are set in.
        _min = Math.Min(_Minimum, _Maximum)
        _max = Math.Max(_Minimum, _Maximum)
        If ResultValue > _max Then
            ' With bounds 0 to 2000, Interval 1 and Value 2000, the result 2001 is held at 2000
            ' and Interval becomes -1, so the following steps count down.
            If _ForwardBackMode Then
                ResultValue = _max
                _Interval = -_Interval
            Else
                ' Equal bounds skip the wrap, and the result is left for the Value setter to
                ' clamp.
                If _max > _min Then
                    ' Wraps past the top. With Minimum 0 and Maximum 2000, 2004 becomes 0 + (2004 - 0)
                    ' Mod (2000 - 0) = 4.
                    ResultValue = _min + (ResultValue - _min) Mod (_max - _min)
                End If
            End If
        End If
        If ResultValue < _min Then
            If _ForwardBackMode Then
                ResultValue = _min
                _Interval = -_Interval
            Else
                If _max > _min Then
                    ' Wraps past the bottom: with bounds 0 to 2000, Interval -3 and Value 1, the
                    ' result -2 becomes 2000 - (0 - -2) Mod 2000 = 1998.
                    ResultValue = _max - (_min - ResultValue) Mod (_max - _min)
                End If
            End If
        End If
        ' NaN or infinite results become 0.
        If Single.IsNaN(ResultValue) Then ResultValue = 0
        If Single.IsInfinity(ResultValue) Then ResultValue = 0
        ' Setting Value reclamps, so a result left outside by equal bounds ends at that bound.
        Value = ResultValue
    End Sub


    ' Run the background operation 
    Private Sub BackgroundWorker_DoWork(ByVal sender As Object, _
     ByVal e As DoWorkEventArgs) _
     Handles BackgroundWorker.DoWork
        ' Waits until IntervallMilliSeconds have passed since this start, and ends early once Run
        ' or Connect is cleared; it never changes Value itself.
        Dim _StartTime As DateTime = DateTime.Now
        Dim _SleepInMilliSeconds As Integer = 10
        Dim delta As TimeSpan
        ' Short periods sleep for the whole period at once, so 20 ms sleeps 20; longer ones poll
        ' every 10 ms, so a cycle can run about one sleep past the period plus the step time.
        If _IntervallMilliSeconds < 50 Then _SleepInMilliSeconds = CInt(_IntervallMilliSeconds)
        While True
            If Not _Run Then Exit Sub
            If Not _Connect Then Exit Sub
            delta = DateTime.Now.Subtract(_StartTime)
            If delta.TotalMilliseconds >= _IntervallMilliSeconds Then Exit Sub
            Thread.Sleep(_SleepInMilliSeconds)
        End While
    End Sub


    ' Signal the backgroundWorker is complete 
    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, _
     ByVal e As RunWorkerCompletedEventArgs) _
     Handles BackgroundWorker.RunWorkerCompleted
        ' Run or Connect may have been cleared while waiting, so no step is taken then.
        If _Run And _Connect Then
            DoWork()
        End If
        ' Checked again because a OneShot step inside DoWork can clear Run, and only then does the
        ' cycle chain end.
        If _Run And _Connect Then
            If Not BackgroundWorker.IsBusy Then BackgroundWorker.RunWorkerAsync()
        End If
    End Sub

End Class
