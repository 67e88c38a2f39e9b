' Draws a ring of ucBall controls and lights them one after another as a busy indicator. Changes
' to size, count, direction or fade timing call Initialize, which sets _index to -1 so that
' SelectNextStar rebuilds the ring through CreateStarts before it starts the first ball. A
' BackgroundWorker serves as the timer: its work only sleeps, and its completion handler starts
' the next ball when Run is true and queues another sleep of DelayMs while the control stays
' loaded. _index is the shared cursor into CirclePanel.Children that the timer, the size handler
' and the property callbacks all move.
Imports System.ComponentModel
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading


Partial Public Class Circles
    Inherits UserControl

#Region "Dependency Properties"
    ''' <summary>
    ''' Defines the relation of the size of the circle to the size of the control
    ''' </summary>
    Public Shared ReadOnly SizeFactorProperty As DependencyProperty = DependencyProperty.Register("SizeFactor", GetType(Double), GetType(Circles), New FrameworkPropertyMetadata(5.0, AddressOf OnSizeFactorChanged))
    ''' <summary>
    ''' Gets or sets the size factor of the balls
    ''' </summary>
    Public Property SizeFactor As Double
        Get
            Return GetValue(SizeFactorProperty)
        End Get
        Set(value As Double)
            SetValue(SizeFactorProperty, value)
        End Set
    End Property
    Private Shared Sub OnSizeFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The new value is read back from the object rather than taken from e, which gives the
        ' same current effective value; every static callback below follows this pattern.
        CType(d, Circles).OnSizeFactorChanged(CDbl(e.OldValue), CDbl(d.GetValue(SizeFactorProperty)))
    End Sub
    Protected Overridable Sub OnSizeFactorChanged(oldSizeFactor As Double, newSizeFactor As Double)
        ' Rebuilds the ring, because CreateStarts sizes each ball as the ring diameter divided by
        ' SizeFactor.
        Initialize()
    End Sub

    ''' <summary>
    ''' Defines the number of the balls in the control
    ''' </summary>
    Public Shared ReadOnly ItemCountProperty As DependencyProperty = DependencyProperty.Register("ItemCount", GetType(Integer), GetType(Circles), New FrameworkPropertyMetadata(12, AddressOf OnItemCountChanged))
    ''' <summary>
    ''' Gets or sets the number of balls in the control
    ''' </summary>
    Public Property ItemCount As Integer
        Get
            Return GetValue(ItemCountProperty)
        End Get
        Set(value As Integer)
            SetValue(ItemCountProperty, value)
        End Set
    End Property
    Private Shared Sub OnItemCountChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, Circles).OnItemCountChanged(CInt(e.OldValue), CInt(d.GetValue(ItemCountProperty)))
    End Sub
    Protected Overridable Sub OnItemCountChanged(oldItemCount As Integer, newItemCount As Integer)
        Initialize()
    End Sub

    ''' <summary>
    ''' Defines the delay between the activation of two balls
    ''' </summary>
    Public Shared ReadOnly DelayMsProperty As DependencyProperty = DependencyProperty.Register("DelayMs", GetType(Integer), GetType(Circles), New FrameworkPropertyMetadata(100))
    ''' <summary>
    ''' Gets or sets the delay between the activation of two balls
    ''' </summary>
    Public Property DelayMs As Integer
        Get
            ' DelayMs has no change callback. The timer reads it at each completion, so a new
            ' delay applies from the next cycle, while the balls' own FallOffTime (DelayMs times
            ' 8) changes only on the next CreateStarts.
            Return GetValue(DelayMsProperty)
        End Get
        Set(value As Integer)
            SetValue(DelayMsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defines whether the animation is active
    ''' </summary>
    Public Shared ReadOnly RunProperty As DependencyProperty = DependencyProperty.Register("Run", GetType(Boolean), GetType(Circles), New FrameworkPropertyMetadata(False, AddressOf OnRunChanged))
    ''' <summary>
    ''' Gets or sets whether the animation is active
    ''' </summary>
    Public Property Run As Boolean
        Get
            Return GetValue(RunProperty)
        End Get
        Set(value As Boolean)
            SetValue(RunProperty, value)
        End Set
    End Property
    Private Shared Sub OnRunChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, Circles).OnRunChanged(CBool(e.OldValue), CBool(d.GetValue(RunProperty)))
    End Sub
    Protected Overridable Sub OnRunChanged(oldRun As Boolean, newRun As Boolean)
        If Not newRun Then
            ' Only -1 triggers a rebuild, so resetting to 0 keeps the existing balls. Because
            ' SelectNextStar increments first, lighting resumes at child 1 once Run is set again.
            _index = 0
        End If
        If newRun Then
            Dim storyboard As Storyboard = LayoutRoot.FindResource("storyboardOpacity")
        End If
    End Sub

    ''' <summary>
    ''' Defines whether the balls are animated clockwise
    ''' </summary>
    Public Shared ReadOnly ClockwiseProperty As DependencyProperty = DependencyProperty.Register("Clockwise", GetType(Boolean), GetType(Circles), New FrameworkPropertyMetadata(True, AddressOf OnClockwiseChanged))
    ''' <summary>
    ''' Gets or sets whether the balls are animated clockwise
    ''' </summary>
    Public Property Clockwise As Boolean
        Get
            Return GetValue(ClockwiseProperty)
        End Get
        Set(value As Boolean)
            SetValue(ClockwiseProperty, value)
        End Set
    End Property
    Private Shared Sub OnClockwiseChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, Circles).OnClockwiseChanged(CBool(e.OldValue), CBool(d.GetValue(ClockwiseProperty)))
    End Sub
    Protected Overridable Sub OnClockwiseChanged(oldClockwise As Boolean, newClockwise As Boolean)
        Initialize()
    End Sub


    ''' <summary>
    ''' Defines the ball color
    ''' </summary>
    Public Shared ReadOnly BallColorProperty As DependencyProperty = DependencyProperty.Register("BallColor", GetType(Color), GetType(Circles), New FrameworkPropertyMetadata(Colors.Blue))
    ''' <summary>
    ''' Gets or sets the ball color
    ''' </summary>
    Public Property BallColor As Color
        Get
            ' BallColor has no change callback; the color reaches the balls only when CreateStarts
            ' next rebuilds them.
            Return GetValue(BallColorProperty)
        End Get
        Set(value As Color)
            SetValue(BallColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defines the fade factor
    ''' </summary>
    Public Shared ReadOnly FaderFactorProperty As DependencyProperty = DependencyProperty.Register("FaderFactor", GetType(Double), GetType(Circles), New FrameworkPropertyMetadata(0.7, AddressOf OnFaderFactorChanged))
    ''' <summary>
    ''' Gets or sets the fade factor
    ''' </summary>
    Public Property FaderFactor As Double
        Get
            Return GetValue(FaderFactorProperty)
        End Get
        Set(value As Double)
            SetValue(FaderFactorProperty, value)
        End Set
    End Property
    Private Shared Sub OnFaderFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, Circles).OnFaderFactorChanged(CDbl(e.OldValue), CDbl(d.GetValue(FaderFactorProperty)))
    End Sub
    Protected Overridable Sub OnFaderFactorChanged(oldFaderFactor As Double, newFaderFactor As Double)
        ' The scaled durations depend on both FaderFactor and FallOffTime, so they are recomputed
        ' with the unchanged FallOffTime.
        OnFallOffTimeChanged(FallOffTime, FallOffTime)
    End Sub

    ''' <summary>
    ''' Defines the fade out time
    ''' </summary>
    Public Shared ReadOnly FallOffTimeProperty As DependencyProperty = DependencyProperty.Register("FallOffTime", GetType(TimeSpan), GetType(Circles), New FrameworkPropertyMetadata(TimeSpan.FromSeconds(2), AddressOf OnFallOffTimeChanged))
    ''' <summary>
    ''' Gets or sets the fade out time
    ''' </summary>
    Public Property FallOffTime As TimeSpan
        Get
            Return GetValue(FallOffTimeProperty)
        End Get
        Set(value As TimeSpan)
            SetValue(FallOffTimeProperty, value)
        End Set
    End Property
    Private Shared Sub OnFallOffTimeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, Circles).OnFallOffTimeChanged(CType(e.OldValue, TimeSpan), CType(d.GetValue(FallOffTimeProperty), TimeSpan))
    End Sub
    Protected Overridable Sub OnFallOffTimeChanged(oldFallOffTime As TimeSpan, newFallOffTime As TimeSpan)
        ' Example: with the defaults of 2 s and 0.7, the scaled duration is 1400 ms, and the
        ' second animation below gets 1500 ms.
        Dim newFallOffTime2 = TimeSpan.FromMilliseconds(newFallOffTime.TotalMilliseconds * (1 * FaderFactor))

        ' The storyboard must exist in LayoutRoot's resources and have DoubleAnimations as its
        ' first two children; otherwise FindResource or the casts throw.
        Dim storyboard As Storyboard = DirectCast(LayoutRoot.FindResource("storyboardOpacity"), Storyboard)
        Dim animation As DoubleAnimation = DirectCast(storyboard.Children(0), DoubleAnimation)
        animation.Duration = newFallOffTime2
        animation = DirectCast(storyboard.Children(1), DoubleAnimation)
        animation.Duration = newFallOffTime2.Add(TimeSpan.FromMilliseconds(100))

        Initialize()
    End Sub

