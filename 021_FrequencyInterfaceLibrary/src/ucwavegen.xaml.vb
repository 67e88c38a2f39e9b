' Draws a repeating waveform across LayoutRoot as path geometry and runs storyboards over it. The
' waveform can be a sine, a flat line, a square, a rectangle or a slanted variant. Property
' setters, Loaded and size changes all go through StartStopAnimation, which requests a redraw
' through a 10 ms DispatcherTimer and starts or stops the St1 storyboard according to Run. The
' timer tick rebuilds the figure from the current render size, ItemCount and WaveForm, and it
' starts the StCarrier storyboard only for Smart. Colors are copied into Col1 to Col3 only when a
' redraw happens.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Public Class ucWaveGen : Implements INotifyPropertyChanged
    Private WithEvents TmrUpdate As DispatcherTimer

    ''' <summary>
    ''' These flags are set once a storyboard has been begun, so Stop is only tried on a storyboard
    ''' that was started.
    ''' </summary>
    Private _stCarrierReady As Boolean
    Private _stSt1Ready As Boolean

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


    ''' <summary>
    ''' No change callback is registered, so a new color appears only at the next redraw caused by
    ''' another property, Loaded or a resize.
    ''' </summary>
    Public Shared ReadOnly ColDarkProperty As DependencyProperty =
        DependencyProperty.Register("ColDark", GetType(Windows.Media.Color), GetType(ucWaveGen),
                                   New FrameworkPropertyMetadata(Windows.Media.Colors.Green))

    Public Property ColDark As Windows.Media.Color
        Get
            Return CType(GetValue(ColDarkProperty), Windows.Media.Color)
        End Get
        Set(value As Windows.Media.Color)
            SetValue(ColDarkProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ColLightProperty As DependencyProperty =
        DependencyProperty.Register("ColLight", GetType(Windows.Media.Color), GetType(ucWaveGen),
                                   New FrameworkPropertyMetadata(Windows.Media.Colors.Lime))

    Public Property ColLight As Windows.Media.Color
        Get
            Return CType(GetValue(ColLightProperty), Windows.Media.Color)
        End Get
        Set(value As Windows.Media.Color)
            SetValue(ColLightProperty, value)
        End Set
    End Property


    Private _WaveForm As WaveFormEnum = WaveFormEnum.Auto
    Public Property WaveForm() As WaveFormEnum
        Get
            Return _WaveForm
        End Get
        Set(value As WaveFormEnum)
            If _WaveForm = value Then Return
            _WaveForm = value
            UpdateItems()
            RaisePropertyChanged("WaveForm")
        End Set
    End Property

    Private _Run As Boolean = False
    Public Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            If _Run = value Then Return
            _Run = value
            StartStopAnimation()
            RaisePropertyChanged("Run")
        End Set
    End Property

    ''' <summary>
    ''' Number of wave periods drawn across the width. Values below 1 are drawn as one period.
    ''' </summary>
    Private _ItemCount As Integer = 0
    Public Property ItemCount As Integer
        Get
            Return _ItemCount
        End Get
        Set(value As Integer)
            If _ItemCount = value Then Return
            _ItemCount = value
            StartStopAnimation()
            RaisePropertyChanged("ItemCount")
        End Set
    End Property

    Private Sub ucSin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        StartStopAnimation()
    End Sub

    ''' <summary>
    ''' Schedules a redraw, then begins St1 when Run is True. While running, Begin is called again
    ''' on every resize or ItemCount change, which restarts the storyboard.
    ''' </summary>
    Private Sub StartStopAnimation()
        UpdateItems()
        Dim st As Storyboard = CType(Path1.FindResource("St1"), Storyboard)
        If _Run = True Then
            st.Begin()
            _stSt1Ready = True
        Else
            If Not _stSt1Ready Then Return
            If st.GetCurrentState <> ClockState.Stopped Then st.Stop()
        End If
    End Sub

    Private Sub LayoutRoot_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles LayoutRoot.SizeChanged
        StartStopAnimation()
    End Sub

    ''' <summary>
    ''' Restarting the timer debounces redraws, so calls made within 10 ms of each other collapse
    ''' into a single UpdateItemsNow.
    ''' </summary>
    Private Sub UpdateItems()
        TmrUpdate.Stop()
        TmrUpdate.Start()
    End Sub

    Private Sub UpdateItemsNow()

        ' Geometry is in LayoutRoot pixels, so every x and y below scales with this size.
        Dim ns As Size = LayoutRoot.RenderSize

        Geo.Clear()
        Col1.Color = ColDark
        Col2.Color = ColLight
        Col3.Color = ColDark
        Dim fig As New PathFigureCollection
        Dim pf As PathFigure = New PathFigure
        pf.StartPoint = New Point(ns.Width * 0, ns.Height * 1 / 2)

        Dim ii As Integer = ItemCount
        If ii < 1 Then ii = 1


        For i As Integer = 0 To ii - 1

            Dim p As Double = (i + 1) / ii

            Dim w As Double = ns.Width / ii

            ' Each period is w wide and is split into quarter points. With Width 400 and ItemCount
            ' 4, w is 100, and for i = 1 the points x0..x4 are 100, 125, 150, 175 and 200.
            Dim x0 As Double = ns.Width / ii * i
            Dim x1 As Double = x0 + w / 4
            Dim x2 As Double = x1 + w / 4
            Dim x3 As Double = x2 + w / 4
            Dim x4 As Double = x3 + w / 4


            Select Case WaveForm
                Case WaveFormEnum.Auto, WaveFormEnum.Sine

                    ' Two cubic Béziers form one period. The first ends on the midline at x2, and
                    ' its second control point lies h above the top, pulling the curve up. The
                    ' second mirrors this h below the bottom. With Height 100, h is 50, so those
                    ' control points sit at y = -50 and y = 150.
                    Dim h As Double = ns.Height / 2
                    Dim bz As New BezierSegment(New Point(x0, ns.Height * 1 / 2), New Point(x1, ns.Height * 0 - h), New Point(x2, ns.Height * 1 / 2), True)
                    Dim bz2 As New BezierSegment(New Point(x2, ns.Height * 1 / 2), New Point(x3, ns.Height * 1 + h), New Point(x4, ns.Height * 1 / 2), True)

                    pf.Segments.Add(bz)
                    pf.Segments.Add(bz2)

                    ' This is rewritten for every period. After the loop, X2 holds the last x4,
                    ' which equals the full width, so the zero line spans the whole control.
                    LineZero.X1 = 0
                    LineZero.X2 = x4
                    LineZero.Y1 = ns.Height * 0.5
                    LineZero.Y2 = LineZero.Y1

                Case WaveFormEnum.Off

                    'Gerade Linie
                    Dim ls1 As New LineSegment(New Point(x0, ns.Height * 1 / 2), True)
                    Dim ls2 As New LineSegment(New Point(x4, ns.Height * 1 / 2), True)

                    pf.Segments.Add(ls1)
                    pf.Segments.Add(ls2)

                    LineZero.X1 = 0
                    LineZero.X2 = x4
                    LineZero.Y1 = ns.Height * 0.5
                    LineZero.Y2 = LineZero.Y1

                Case WaveFormEnum.Rectangle,
                     WaveFormEnum.Square,
                     WaveFormEnum.Smart

                    ' Square drops to the bottom edge for a full swing. Rectangle and Smart drop
                    ' only back to the midline, so they show a pulse in the upper half.
                    Dim _Height As Double = 1
                    If WaveForm = WaveFormEnum.Rectangle Or
                       WaveForm = WaveFormEnum.Smart Then _Height = 0.5

                    Dim _SmartOffs As Double = 0
                    ' Smart moves the far end of each vertical edge 5 pixels to the right, turning
                    ' the edges into slopes.
                    If WaveForm = WaveFormEnum.Smart Then _SmartOffs = 5

                    ' Each period's path starts on the midline at x0, rises to the top, runs
                    ' across to x2, falls to the low level, runs across to x4 and returns to the
                    ' midline.
                    Dim ls1 As New LineSegment(New Point(x0, ns.Height * 1 / 2), True)
                    Dim ls2 As New LineSegment(New Point(x0 + _SmartOffs, ns.Height * 0), True)
                    Dim ls3 As New LineSegment(New Point(x2, ns.Height * 0), True)
                    Dim ls4 As New LineSegment(New Point(x2 + _SmartOffs, ns.Height * _Height), True)
                    Dim ls5 As New LineSegment(New Point(x4, ns.Height * _Height), True)
                    Dim ls6 As New LineSegment(New Point(x4, ns.Height * 1 / 2), True)

                    pf.Segments.Add(ls1)
                    pf.Segments.Add(ls2)
                    pf.Segments.Add(ls3)
                    pf.Segments.Add(ls4)
                    pf.Segments.Add(ls5)
                    pf.Segments.Add(ls6)

                    LineZero.X1 = 0
                    LineZero.X2 = x4
                    LineZero.Y1 = ns.Height * 0.5
                    LineZero.Y2 = LineZero.Y1
            End Select

        Next

        ' StCarrier runs only for Smart. It is restarted on every redraw while Smart is selected,
        ' and otherwise stopped if it was ever begun.
        Dim st As Storyboard = CType(Path1.FindResource("StCarrier"), Storyboard)
        If WaveForm = WaveFormEnum.Smart Then
            st.Begin()
            _stCarrierReady = True
        Else
            If _stCarrierReady AndAlso st.GetCurrentState <> ClockState.Stopped Then st.Stop()
        End If

        fig.Add(pf)
        ' A new collection replaces the figures each time, so no segments from the previous layout
        ' remain.
        Geo.Figures = fig

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TmrUpdate = New DispatcherTimer
        TmrUpdate.Interval = TimeSpan.FromMilliseconds(10)
    End Sub

    ''' <summary>
    ''' Stopping first makes the timer fire once per UpdateItems request.
    ''' </summary>
    Private Sub TmrUpdate_Tick(sender As Object, e As EventArgs) Handles TmrUpdate.Tick
        TmrUpdate.Stop()
        UpdateItemsNow()
    End Sub
End Class
