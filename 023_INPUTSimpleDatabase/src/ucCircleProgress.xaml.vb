' Draws a circular progress indicator as eighteen filled wedges whose colours blend from
' StartColor to EndColor. Progress, from 0 to 100, becomes a rotation Angle of 3.6 degrees per
' unit, and each Angle change sets visibility and forces a redraw through OnRender. Setting Run
' enables a 33 ms dispatcher timer whose ticks advance Progress by 4 and wrap it past 100, which
' spins the wedges. Turning Run off runs one tick that sets Progress to 0.
Imports System.ComponentModel, System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Threading, System.Windows.Media
Imports System.Threading, System.Configuration

Partial Public Class ucCircleProgress
    Implements INotifyPropertyChanged


    Sub New()
        InitializeComponent()
        TmrRun.Interval = TimeSpan.FromMilliseconds(33)
    End Sub
    Private WithEvents TmrRun As New DispatcherTimer()
#Region "PropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
#End Region


    Private _Progress As Double = 0
    ''' <summary>
    ''' Number of wedges, so each spans 2π/18 radians, or 20 degrees.
    ''' </summary>
    Const N As Double = 18
    Private _Angle As Double = 0
    Public Property Progress As Double
        Get
            Return _Progress
        End Get
        Set(ByVal value As Double)

            If _Progress <> value Then
                _Progress = value
                ' A Progress of 25, for example, gives an Angle of 90.
                Me.Angle = 3.6 * _Progress

                RaisePropertyChanged("Progress")
            End If
        End Set
    End Property
    Public Property Angle() As Double
        Get
            Return _Angle
        End Get
        Set(ByVal value As Double)
            If _Angle = value Then Return
            Dim prevValue As Double = _Angle
            _Angle = value
            OnAngleChanged(prevValue, value)
            RaisePropertyChanged("Angle")
        End Set
    End Property
    Protected Overridable Sub OnAngleChanged(ByVal oldAngle As Double, ByVal newAngle As Double)
        ' An angle within 0.01 of zero collapses the control, so a reset indicator takes no layout
        ' space.
        If Math.Abs(Angle) > 0.01 Then
            Visibility = Windows.Visibility.Visible
        Else
            Visibility = Windows.Visibility.Collapsed
        End If
        InvalidateVisual()
    End Sub


    Private _Run As Boolean = False
    Public Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            If _Run <> value Then
                _Run = value
                TmrRun.IsEnabled = _Run
                ' Runs one tick at once: starting advances Progress by 4 immediately, and stopping
                ' resets it to 0.
                TmrRun_Tick(Nothing, Nothing)
                RaisePropertyChanged("Run")
            End If
        End Set
    End Property

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        Dim radius As Double = Math.Min(Me.ActualWidth / 2, Me.ActualHeight / 2)
        Dim centre As New Point(Me.ActualWidth / 2, Me.ActualHeight / 2)
        ' Converts Angle to radians after shifting it by 135 degrees, so at Angle 0 the first
        ' wedge starts toward the upper left, since screen y points down.
        Dim degOffset As Double = (Me.Angle - 45 - 90) / 180 * Math.PI

        For i As Integer = 0 To N - 1

            Dim degLeft As Double = 2 * Math.PI / N * i + degOffset
            ' Extends the edge past the next wedge's start by a radius-dependent amount so
            ' neighbours overlap. At radius 50 this adds 2π/50 + 1/(2π+50) ≈ 0.126 + 0.018 ≈ 0.143
            ' rad.
            Dim degRight As Double = 2 * Math.PI / N * (i + 1) + (2 * (Math.PI / radius)) + 1.0 / (2 * Math.PI + radius) + degOffset
            Dim dotLeft As New Point(Math.Cos(degLeft) * radius + centre.X, Math.Sin(degLeft) * radius + centre.Y)
            Dim dotRight As New Point(Math.Cos(degRight) * radius + centre.X, Math.Sin(degRight) * radius + centre.Y)

            ' Each wedge is a closed triangle from the centre to two rim points, and its segments
            ' are unstroked, so only the fill is drawn.
            Dim PF As New PathFigure With {.StartPoint = centre}
            PF.Segments.Add(New LineSegment(dotLeft, False))
            PF.Segments.Add(New LineSegment(dotRight, False))
            PF.IsClosed = True

            Dim PG As New PathGeometry
            PG.Figures.Add(PF)

            ' The colour runs from StartColor at the first wedge to EndColor at the end of the last.
            Dim grad As New LinearGradientBrush(ColorAt(i / N), ColorAt((i + 1) / N), Math.Atan2(dotRight.Y - dotLeft.Y, dotRight.X - dotLeft.X) * 180 / Math.PI)
            drawingContext.DrawGeometry(grad, Nothing, PG)

        Next
    End Sub


    Private Sub ucCircleProgress_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Applies the initial visibility, because the Angle setter calls OnAngleChanged only when
        ' the value changes and Angle starts at 0.
        OnAngleChanged(Angle, Angle)
    End Sub

    Private Sub TmrRun_Tick(sender As Object, e As EventArgs) Handles TmrRun.Tick
        Dim value As Double = Me.Progress + 4
        ' For example, 98 + 4 = 102 wraps to 2, while exactly 100 is kept.
        If value > 100 Then value = value Mod 100
        If Not _Run Then
            value = 0
        End If
        Me.Progress = value
    End Sub
    ''' <summary>Colour of the first wedge (white by default).</summary>
    Public Property StartColor As Color = Colors.White
    ''' <summary>Colour at the end of the last wedge (black by default).</summary>
    Public Property EndColor As Color = Colors.Black
    ''' <summary>Width and height of the circle.</summary>
    Public Property Diameter As Double
        Get
            Return Width
        End Get
        Set(value As Double)
            ' Setting both dimensions keeps the circle from being squeezed by a differing height.
            Width = value
            Height = value
        End Set
    End Property
    Private Function ColorAt(f As Double) As Color
        ' Interpolates each channel linearly with alpha fixed at 255. For white to black at f =
        ' 0.5, 255 + (0 − 255) × 0.5 = 127.5, which CByte rounds to 128.
        Return Color.FromArgb(255, CByte(StartColor.R + (CInt(EndColor.R) - StartColor.R) * f), CByte(StartColor.G + (CInt(EndColor.G) - StartColor.G) * f), CByte(StartColor.B + (CInt(EndColor.B) - StartColor.B) * f))
    End Function
End Class