#End Region

#Region "Variables"
    ''' <summary>
    ''' The background worker to time the balls
    ''' </summary>
    WithEvents TimerNextBall As BackgroundWorker
    ''' <summary>
    ''' The index of the current ball
    ''' </summary>
    Dim _index As Integer
#End Region

#Region "Methods"
    ''' <summary>
    ''' Selects the next ball and activates it
    ''' </summary>
    Private Sub SelectNextStar()
        ' -1 is the rebuild marker set by Initialize. After CreateStarts runs, the increment makes
        ' child 0 the first ball lit.
        If _index = -1 Then CreateStarts()
        _index += 1
        If _index >= ItemCount Then _index = 0
        Dim ball As ucBall = Nothing
        ' If there is no child at the index, as with ItemCount 0, the indexer throws and the empty
        ' Catch leaves ball as Nothing, so no ball starts.
        Try : ball = CType(CirclePanel.Children(_index), ucBall) : Catch ex As Exception : End Try
        If ball IsNot Nothing Then ball.Start()
    End Sub
    ''' <summary>
    ''' Creates the balls
    ''' </summary>
    Private Sub CreateStarts()
        ' Example: a 300 by 200 control gives 200 / 1.5, about 133.3, as the offset of every ball,
        ' and each ball is about 26.7 wide with SizeFactor 5. Before the first layout both sizes
        ' are 0, so every ball has size 0 until SizeChanged rebuilds the ring.
        Dim diameter As Double = Math.Min(ActualWidth / 1.5, ActualHeight / 1.5)
        Dim center As Point = New Point(ActualWidth / 2, ActualHeight / 2)
        Dim rand As New Random
        Dim angleDg As Double
        Dim ball As ucBall
        Dim index As Integer
        CirclePanel.Children.Clear()
        ' With ItemCount 0 the loop body never runs, so the division by ItemCount is never
        ' evaluated.
        For i = 0 To ItemCount - 1
            If Clockwise Then
                ' Clockwise counts down: with 12 items, i = 0 gives index 12 (360 degrees) and i =
                ' 1 gives index 11 (330 degrees), so consecutive children step backwards in angle.
                ' Otherwise they step forward from 0 degrees.
                index = ItemCount - i
            Else
                index = i
            End If
            angleDg = (360 / ItemCount) * index
            Dim angle As Double = angleDg * (Math.PI / 180)

            ' Sine feeds x and cosine feeds y, so 0 degrees lies straight below the panel origin
            ' (y grows downward) and 90 degrees lies to its right. The offset is applied as the
            ' left and top margin.
            Dim x As Double = diameter * Math.Sin(angle)
            Dim y As Double = diameter * Math.Cos(angle)

            Dim ellipseDiameter As Double = diameter

            ball = New ucBall
            ' Each ball fades over eight timer intervals, for example 800 ms at the default 100 ms
            ' delay. The floor of 1 ms covers a zero or negative DelayMs.
            ball.FallOffTime = TimeSpan.FromMilliseconds(Math.Max(1, DelayMs * 8))
            ball.BallColor = BallColor
            ball.Width = ellipseDiameter / SizeFactor
            ball.Height = ellipseDiameter / SizeFactor

            ' Names follow the angle index, so a clockwise ring of 12 is named Ball_12 down to
            ' Ball_1, and a counterclockwise one Ball_0 up to Ball_11.
            ball.Name = "Ball_" & index.ToString("0")

            ball.Margin = New Thickness(x, y, 0, 0)
            CirclePanel.Children.Add(ball)
        Next
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub CircleProgressBar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A first sleep of 0 ms lights a ball at once. The IsBusy check avoids calling
        ' RunWorkerAsync on a worker that is still running, which BackgroundWorker rejects with an
        ' exception, for example when Loaded fires again.
        If Not TimerNextBall.IsBusy Then TimerNextBall.RunWorkerAsync(0)
    End Sub
    Private Sub LoadingCircle_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Moving off -1 stops the next SelectNextStar from rebuilding a second time, since the
        ' ring is rebuilt here at the new size. Any other cursor position is kept.
        If _index = -1 Then _index = 0
        CreateStarts()
    End Sub
