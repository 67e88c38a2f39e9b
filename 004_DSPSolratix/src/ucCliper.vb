' A WPF control lets the user set a clip level from 0 to 100 percent by dragging a splitter, and
' offers a shared filter that keeps frequency sets above a clip value. Setting ClipPercent resizes
' row Rw2 from the layout height. A user drag resizes RBottom instead, and a debounce timer reads
' that height back into ClipPercent while _UserChangeActive is set, so the setter raises
' UserChangedValue rather than rewriting the row. Active plays storyboard St1A or St1B; EditMode
' drives Active and is entered by a quick double press, then left on Enter, Escape or the detach
' timer.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports TB.ComThings
Imports DSP___Solratix.TB.Math.modMath

Public Class ucCliper : Implements INotifyPropertyChanged
    ''' <summary>
    ''' Time of the previous left press on the button, compared with the next press to detect a
    ''' double press.
    ''' </summary>
    Private _LastDown As Date = Date.Now

    ''' <summary>
    ''' True only while TmrMouseMove_Tick writes the percentage read back from the layout, so that
    ''' UpdateClipPercentInGui reports the value instead of resizing the row again.
    ''' </summary>
    Private _UserChangeActive As Boolean
    ''' <summary>
    ''' Vertical space excluded from the usable height; it is reset to the negated top margin on
    ''' each layout update.
    ''' </summary>
    Private _Marg As Double = 35
    Private WithEvents TmrDetachFocus As DispatcherTimer
    Private WithEvents TmrMouseMove As DispatcherTimer
    Private WithEvents TmrMouseMove2 As DispatcherTimer
    Public Event UserChangedValue(sender As Object, NewValue As Double)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#Region "Porperties"

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


    Private _ManuallyValue As Boolean = True
    Public Property ManuallyValue As Boolean
        Get
            Return _ManuallyValue
        End Get
        Set(ByVal value As Boolean)
            If Not _ManuallyValue = value Then
                _ManuallyValue = value

                RaisePropertyChanged("ManuallyValue")
            End If

        End Set
    End Property


    Private _EditMode As Boolean = False
    Public Property EditMode As Boolean
        Get
            Return _EditMode
        End Get
        Set(ByVal value As Boolean)
            If Not _EditMode = value Then
                _EditMode = value
                ' Active follows EditMode in both directions, so leaving edit mode also plays the
                ' inactive storyboard.
                If _EditMode Then
                    Active = True
                Else
                    Active = False
                End If


                RaisePropertyChanged("EditMode")
            End If
        End Set
    End Property


    Private _ClipPercent As Double = 50
    Public Property ClipPercent As Double
        Get
            Return _ClipPercent
        End Get
        Set(ByVal value As Double)
            ' Values outside 0 to 100 are clamped before the change check, so setting 150 twice
            ' raises only one notification.
            value = myTrim(value, 0, 100)

            If Not _ClipPercent = value Then
                _ClipPercent = value
                UpdateClipPercentInGui()

                RaisePropertyChanged("ClipPercent")
            End If


        End Set
    End Property

    Private _Active As Boolean = False
    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            If Not _Active = value Then
                _Active = value

                Dim St As Media.Animation.Storyboard = Nothing
                If _Active Then
                    St = RBottom.FindResource("St1A")
                Else
                    St = RBottom.FindResource("St1B")
                End If
                ' Stopping before beginning restarts the chosen storyboard from its start.
                St.Stop()
                St.Begin()

                RaisePropertyChanged("Active")
            End If
        End Set
    End Property

    Private _Running As Boolean = False
    Public Property Running As Boolean
        Get
            Return _Running
        End Get
        Set(ByVal value As Boolean)
            If Not _Running = value Then
                _Running = value

                RaisePropertyChanged("Running")
            End If
        End Set
    End Property

