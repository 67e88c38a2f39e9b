' Ball control driven by the storyboardOpacity resource on LayoutRoot, which Start restarts.
' FallOffTime, a dependency property defaulting to two seconds, is copied into the durations of
' the storyboard's first two animations each time it changes. The change callback does not run for
' the default value, so until FallOffTime is set the XAML durations apply. The constructor makes
' LayoutRoot fully transparent, so nothing shows until the storyboard runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class ucBall
    Inherits UserControl

    Public Shared ReadOnly FallOffTimeProperty As DependencyProperty = _
    DependencyProperty.Register("FallOffTime", _
        GetType(TimeSpan), GetType(ucBall), _
        New FrameworkPropertyMetadata(TimeSpan.FromSeconds(2), _
            AddressOf OnFallOffTimeChanged))

    Public Property FallOffTime() As TimeSpan
        Get

            Return GetValue(FallOffTimeProperty)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(FallOffTimeProperty, value)
        End Set
    End Property

    Private Shared Sub OnFallOffTimeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The callback is registered only for ucBall, so d is always a ucBall.
        Dim thisBall As ucBall = d
        thisBall.OnFallOffTimeChanged(e.OldValue, thisBall.FallOffTime)
    End Sub

    Protected Overridable Sub OnFallOffTimeChanged(oldFallOffTime As TimeSpan, newFallOffTime As TimeSpan)
        Dim storyboard As Storyboard = LayoutRoot.FindResource("storyboardOpacity")
        Dim animation As DoubleAnimation = storyboard.Children(0)

        animation.Duration = newFallOffTime
        animation = storyboard.Children(1)
        ' The second animation runs 10 ms longer than the first; for example, 2 s becomes 2.010 s.
        animation.Duration = newFallOffTime.Add(TimeSpan.FromMilliseconds(10))
    End Sub

    Public Shared ReadOnly BallColorProperty As DependencyProperty = _
         DependencyProperty.Register("BallColor", _
             GetType(Color), GetType(ucBall), _
             New FrameworkPropertyMetadata(Colors.Blue))

    Public Property BallColor() As Color
        Get

            Return GetValue(BallColorProperty)
        End Get
        Set(ByVal value As Color)
            SetValue(BallColorProperty, value)
        End Set
    End Property

    Public Sub Start()
        Dim storyboard As Storyboard = LayoutRoot.FindResource("storyboardOpacity")
        ' Stopping first makes a storyboard that is already running start again from time zero.
        storyboard.Stop()
        storyboard.Begin()
    End Sub

    ''' <summary>
    ''' Create the new Ball instance.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()

        Me.LayoutRoot.Opacity = 0
        Me.LayoutRoot.Background = Brushes.Transparent
    End Sub
End Class
