' A control that shows an estimated time left for a job processed item by item. Setting Index,
' Count or StartDate recomputes RemainingTime from the average time per item so far and enables a
' 250 ms DispatcherTimer. Between recomputations, that timer counts RemainingTime down by 250 ms
' per tick and stops once it nears zero. RemainingTime raises PropertyChanged for binding, and
' each tick also blinks txtMilliSeconds by switching its opacity.
Imports System.ComponentModel

Public Class ucRemainTimer
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Its interval is set in the constructor, CalcRemainingTime enables it, and the tick handler
    ''' disables it once the countdown reaches 100 ms or less.
    ''' </summary>
    Dim WithEvents Tmr1 As New System.Windows.Threading.DispatcherTimer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Dim _Index As Integer = 0
    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            ' An unchanged value returns early, so no recalculation, timer restart or notification
            ' happens.
            If _Index = value Then Return
            _Index = value
            CalcRemainingTime()
            RaisePropertyChanged("Index")
        End Set
    End Property

    Dim _Count As Integer = 100
    Public Property Count As Integer
        Get
            Return _Count
        End Get
        Set(value As Integer)
            If _Count = value Then Return
            _Count = value
            CalcRemainingTime()
            RaisePropertyChanged("Count")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the moment the control is constructed, so estimates measure from creation unless
    ''' a caller sets StartDate.
    ''' </summary>
    Dim _StartDate As Date = Now
    Public Property StartDate As Date
        Get
            Return _StartDate
        End Get
        Set(value As Date)
            If _StartDate = value Then Return
            _StartDate = value
            CalcRemainingTime()
            RaisePropertyChanged("StartDate")
        End Set
    End Property

    ''' <summary>
    ''' The starting value, also used as the fallback when the estimate cannot be computed.
    ''' </summary>
    Dim _RemainingTime As TimeSpan = TimeSpan.FromMilliseconds(1.0)
    Public Property RemainingTime As TimeSpan
        Get
            Return _RemainingTime
        End Get
        Set(value As TimeSpan)
            If _RemainingTime = value Then Return
            _RemainingTime = value
            RaisePropertyChanged("RemainingTime")

        End Set
    End Property

    Private Sub CalcRemainingTime()
        Try
            Dim NewTimeSpan As TimeSpan
            ' An Index of 0 or 1 gives zero, which also avoids dividing by zero. Otherwise, for
            ' example, 10 s elapsed at Index 5 with Count 100 gives 10000/5 = 2000 ms per item
            ' times (100-1-5) = 94 items, which is 188000 ms.
            If _Index <= 1 Then
                NewTimeSpan = TimeSpan.FromMilliseconds(0)
            Else
                'média do ritmo desde o início x número de itens restantes
                NewTimeSpan = TimeSpan.FromMilliseconds((Now.Subtract(_StartDate).TotalMilliseconds / _Index) * (_Count - 1 - _Index))
            End If
            RemainingTime = NewTimeSpan
        Catch ex As Exception
            ' Any exception, such as an overflow when the product exceeds the TimeSpan range,
            ' falls back to 1 ms.
            RemainingTime = TimeSpan.FromMilliseconds(1.0)
        End Try

        ' The timer is enabled even for a zero estimate; the next tick then goes negative, is
        ' clamped to 0 and stops the timer.
        Tmr1.IsEnabled = True
    End Sub

    Public Sub New()

        InitializeComponent()

        Tmr1.Interval = TimeSpan.FromMilliseconds(250)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Tmr1_Tick(sender As Object, e As EventArgs) Handles Tmr1.Tick
        RemainingTime = TimeSpan.FromMilliseconds(_RemainingTime.TotalMilliseconds - 250)

        Dim AnimacaoSegundos As Boolean = False
        ' Milliseconds is the sub-second part (0 to 999), not the total. For example, 3.75 s gives
        ' 750, so opacity is 1, and the next tick at 3.5 s gives 500, so opacity is 0.5; this
        ' produces a half-second blink.
        If RemainingTime.Milliseconds > 500 Then AnimacaoSegundos = True

        If RemainingTime.TotalMilliseconds <= 100 Then
            RemainingTime = TimeSpan.FromMilliseconds(0)
            Tmr1.IsEnabled = False
            AnimacaoSegundos = False
        End If

        ' BeginInvoke queues the opacity change on the text block's dispatcher instead of applying
        ' it inline within the tick.
        txtMilliSeconds.Dispatcher.BeginInvoke(Sub()
                                                   If AnimacaoSegundos Then txtMilliSeconds.Opacity = 1.0 Else txtMilliSeconds.Opacity = 0.5
                                               End Sub)

    End Sub
End Class