#End Region

    Private Sub btnOnOff_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' Two presses less than 500 ms apart toggle edit mode; _LastDown is updated on every
        ' press, so a third quick press toggles again.
        If Date.Now.Subtract(_LastDown).TotalMilliseconds < 500 Then
            EditMode = Not EditMode
        End If
        _LastDown = Date.Now
    End Sub

    Private Sub ucCliper_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Active = False
    End Sub


    Private Sub btnOnOff_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        Active = True
    End Sub

    Private Sub GridSplitterMain_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        Active = False
    End Sub

    Private Sub GridSplitterMain_DragDelta(sender As Object, e As Primitives.DragDeltaEventArgs) Handles GridSplitterMain.DragDelta
        Active = True
        ManuallyValue = True

    End Sub

    Public Sub New()
        InitializeComponent()

        ' RBottom starts horizontally scaled to zero.
        ScaleRBottom.ScaleX = 0

        TmrDetachFocus = New DispatcherTimer
        ' Edit mode ends 160 seconds after the last key press in the text box, since each key
        ' press restarts this timer.
        TmrDetachFocus.Interval = TimeSpan.FromSeconds(160)

        TmrMouseMove = New DispatcherTimer
        TmrMouseMove.Interval = TimeSpan.FromMilliseconds(360)

        TmrMouseMove2 = New DispatcherTimer
        TmrMouseMove2.Interval = TimeSpan.FromMilliseconds(160)

    End Sub

    Private Sub ucCliper_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        TmrMouseMove2.Start()
    End Sub

    Private Sub UpdateClipPercentInGui()
        If _UserChangeActive = False Then
            ' Before the first layout the height is zero and nothing is sized; a later SizeChanged
            ' reapplies the value through TmrMouseMove2.
            If LayoutRoot.RenderSize.Height > 0 Then
                _Marg = -Me.Margin.Top
                ' Example: height 435 with top margin -35 gives _Marg 35, and 50 percent gives a
                ' row of (435 - 35) / 100 * 50 = 200 pixels.
                Rw2.Height = New GridLength((LayoutRoot.RenderSize.Height - _Marg) / 100 * _ClipPercent, GridUnitType.Pixel)
                Rw2.MaxHeight = (LayoutRoot.RenderSize.Height - _Marg) / 100 * 100
            End If
        Else
            RaiseEvent UserChangedValue(Me, ClipPercent)
        End If
    End Sub

    Private Sub RBottom_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles RBottom.SizeChanged
        ' Restarting on every resize makes the read-back run once, 360 ms after the last size
        ' change of a drag.
        TmrMouseMove.Stop()
        TmrMouseMove.Start()
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As Input.KeyEventArgs)
        Active = True
        TmrDetachFocus.Stop()
        TmrDetachFocus.Start()
        ' Enter and Escape both leave edit mode and move focus back to the layout root.
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Escape Then
            EditMode = False
            e.Handled = True
            Try
                LayoutRoot.Focus()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub TmrDetachFocus_Tick(sender As Object, e As EventArgs) Handles TmrDetachFocus.Tick
        TmrDetachFocus.Stop()
        EditMode = False
    End Sub

    Private Sub St1B_Completed(sender As Object, e As EventArgs)

    End Sub

    Private Sub St1A_Completed(sender As Object, e As EventArgs)

    End Sub

    Private Sub TmrMouseMove_Tick(sender As Object, e As EventArgs) Handles TmrMouseMove.Tick
        TmrMouseMove.Stop()
        _UserChangeActive = True

        Try
            ' Inverse of UpdateClipPercentInGui: with 400 usable pixels, an RBottom height of 100
            ' gives 25 percent.
            Dim Perc As Double = RBottom.RenderSize.Height / (LayoutRoot.RenderSize.Height - _Marg) * 100
            ClipPercent = Perc
        Catch ex As Exception
            ex = ex
        End Try

        _UserChangeActive = False
    End Sub

    Private Sub TmrMouseMove2_Tick(sender As Object, e As EventArgs) Handles TmrMouseMove2.Tick
        TmrMouseMove2.Stop()
        UpdateClipPercentInGui()
    End Sub

    ''' <summary>
    ''' Returns a new collection of the sets whose MeasureValuePercent exceeds ClipValue; a null
    ''' input or a failure during filtering gives an empty result.
    ''' </summary>
    Public Shared Function GetClipItems(Frequencies As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet), ClipValue As Double) As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Dim Result As New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Try
            If Frequencies IsNot Nothing Then
                Dim i As Integer = 0
                ' The small offset makes the test strict by a margin: with ClipValue 50, a set at
                ' 50.0005 is dropped and one at 50.002 is kept.
                ClipValue += 0.001
                Try
                    For Each it1 In Frequencies.Where(Function(it) it.MeasureValuePercent > ClipValue).ToList
                        Result.Add(it1)
                    Next


                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        Return Result
    End Function

End Class
