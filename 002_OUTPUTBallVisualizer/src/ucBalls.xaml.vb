' Keeps a grid of ball controls in step with BallCount and with a bound collection of FrequencySet
' items, where item i sets the colour and maximum speed of ball i. A 19 ms timer moves every ball
' and then checks each pair for a collision. A second timer reports frames per second every three
' seconds, but only after Start is clicked. Grid resizes are passed to Model as bounds. Collection
' changes reset BallCount and subscribe to each item's PropertyChanged, so any item edit
' recomputes all colours and speeds.
Imports FrequencyInterfaceLibrary
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Windows.Media

Partial Public Class ucBalls
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' One XBAPBall per ucBallControl in PresentationGrid, in the same index order; UpdateBalls
    ''' depends on both lists staying the same length.
    ''' </summary>
    Private LBalls As New List(Of XBAPBall)
    ''' <summary>
    ''' Running tick count plus the snapshot from the last FPS reading, used to compute frames per
    ''' elapsed second.
    ''' </summary>
    Private _frames_count As Integer = 0
    Private _last_frame As Integer = 0
    Private _lastTime As DateTime = DateTime.Now

    Private WithEvents _TmrMove As Windows.Threading.DispatcherTimer
    Private WithEvents _TmrFps As Windows.Threading.DispatcherTimer

    ' Declare the PropertyChanged event
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Declared WithEvents so that assigning a new collection moves the CollectionChanged handler
    ''' to it.
    ''' </summary>
    Private WithEvents _FrequencyItems As ObservableCollection(Of FrequencySet) = Nothing
    Property FrequencyItems() As ObservableCollection(Of FrequencySet)
        Set(value As ObservableCollection(Of FrequencySet))
            If (Not _FrequencyItems Is value) Then
                _FrequencyItems = value
                ' Passing Nothing for the event arguments sets BallCount to the new item count and
                ' subscribes to every item already in the collection.
                _FrequencyItems_CollectionChanged(Nothing, Nothing)
                UpdateBalls()
                RaisePropertyChanged("FrequencyItems")
            End If
        End Set
        Get
            Return _FrequencyItems
        End Get
    End Property

    Private _BallCount As Integer = 0
    Public Property BallCount As Integer
        Set(value As Integer)
            _BallCount = value
            UpdateBalls()
        End Set
        Get
            Return _BallCount
        End Get
    End Property

    Private Sub UpdateBalls()
        ' Removes from the end. LBalls is indexed with the child count before removal, so both
        ' lists drop their last entry together.
        While PresentationGrid.Children.Count > _BallCount
            LBalls.RemoveAt(PresentationGrid.Children.Count - 1)
            Dim tmp As ucBallControl = PresentationGrid.Children(PresentationGrid.Children.Count - 1)
            PresentationGrid.Children.Remove(tmp)
        End While
        While PresentationGrid.Children.Count < _BallCount
            Dim nball As ucBallControl
            nball = New ucBallControl
            PresentationGrid.Children.Add(nball)
            LBalls.Add(New XBAPBall(nball))
        End While

        If (Not _FrequencyItems Is Nothing) Then
            ' Item i is matched to grid child i and to LBalls entry i purely by index.
            For i As Integer = 0 To _FrequencyItems.Count - 1 Step 1
                Dim tmpFrequency As FrequencySet = _FrequencyItems.Item(i)

                Dim tmpColor As Color = Colors.Lime
                ' Lower bands are tested first, so a frequency of 5000 gives Orange. A frequency
                ' of 1,000,000 or more keeps Lime.
                Select Case tmpFrequency.Frequency
                    Case Is < 1000
                        tmpColor = Colors.Yellow
                    Case Is < 10000
                        tmpColor = Colors.Orange
                    Case Is < 100000
                        tmpColor = Colors.Turquoise
                    Case Is < 1000000
                        tmpColor = Colors.Blue
                End Select

                ' Swallows the error when there are more items than ball controls.
                Try
                    Dim target As ucBallControl = PresentationGrid.Children.Item(i)
                    target.BallColor = tmpColor
                Catch ex As Exception

                End Try

                Try
                    ' Speed falls as power rises and is clamped to 0.1–5. PowerPercent 50 gives
                    ' 10, clamped to 5. PowerPercent 200 gives 2.5. PowerPercent 10000 gives 0.05,
                    ' raised to 0.1.
                    Dim tmpMaxSpeed As Double = Math.Min(5, Math.Max(0.1, ((100 / tmpFrequency.PowerPercent) * 5)))

                    ' A zero frequency always gets the minimum speed, whatever its power.
                    If (tmpFrequency.Frequency = 0) Then tmpMaxSpeed = 0.1
                    LBalls.Item(i).maxSpeed = CType(tmpMaxSpeed, Single)
                Catch ex As Exception

                End Try

            Next
        End If
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        '' SETUP CONTROLS ''
        _TmrMove = New Windows.Threading.DispatcherTimer
        ' The timer starts here, so balls move as soon as the control is created.
        _TmrMove.Interval = New TimeSpan(0, 0, 0, 0, 19)
        _TmrMove.Start()

        _TmrFps = New Windows.Threading.DispatcherTimer
        ' Not started here; FPS readings begin only when the Start button is clicked.
        _TmrFps.Interval = New TimeSpan(0, 0, 0, 3)

    End Sub

    Private Sub stop_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnStop.Click
        _TmrMove.Stop()
        _TmrFps.Stop()
    End Sub

    Private Sub start_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnStart.Click
        _TmrMove.Start()
        _TmrFps.Start()
    End Sub

    Private Sub _move_Tick(sender As Object, e As EventArgs) Handles _TmrMove.Tick
        ' Read and snapshotted by the FPS tick.
        _frames_count += 1

        ' All balls move before any collision check. Each unordered pair is then tested once, so 4
        ' balls give 6 checks.
        For Each item In LBalls
            item.move()
        Next

        For i As Integer = 0 To LBalls.Count - 1
            For y As Integer = i + 1 To LBalls.Count - 1
                LBalls.Item(i).doCollide(LBalls(y))
            Next
        Next

    End Sub

    Private Sub _move_UpdateFPS(sender As Object, e As EventArgs) Handles _TmrFps.Tick
        Dim currentTime As DateTime = DateTime.Now
        ' For example, 150 frames over 3 seconds gives 50 fps. The first reading measures from
        ' when the control was created.
        Dim fps As Integer = CType((_frames_count - _last_frame) / currentTime.Subtract(_lastTime).TotalSeconds, Integer)
        txtFps.Text = fps.ToString + " fps"
        _last_frame = _frames_count
        _lastTime = currentTime
    End Sub

    Private Sub UserControl_MouseRightButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
    End Sub

    Private Sub PresentationGrid_SizeChanged(sender As Object, e As Windows.SizeChangedEventArgs) Handles PresentationGrid.SizeChanged
        ' Keeps the movement bounds in Model matched to the grid's size on every resize.
        Model.right = e.NewSize.Width
        Model.bottom = e.NewSize.Height
    End Sub

    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        Try
            ' If no collection is set, the error is swallowed and BallCount keeps its value.
            BallCount = _FrequencyItems.Count
        Catch ex As Exception
        End Try

        ' e is Nothing only when called from the FrequencyItems setter. In that case every current
        ' item is subscribed.
        If Not e Is Nothing Then
            If (Not e.OldItems Is Nothing) Then
                For Each item As FrequencySet In e.OldItems
                    RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If
            If (Not e.NewItems Is Nothing) Then
                For Each item As FrequencySet In e.NewItems
                    AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If
        ElseIf _FrequencyItems IsNot Nothing Then
            For Each item As FrequencySet In _FrequencyItems
                AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
            Next
        End If

    End Sub

    ''' <summary>
    ''' Any property change on any item recomputes colours and speeds for all balls.
    ''' </summary>
    Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        UpdateBalls()
    End Sub

End Class
