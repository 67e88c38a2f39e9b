' Steps a bounded numeric value on a background thread at a set number of milliseconds. The value
' either wraps around or bounces back at the limits. Setting Run calls StartTimer, which rebuilds
' the thread only while both _Run and _Connect are true and otherwise tears it down through
' DestroyTh. The thread loops: it calls TimerTrigger_Tick, which computes the next value and
' writes it through Value, then it sleeps. Every setter raises OnPropertyChanged(Guid) only when
' the stored value actually changes.
Imports MAINInterface.TB.Projects.PluginManager


Public Class clsNumericUpDownTimer
    Inherits clsDspTemplate

    Dim Th As System.Threading.Thread
    Dim _ValueInteger As Single
    Dim _Value As Single
    Dim _Minimum As Single = 0
    Dim _Maximum As Single = 2000
    Dim _Interval As Single = 1 'Value change with each time increase (step)
    Dim _IntervallMilliSeconds As Single
    Dim _ForwardBackMode As Boolean

    Public Property ValueInteger() As Single
        Get
            Return Convert.ToInt32(_ValueInteger)
        End Get
        Set(ByVal value As Single)
            If Single.IsNaN(value) Then value = 0
            If Single.IsInfinity(value) Then value = 0
            ' Math.Round uses round-half-to-even, so 2.5 gives 2 and 3.5 gives 4; values outside
            ' the Int32 range make Convert.ToInt32 throw.
            Dim s As Single = Math.Round(value, 0)
            value = Convert.ToInt32(s)
            ' Compares against the getter's integer form of the stored value.
            If ValueInteger = value Then Return
            _ValueInteger = value
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property Value() As Single
        Get
            Return _Value
        End Get
        Set(ByVal value As Single)
            Dim val As Single = value
            ' Min is applied before Max, so with Minimum above Maximum the result is Minimum; with
            ' 0 to 2000, 2500 becomes 2000.
            val = Math.Max(Math.Min(val, _Maximum), _Minimum)
            ' Runs before the equality check, so ValueInteger is resynced even when _Value is
            ' unchanged.
            ValueInteger = val '                    Set Integer on the Slider
            If _Value = val Then Return
            _Value = val
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property Minimum() As Single
        Get
            Return _Minimum
        End Get
        Set(ByVal value As Single)
            If _Minimum = value Then Return
            _Minimum = value
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property Maximum() As Single
        Get
            Return _Maximum
        End Get
        Set(ByVal value As Single)
            If _Maximum = value Then Return
            _Maximum = value
            OnPropertyChanged(Guid)
        End Set
    End Property
    Public Property Interval() As Single
        Get
            Return _Interval
        End Get
        Set(ByVal value As Single)
            If _Interval = value Then Return
            _Interval = value
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property IntervallMilliSeconds() As Single
        Get
            Return _IntervallMilliSeconds
        End Get
        Set(ByVal value As Single)
            If _IntervallMilliSeconds = value Then Return
            _IntervallMilliSeconds = value
            ' Keeps the value within 0 to Int32.MaxValue so CInt in Th_Tick cannot overflow; a
            ' negative input becomes 0.
            _IntervallMilliSeconds = Math.Max(Math.Min(_IntervallMilliSeconds, 2147483647), 0)
            OnPropertyChanged(Guid)
        End Set
    End Property
    Private Sub Th_Tick()
        ' The interval is clamped to zero or more, so this condition holds and the loop ends only
        ' through the _Run check.
        While Not _IntervallMilliSeconds < 0
            If Not _Run Then Exit While
            TimerTrigger_Tick(Th, EventArgs.Empty)
            System.Threading.Thread.Sleep(CInt(_IntervallMilliSeconds))
        End While
    End Sub

    Private Sub StartTimer()
        If Not _Connect Then DestroyTh() : Return
        If Not _Run Then DestroyTh() : Return
        ' Any running thread is stopped before a new one is created, so at most one ticks at a
        ' time.
        If Th IsNot Nothing Then DestroyTh()
        If Run = False Then Return
        Th = New System.Threading.Thread(AddressOf Th_Tick)
        Th.Priority = Threading.ThreadPriority.BelowNormal
        Th.Name = "thTimer"
        ' The apartment state has to be set before Start.
        Th.SetApartmentState(Threading.ApartmentState.STA)
        Th.Start()
    End Sub

    Private Sub DestroyTh()
        If Th Is Nothing Then Return
        If Not Th.ThreadState = Threading.ThreadState.Aborted Then Th.Abort()
        Th = Nothing
    End Sub

    Public Overrides Property Run() As Boolean
        Get
            Return _Run
        End Get
        Set(ByVal value As Boolean)
            If _Run = value Then Return
            _Run = value
            ' Called for both true and false; false ends in DestroyTh.
            StartTimer()
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property ForwardBackMode() As Boolean
        Get
            Return _ForwardBackMode
        End Get
        Set(ByVal value As Boolean)
            If _ForwardBackMode = value Then Return
            _ForwardBackMode = value
            OnPropertyChanged(Guid)
        End Set
    End Property


    Public Sub New()
        ' Goes through the property, so the 100 ms default is clamped and raises a change
        ' notification.
        IntervallMilliSeconds = 100
    End Sub

    Private Sub TimerTrigger_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim val As Single = _Value
        val += _Interval
        If val > _Maximum Then
            If _ForwardBackMode Then
                val = _Maximum
                ' Flipping the step's sign persists, so later ticks move in the opposite
                ' direction.
                _Interval = -_Interval
            Else
                ' With 0 to 2000 and a step of 1, 2001 wraps to 0 + (2001 - 0) Mod (2000 - 0) = 1.
                val = _Minimum + (val - _Minimum) Mod (_Maximum - _Minimum)
            End If
        End If
        If val < _Minimum Then
            If _ForwardBackMode Then
                val = _Minimum
                _Interval = -_Interval
            Else
                ' With 0 to 2000 and a step of -1, a value of -1 wraps to 2000 - (0 - -1) Mod 2000
                ' = 1999.
                val = _Maximum - (_Minimum - val) Mod (_Maximum - _Minimum)
            End If
        End If
        ' Single Mod by a zero range (Minimum = Maximum) gives NaN, which becomes 0 here.
        If Single.IsNaN(val) Then val = 0
        If Single.IsInfinity(val) Then val = 0
        ' The setter clamps once more and updates ValueInteger.
        Value = val '                                    speichert den Wert
    End Sub
End Class
