' Draws a spinning progress ring of 18 grayscale wedges whose rotation follows a 0 to 100 Progress
' value. Setting Progress derives Angle, and each Angle change updates visibility and redraws
' through OnRender. The control is collapsed whenever the angle is near zero. Setting Run starts a
' 33 ms DispatcherTimer that advances Progress by 4 per tick and wraps it. Stopping it resets
' Progress to 0, which hides the ring.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class ucCircleProgress
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Number of wedges in the ring; each spans 360 / 18 = 20 degrees.
  ''' </summary>
  Private Const N As Double = 18
  Public Shared ReadOnly CircleColorProperty As DependencyProperty _
  = DependencyProperty.Register("CircleColor", GetType(Brush), GetType(ucCircleProgress), New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Transparent)))
  Private WithEvents TmrRun As New DispatcherTimer
  Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

  Protected Sub RaisePropertyChanged(ByVal name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
  End Sub

  Private _Progress As Double = 0
  Property Progress As Double
    Get
      Return _Progress
    End Get
    Set(ByVal value As Double)
      If _Progress <> value Then
        _Progress = value
        ' Maps 0 to 100 onto degrees, e.g. Progress 50 gives Angle 180.
        Angle = 3.6 * _Progress
        RaisePropertyChanged("Progress")
      End If
    End Set
  End Property


  Private _Angle As Double = 0
  Property Angle As Double
    Get
      Return _Angle
    End Get
    Set(ByVal value As Double)
      If _Angle <> value Then
        Dim oldValue = _Angle
        _Angle = value
        OnAngleChanged(oldValue, value)
        RaisePropertyChanged("Angle")
      End If
    End Set
  End Property

  Protected Overridable Sub OnAngleChanged(oldAngle As Double, newAngle As Double)
    ' Angles within 0.01 of zero collapse the control, so Progress 0 hides it.
    If Math.Abs(Angle) > 0.01 Then
      Visibility = Windows.Visibility.Visible
    Else
      Visibility = Windows.Visibility.Collapsed
    End If
    InvalidateVisual()
  End Sub

  Private _Run As Boolean = False

  Property Run As Boolean
    Get
      Return _Run
    End Get
    Set(ByVal value As Boolean)
      If _Run <> value Then

        _Run = value
        TmrRun.IsEnabled = _Run
        ' Ticking at once gives instant feedback: starting advances Progress by 4, and stopping
        ' sets it to 0.
        TmrRun_Tick(Nothing, Nothing)
        RaisePropertyChanged("Run")
      End If
    End Set
  End Property


  Property CircleColor As Brush
    Get
      Return GetValue(CircleColorProperty)
    End Get
    Set(ByVal value As Brush)

      SetValue(CircleColorProperty, value)
    End Set
  End Property



  Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
    Dim radius As Double = Math.Min(ActualWidth / 2, ActualHeight / 2)
    Dim center As New Point(ActualWidth / 2, ActualHeight / 2)
    ' Converts to radians after shifting by -135 degrees; this local name hides the Angle property
    ' within OnRender.
    Dim Angle As Double = (Me.Angle - 45 - 90) / 180 * Math.PI
    For i As Integer = 0 To N - 1
      Dim a1 = (2 * Math.PI) / N * i + Angle
      ' Each wedge ends slightly past the next one's start. With radius 50 the extra is 2π/50 +
      ' 1/(2π+50) ≈ 0.143 rad, about 8 degrees.
      Dim a2 = (2 * Math.PI) / N * (i + 1) + 2 * Math.PI / radius + 1 / (2 * Math.PI + radius) + Angle
      Dim p1 As New Point(Math.Cos(a1) * radius + center.X, Math.Sin(a1) * radius + center.Y)
      Dim p2 As New Point(Math.Cos(a2) * radius + center.X, Math.Sin(a2) * radius + center.Y)
      Dim pf As New PathFigure
      pf.StartPoint = center
      pf.Segments.Add(New LineSegment(p1, False))
      pf.Segments.Add(New LineSegment(p2, False))
      pf.IsClosed = True
      Dim g As New PathGeometry
      g.Figures.Add(pf)
      ' Gray level falls by 255/18 ≈ 14.17 per wedge, so wedge 0 fades from 255 to about 241 and
      ' wedge 17 from about 14 to 0. The gradient runs along the chord from p1 to p2.
      Dim b As New LinearGradientBrush(Color.FromArgb(255, 255 - 255 / N * i, 255 - 255 / N * i, 255 - 255 / N * i), Color.FromArgb(255, 255 - 255 / N * (i + 1), 255 - 255 / N * (i + 1), 255 - 255 / N * (i + 1)), Math.Atan2(p2.Y - p1.Y, p2.X - p1.X) * 180 / Math.PI)
      drawingContext.DrawGeometry(b, Nothing, g)

    Next

  End Sub


  Private Sub ucCircleProgress_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Applies the visibility rule once for the initial angle, since the setter only runs on a
    ' change.
    OnAngleChanged(Angle, Angle)
  End Sub

  Private Sub TmrRun_Tick(sender As Object, e As EventArgs) Handles TmrRun.Tick
    Dim NewProgress = Progress + 4
    ' Wraps values past 100, e.g. 98 + 4 = 102 becomes 2. Exactly 100 is kept and shown as a full
    ' 360 degrees.
    If NewProgress > 100 Then
      NewProgress = NewProgress Mod 100

    End If
    If Not _Run Then NewProgress = 0
    Progress = NewProgress
  End Sub
  Sub New()

    ' This call is required by the designer.
    InitializeComponent()
    ' About 30 ticks per second, so one full cycle of 25 steps of 4 takes roughly 0.83 s.
    TmrRun.Interval = TimeSpan.FromMilliseconds(33)
    ' Add any initialization after the InitializeComponent() call.

  End Sub


End Class