#End Region

    Public Sub New()
        ' LayoutRoot and CirclePanel come from the XAML, so they must exist before Initialize
        ' touches them.
        Me.InitializeComponent()
        TimerNextBall = New BackgroundWorker
        Initialize()
    End Sub

    Private Sub Initialize()
        ' Marks the ring for rebuilding, so the following SelectNextStar recreates the balls and
        ' lights child 0.
        _index = -1
        LayoutRoot.Background = Brushes.Transparent
        SelectNextStar()
        ' Forces a collection after the previous balls were cleared from the panel.
        GC.Collect()
    End Sub

#Region "Background Workers"
    Private Sub TimerNextBall_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles TimerNextBall.DoWork
        ' The sleep runs on a worker thread, so the UI thread stays free while it waits between
        ' balls.
        Sleep(CInt(e.Argument))
    End Sub
    ''' <summary>
    ''' The completion handler runs on the thread that started the worker, here the UI thread, so it
    ''' can touch the panel's children. While Run is false the chain keeps cycling without lighting
    ''' balls. Once the control is unloaded, the chain stops until Loaded starts it again.
    ''' </summary>
    Private Sub TimerNextBall_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles TimerNextBall.RunWorkerCompleted
        If Run Then
            SelectNextStar()
        End If
        If IsLoaded Then TimerNextBall.RunWorkerAsync(DelayMs)
    End Sub
#End Region

End Class
