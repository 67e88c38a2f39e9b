' Hosts a frequency chart inside a horizontal scroll viewer, with a clipper, a hover tooltip and
' an estimated-time display. Setting FrequencyItems hands the list to ucChart1 and hooks a
' PropertyChanged handler on each item. Item, scroll and size changes all go through UpdateView, a
' 350 ms restartable timer, so a burst of changes produces one UpdateViewNow pass. That pass turns
' the scroll position into the frequency labels for the visible part of the chart. Clip-related
' changes start a worker that only sleeps, which delays the recount. Its completion shows a quick
' clip count and starts a 2 s timer that marks each item selected or not and stores the final
' count.
Imports System.Math
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports DSP___Solratix.TB.Math
Imports FrequencyInterfaceLibrary
Imports FrequencyInterfaceLibrary.Helper

Partial Public Class ucChartMain
    Inherits UserControl
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter below calls this. The name passed must match the property name exactly, or
    ''' bindings will not refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub


    ''' <summary>
    ''' DoWork only sleeps, so this worker acts as a delay. Callers start it only when it is idle,
    ''' so requests made while it runs are dropped. Its completion handler reads the current items
    ''' and clip percent, so those dropped requests are still covered.
    ''' </summary>
    Private WithEvents BwSelectClipItems As New ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Created the first time RandomActive is switched on and kept afterwards, so later toggles
    ''' reuse the same generator.
    ''' </summary>
    Private cRandomF As FrequencyInterfaceLibrary.RandomGen
    Private WithEvents TmrUpdateView As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Started each time the worker completes. Its tick does the final selection pass, 2000 ms
    ''' after the quick count.
    ''' </summary>
    Private WithEvents TmrUpdateClipSelection As Windows.Threading.DispatcherTimer
    Private WithEvents TmrHideTooltip As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Reset to 1 when the zoom blinker is clicked, and then copied into the ScaleY transform.
    ''' </summary>
    Private _mScaleY As Double = 1

    Public Event DrawAsBarEnableSet(ByVal value As Boolean)
    Public Event RedrawCompleted()
    Public Event ZoomRequest(ByVal IsUp As Boolean, ByVal Reset As Boolean)
    Public Event UserChangedValue(ByVal NewValue As Double)
    ''' <summary>
    ''' When the item count falls below this value, UpdateViewNow lowers it to that count and clears
    ''' the clipper's ManuallyValue.
    ''' </summary>
    Private _FrequencyCountForManuallyCv As Integer

    Private _TextBrush1 As New SolidColorBrush(Color.FromArgb(&HFF, 50, 50, 50))
    Public Property TextBrush1() As SolidColorBrush
        Get
            Return _TextBrush1
        End Get
        Set(ByVal value As SolidColorBrush)
            If _TextBrush1 Is value Then Return
            _TextBrush1 = value
            RaisePropertyChanged("TextBrush1")
        End Set
    End Property

    Private _PinItems As Boolean = False
    Public Property PinItems() As Boolean
        Get
            Return _PinItems
        End Get
        Set(ByVal value As Boolean)
            If _PinItems = value Then Return
            _PinItems = value
            ' Passed to the chart before the notification is raised. UpdateViewNow reads this flag
            ' to decide whether pinned items widen the label range.
            ucChart1.PinItems = _PinItems
            RaisePropertyChanged("PinItems")
        End Set
    End Property

    Private _AutoScale As Boolean = True
    Public Property AutoScale() As Boolean
        Get
            Return _AutoScale
        End Get
        Set(ByVal value As Boolean)
            If _AutoScale <> value Then
                _AutoScale = value
                RaisePropertyChanged("AutoScale")
            End If

            ' Runs even when the value did not change. This lets the Loaded handler apply the
            ' layout by assigning the property to itself.
            Try

                ' With auto-scale, horizontal scrolling is disabled and the chart stretches to the
                ' viewport. Without it, the chart keeps its own width at the left, and a scrollbar
                ' appears once it overflows.
                If _AutoScale Then
                    ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
                    ucChart1.ucLineChart.ForceInterpolation = True
                    ucChart1.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
                Else
                    ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                    ucChart1.ucLineChart.ForceInterpolation = False
                    ucChart1.HorizontalAlignment = Windows.HorizontalAlignment.Left
                End If

                ucChart1.AutoScale = _AutoScale
            Catch ex As Exception

            End Try

        End Set
    End Property

    Private _DetailedView As Boolean = True
    Public Property DetailedView() As Boolean
        Get
            Return _DetailedView
        End Get
        Set(ByVal value As Boolean)
            If _DetailedView = value Then Return
            _DetailedView = value
            RaisePropertyChanged("DetailedView")
        End Set
    End Property

    Private _ClipItemCount As Integer = 0
    Public Property ClipItemCount() As Integer
        Get
            Return _ClipItemCount
        End Get
        Set(ByVal value As Integer)
            If _ClipItemCount = value Then Return
            _ClipItemCount = value
            RaisePropertyChanged("ClipItemCount")
        End Set
    End Property


    ''' <summary>
    ''' -1 means no value; the tooltip hide timer sets it back to -1.
    ''' </summary>
    Private _ContactivityValuePercent As Double = -1
    Public Property ContactivityValuePercent() As Double
        Get
            Return _ContactivityValuePercent
        End Get
        Set(ByVal value As Double)
            If _ContactivityValuePercent <> value Then
                _ContactivityValuePercent = value
                RaisePropertyChanged("ContactivityValuePercent")
            End If
            ' Replays the storyboard on every assignment above -1, even an unchanged one, so each
            ' hover flashes it again. Stop comes before Begin so the animation restarts from its
            ' first frame.
            If _ContactivityValuePercent > -1 Then
                If FrequencyItems IsNot Nothing AndAlso FrequencyItems.Count > 0 Then
                    Dim sb As Storyboard = CvGrid.FindResource("StoryboardCv")
                    sb.Stop()
                    sb.Begin()
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' -1 while no tooltip is shown.
    ''' </summary>
    Private _MeasureValuePercent As Double = -1
    Public Property MeasureValuePercent() As Double
        Get
            Return _MeasureValuePercent
        End Get
        Set(ByVal value As Double)
            If _MeasureValuePercent = value Then Return
            _MeasureValuePercent = value
            RaisePropertyChanged("MeasureValuePercent")
        End Set
    End Property

    Private _FrequencyValue As Double = -1
    Public Property FrequencyValue() As Double
        Get
            Return _FrequencyValue
        End Get
        Set(ByVal value As Double)
            If _FrequencyValue = value Then Return
            _FrequencyValue = value
            RaisePropertyChanged("FrequencyValue")
        End Set
    End Property

    ''' <summary>
    ''' Zero, the default, makes RandomActive fall back to a fixed count of random frequencies
    ''' instead of a range.
    ''' </summary>
    Private _MinimumGraphFrequency As Double = 0
    Public Property MinimumGraphFrequency() As Double
        Get
            Return _MinimumGraphFrequency
        End Get
        Set(ByVal value As Double)
            If _MinimumGraphFrequency = value Then Return
            _MinimumGraphFrequency = value
            RaisePropertyChanged("MinimumGraphFrequency")
        End Set
    End Property

    ''' <summary>
    ''' Also passed to ucEstimatedTime1.Update as its middle argument in every redraw.
    ''' </summary>
    Private _MaximumGraphFrequency As Double = 0
    Public Property MaximumGraphFrequency() As Double
        Get
            Return _MaximumGraphFrequency
        End Get
        Set(ByVal value As Double)
            If _MaximumGraphFrequency = value Then Return
            _MaximumGraphFrequency = value
            RaisePropertyChanged("MaximumGraphFrequency")
        End Set
    End Property

    Private _RandomActive As Boolean = False
    Public Property RandomActive() As Boolean
        Get
            Return _RandomActive
        End Get
        Set(ByVal value As Boolean)
            If _RandomActive = value Then Return
            _RandomActive = value

            ' Switching on replaces the contents of the current list with a fresh random set,
            ' rather than assigning a new list.
            If _RandomActive = True Then
                If cRandomF Is Nothing Then
                    cRandomF = New RandomGen()
                End If

                Dim RanF As ObjectModel.ObservableCollection(Of FrequencySet)
                RanF = New ObjectModel.ObservableCollection(Of FrequencySet)

                ' A range is used only when min is positive and below max; otherwise 36 random
                ' frequencies are requested.
                If (MinimumGraphFrequency > 0 And MinimumGraphFrequency < MaximumGraphFrequency) Then
                    ' The span is halved until it is at most 500. Example: min 100, max 2100 gives
                    ' 2000, then 1000, then 500, where the loop stops.
                    Dim cnt As Integer = MaximumGraphFrequency - MinimumGraphFrequency
                    Do While cnt > 500
                        cnt = Floor(cnt / 2)
                    Loop

                    ' The step is the span divided by that count; in the example, 2000 / 500 = 4
                    ' before trimming.
                    Dim myDistance As Single = (MaximumGraphFrequency - MinimumGraphFrequency) / cnt
                    myDistance = myTrim(myDistance, 1000, 10000)
                    ' Rounds the step down to a multiple of 10; for example, 1234.5 becomes 1230.
                    myDistance = Floor(myDistance / 10) * 10


                    RanF = cRandomF.GetRandomFrequencies(MinimumGraphFrequency, MaximumGraphFrequency, myDistance)
                Else
                    RanF = cRandomF.GetRandomFrequencies(36)
                End If


                ' Goes through the property setter, so the new list is also handed to the chart
                ' and hooked.
                If FrequencyItems Is Nothing Then
                    FrequencyItems = New ObjectModel.ObservableCollection(Of FrequencySet)()
                End If

                ' Removed one by one, so every view sharing the list unhooks the old items.
                Do While FrequencyItems.Count > 0
                    FrequencyItems.RemoveAt(FrequencyItems.Count - 1)
                Loop

                ' Each Add raises CollectionChanged, which hooks the item and restarts the redraw
                ' timer. The debounce collapses these into one redraw.
                For Each item As FrequencyInterfaceLibrary.FrequencySet In RanF
                    FrequencyItems.Add(item)
                Next
            End If
            ' Run follows the flag in both directions. Switching off leaves the generated items in
            ' the list.
            If cRandomF IsNot Nothing Then
                cRandomF.Run = _RandomActive
            End If

            RaisePropertyChanged("RandomActive")
        End Set
    End Property

    Private _ClipperVisible As Boolean = False
    Public Property ClipperVisible() As Boolean
        Get
            Return _ClipperVisible
        End Get
        Set(ByVal value As Boolean)
            ' UpdateClipperVisible runs even when the value is unchanged, so a repeated assignment
            ' still triggers a recount.
            If _ClipperVisible <> value Then
                _ClipperVisible = value
                RaisePropertyChanged("ClipperVisible")
            End If
            UpdateClipperVisible()
        End Set
    End Property

    Private Sub UpdateClipperVisible()
        ' The visibility change is queued on the dispatcher rather than applied at once. The
        ' recount started next matters because a hidden clipper makes the selection pass mark
        ' every item selected.
        Dispatcher.BeginInvoke(Sub()
                                   If _ClipperVisible Then
                                       ucCliper1.Visibility = Windows.Visibility.Visible
                                   Else
                                       ucCliper1.Visibility = Windows.Visibility.Collapsed
                                   End If
                               End Sub)
        If BwSelectClipItems.IsBusy = False Then BwSelectClipItems.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' WithEvents moves the Handles hookup for CollectionChanged to whatever list this field holds,
    ''' so only the per-item handlers need manual management.
    ''' </summary>
    Private WithEvents _FrequencyItems As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet) = Nothing
    Public Property FrequencyItems() As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return _FrequencyItems
        End Get
        Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            ' The old items are unhooked first, so edits to them no longer redraw this control.
            If _FrequencyItems Is value Then Return
            If _FrequencyItems IsNot Nothing Then
                For Each item As FrequencySet In _FrequencyItems
                    RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If
            _FrequencyItems = value

            ucChart1.FrequencyItems = _FrequencyItems

            ' Passing Nothing takes the branch that hooks every item already in the new list.
            _FrequencyItems_CollectionChanged(Nothing, Nothing)

            UpdateView()
            ' Asks the host to reset the zoom for the new data.
            RaiseEvent ZoomRequest(True, True)
            RaisePropertyChanged("FrequencyItems")
        End Set
    End Property
    ''' <summary>
    ''' Incremental notifications unhook removed items and hook added ones. A Reset notification,
    ''' such as the one Clear raises, carries no OldItems, so nothing is unhooked in that case.
    ''' </summary>
    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        If e IsNot Nothing Then
            If e.OldItems IsNot Nothing Then
                For Each item As FrequencySet In e.OldItems
                    RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If
            If e.NewItems IsNot Nothing Then
                For Each item As FrequencySet In e.NewItems
                    AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If
        Else
            If _FrequencyItems IsNot Nothing Then
                For Each item As FrequencySet In _FrequencyItems
                    AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If

        End If


        UpdateView()
        If BwSelectClipItems.IsBusy = False Then BwSelectClipItems.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' A measure change can alter which items pass the clip, and a frequency change can alter the
    ''' label range. Other property names are ignored.
    ''' </summary>
    Private Sub Item_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "MeasureValuePercent" Then
            If BwSelectClipItems.IsBusy = False Then BwSelectClipItems.RunWorkerAsync()
        End If
        If e.PropertyName = "Frequency" Then
            UpdateView()
        End If
    End Sub
    ''' <summary>
    ''' Restarting the timer on every call means UpdateViewNow runs once, 350 ms after the last call
    ''' in a burst.
    ''' </summary>
    Public Sub UpdateView()
        TmrUpdateView.Stop()
        TmrUpdateView.Start()
    End Sub
    ''' <summary>
    ''' If FrequencyItems is Nothing, the first access throws into the outer Catch, and
    ''' RedrawCompleted is still raised.
    ''' </summary>
    Private Sub UpdateViewNow()
        Try
            If _FrequencyCountForManuallyCv > FrequencyItems.Count Then
                _FrequencyCountForManuallyCv = FrequencyItems.Count
                Dispatcher.BeginInvoke(Sub()
                                           ucCliper1.ManuallyValue = False
                                       End Sub)
            End If
            Dim intMinFrequency As Double
            Dim intMaxFrequency As Double
            Dim intFrequencyRange As Double
            Dim FreqPosition As Double
            Dim FreqAsFloat As Double
            Dim FreqAsFloatDigits As Double


            ' Expected to fill the min, max and range out-arguments for the current items.
            FrequencyHelper.GetFreqencyRange(FrequencyItems, intMinFrequency, intMaxFrequency, intFrequencyRange)


            ' The range is taken after pinned items widen min/max. The scroll mapping below
            ' therefore spans pinned and unpinned items.
            Try
                If PinItems AndAlso ucChart1.PinnedItems IsNot Nothing Then
                    Dim fmin, fmax, frange As Double
                    FrequencyHelper.GetFreqencyRange(ucChart1.PinnedItems, fmin, fmax, frange)
                    intMinFrequency = Math.Min(intMinFrequency, fmin)
                    intMaxFrequency = Math.Max(intMaxFrequency, fmax)
                End If
            Catch ex As Exception

            End Try
            ' Recomputed here because the pinned merge may have moved min or max.
            intFrequencyRange = intMaxFrequency - intMinFrequency


            ' Ch / Cw is the fraction of content scrolled past, and Vw / Cw is the fraction
            ' visible. Example: Cw 2000, Vw 500, Ch 1000, min 100, range 400 gives an offset of
            ' 200 and a visible span of 100, so the labels read 300Hz and 400Hz.
            Dim Cw As Double = ScrollViewer1.ExtentWidth
            Dim Vw As Double = ScrollViewer1.DesiredSize.Width
            Dim Ch As Double = ScrollViewer1.ContentHorizontalOffset
            FreqPosition = Ch / Cw * intFrequencyRange
            FreqAsFloatDigits = intFrequencyRange / Cw * Vw
            ' Before layout, Cw can be 0, which makes these NaN or infinite. Zeroing them makes
            ' both labels show the minimum frequency.
            If Double.IsNaN(FreqPosition) Then FreqPosition = 0
            If Double.IsInfinity(FreqPosition) Then FreqPosition = 0
            If Double.IsNaN(FreqAsFloatDigits) Then FreqAsFloatDigits = 0
            If Double.IsInfinity(FreqAsFloatDigits) Then FreqAsFloatDigits = 0


            ' Clamped after the offset is computed but before it is added, so a negative minimum
            ' starts the labels from 0.
            If intMinFrequency < 0 Then intMinFrequency = 0
            If intMaxFrequency < 0 Then intMaxFrequency = 0
            Dim xMinimum As Double = intMinFrequency + FreqPosition
            Dim xMinimumAdditionalText As String
            Dim xMaximumAdditionalText As String
            If 0 AndAlso Ch > 0 Then 'Sign "~" wegen Firmeninfo getestet aber meistens verwirrend, also nicht so toll, deshalb wieder raus
                xMinimumAdditionalText = RoundedToStringWith3Decimals(xMinimum).ToString("r")
                xMaximumAdditionalText = RoundedToStringWith3Decimals(Math.Min(intMaxFrequency, xMinimum + FreqAsFloatDigits)).ToString("r")
                txtFMin.Text = "~" + xMinimumAdditionalText + "Hz"
                txtFMax.Text = "~" + xMaximumAdditionalText + "Hz"
            Else
                xMinimumAdditionalText = RoundedToStringWith3Decimals(intMinFrequency + FreqPosition).ToString("r")
                ' The upper label is capped at the data maximum, so it cannot run past the last
                ' frequency when the view is wider than the remaining range.
                xMaximumAdditionalText = RoundedToStringWith3Decimals(Math.Min(intMaxFrequency, xMinimum + FreqAsFloatDigits)).ToString("r")
                txtFMin.Text = xMinimumAdditionalText + "Hz"
                txtFMax.Text = xMaximumAdditionalText + "Hz"
            End If

            ' Uses the clamped data minimum, the configured graph maximum and the clamped data
            ' maximum.
            ucEstimatedTime1.Update(intMinFrequency, MaximumGraphFrequency, intMaxFrequency)


        Catch ex As Exception

        End Try
        RaiseEvent RedrawCompleted()
    End Sub
    ''' <summary>
    ''' Returns a Double despite its name; callers format it with "r". A value within 0.001 of a
    ''' whole number snaps to it, so 99.9996 gives 100. Otherwise, a long decimal string from
    ''' GetDecimals leads to rounding at 3 places.
    ''' </summary>
    Private Function RoundedToStringWith3Decimals(ByVal value As Double) As Double
        Dim decis As Double = GetDecimals(value)
        Dim decistr As String = decis.ToString("r")

        If Math.Abs(value - Math.Round(value, 0)) < 0.001 Then
            value = Math.Round(value, 0)
        End If
        If decistr.Length > 3 Then
            value = Math.Round(value, 3)
        End If
        Return value
    End Function
    ''' <summary>
    ''' Only ClipPercent changes lead to a recount.
    ''' </summary>
    Private Sub ucCliper1_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles ucCliper1.PropertyChanged
        If e.PropertyName = "ClipPercent" Then
            If BwSelectClipItems.IsBusy = False Then BwSelectClipItems.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' The timers are assigned here, and WithEvents attaches their Tick handlers on assignment.
    ''' UpdateView calls Stop and Start on TmrUpdateView, so it must not run before this.
    ''' </summary>
    Public Sub New()


        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Hidden until StoryboardCv runs for a hovered item.
        CvGrid.Opacity = 0

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        ucChart1.RandomActive = False
        ' Starts the inner chart empty; it is later given this control's list through
        ' FrequencyItems.
        ucChart1.FrequencyItems.Clear()

        TmrUpdateView = New Windows.Threading.DispatcherTimer
        TmrUpdateView.Interval = TimeSpan.FromMilliseconds(350)

        TmrHideTooltip = New Windows.Threading.DispatcherTimer
        TmrHideTooltip.Interval = TimeSpan.FromMilliseconds(350)

        ToolTipGrid.Visibility = Windows.Visibility.Collapsed
        TmrUpdateClipSelection = New Windows.Threading.DispatcherTimer
        TmrUpdateClipSelection.Interval = TimeSpan.FromMilliseconds(2000)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after the delay. GetClipItems gives a quick count to show at once. The
    ''' 2 s timer started here then does the full selection pass, which overwrites ClipItemCount.
    ''' </summary>
    Private Sub BwSelectClipItems_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BwSelectClipItems.RunWorkerCompleted
        Dim NewClipItemCount As Integer = ucCliper.GetClipItems(FrequencyItems, ucCliper1.ClipPercent).Count


        Dim sb As Storyboard = ClipCountGrid.FindResource("StoryboardClipCount")
        sb.Stop()
        sb.Begin()

        TmrUpdateClipSelection.Stop()
        TmrUpdateClipSelection.Start()

        ClipItemCount = NewClipItemCount

    End Sub

    ''' <summary>
    ''' Sleeping on the worker thread keeps the UI responsive, while a burst of slider or item
    ''' changes becomes one recount.
    ''' </summary>
    Private Sub BwSelectClipItems_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BwSelectClipItems.DoWork
        System.Threading.Thread.Sleep(850)
    End Sub

    Private Sub LayoutRoot_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles LayoutRoot.MouseWheel

    End Sub

    Private Sub LayoutRoot_PreviewMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles LayoutRoot.PreviewMouseWheel

        ' One wheel notch is 120. The loop runs once per notch, and at least once, so a small
        ' scroll raises a single zoom in its own direction.
        Dim delta As Integer = CInt(e.Delta / 120)
        For i As Integer = 1 To Max(1, Abs(delta))
            RaiseEvent ZoomRequest(e.Delta > 0, False)
        Next

        ' The blink grid stays visible until ZoomBlinkStoryboard_Completed collapses it.
        Dim sb As Storyboard = ZoomBlinkerGrid.FindResource("ZoomBlinkStoryboard")
        sb.Stop()
        sb.Begin()
        ZoomBlinkerGrid.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub ZoomBlinkStoryboard_Completed(ByVal sender As Object, ByVal e As System.EventArgs)
        ZoomBlinkerGrid.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Clicking the blinker resets the vertical scale to 1.
    ''' </summary>
    Private Sub ZoomBlinkerGrid_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ZoomBlinkerGrid.MouseLeftButtonDown
        _mScaleY = 1
        ScaleY.ScaleY = _mScaleY
    End Sub

    Private Sub TopGridWithClipper_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles TopGridWithClipper.SizeChanged

        ' Uses the height of the whole control, not of the grid that raised the event.
        If Me.RenderSize.Height > 400 Then
            DetailedView = True
        Else
            DetailedView = False
        End If

    End Sub

    Private Sub ScrollViewer1_ScrollChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs) Handles ScrollViewer1.ScrollChanged
        UpdateView()
    End Sub

    ''' <summary>
    ''' Stopping first makes each tick a one-shot, until UpdateView starts the timer again.
    ''' </summary>
    Private Sub TmrUpdateView_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrUpdateView.Tick
        TmrUpdateView.Stop()
        UpdateViewNow()
    End Sub

    ''' <summary>
    ''' Reassigning AutoScale applies the scrollbar and alignment state once the template exists. In
    ''' the designer, random data is loaded so the chart is not empty.
    ''' </summary>
    Private Sub ucChartMain_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        AutoScale = AutoScale 'Update ScrollBar visibility
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then 'Only if the ucChartMain is placed in a window or UserControl in Visual Studio's DesignView
            RandomActive = True
        End If
    End Sub

    ''' <summary>
    ''' A non-null item cancels any pending hide, so moving between items keeps the tooltip open.
    ''' Nothing starts the 350 ms hide countdown.
    ''' </summary>
    Private Sub ucChart1_ChangeToolTipText(ByVal Item As FrequencyInterfaceLibrary.FrequencySet) Handles ucChart1.ChangeToolTipText
        If Item IsNot Nothing Then
            Dim CvValue As Double = -1
            ' Notes keys are optional. A missing contactivity value stays at -1, which keeps
            ' StoryboardCv from playing.
            If Item.Notes.ContainsKey("ContactivityValuePercent") Then
                CvValue = Item.Notes("ContactivityValuePercent")
            End If
            Dim additionalTooltipText As String = ""
            If Item.Notes.ContainsKey("Title") Then
                additionalTooltipText = Item.Notes("Title") & vbCrLf
            End If
            TmrHideTooltip.Stop()
            txtAdditionalTooltipInfo.Text = additionalTooltipText
            ToolTipGrid.Visibility = Windows.Visibility.Visible
            MeasureValuePercent = Item.MeasureValuePercent
            ContactivityValuePercent = CvValue
            FrequencyValue = Item.Frequency
        Else

            TmrHideTooltip.Start()
        End If
    End Sub

    Private Sub ShowTooltipStoryboard_Completed(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Resets the three shown values to -1, their no-selection value.
    ''' </summary>
    Private Sub TmrHideTooltip_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrHideTooltip.Tick
        TmrHideTooltip.Stop()
        ToolTipGrid.Visibility = Windows.Visibility.Collapsed
        MeasureValuePercent = -1
        ContactivityValuePercent = -1
        FrequencyValue = -1
    End Sub

    Private Sub ucChart1_DrawAsBarEnableSet(ByVal value As Boolean) Handles ucChart1.DrawAsBarEnableSet
        RaiseEvent DrawAsBarEnableSet(value)
    End Sub

    ''' <summary>
    ''' An item is selected when its measure exceeds the clip by more than 0.001. With a clip of 50,
    ''' 50.0005 is not selected but 50.002 is. The overrides apply in order and the last one wins. A
    ''' clip of 0 or a hidden clipper selects all items, but a clip of 99 or more deselects all,
    ''' even when the clipper is hidden.
    ''' </summary>
    Private Sub TmrUpdateClipSelection_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrUpdateClipSelection.Tick
        TmrUpdateClipSelection.Stop()

        Dim realItems As Integer = 0
        ' Collects the distinct frequencies of all items, selected or not. For example, 10 items
        ' with 8 distinct frequencies, all selected, give 8 and 10, so the frequency-difference
        ' grid shows "8".
        Dim dblDic As New Dictionary(Of Double, Object)
        If FrequencyItems IsNot Nothing Then

            For Each item As FrequencySet In FrequencyItems
                Dim IsSelected As Boolean = item.MeasureValuePercent > ucCliper1.ClipPercent + 0.001

                If ucCliper1.ClipPercent = 0 Then IsSelected = True
                If ClipperVisible = False Then IsSelected = True
                If ucCliper1.ClipPercent >= 99 Then IsSelected = False

                item.IsSelected = IsSelected
                If item.IsSelected Then realItems += 1

                If Not dblDic.ContainsKey(item.Frequency) Then
                    dblDic.Add(item.Frequency, Nothing)
                End If

            Next
        End If

        If Not dblDic.Count = realItems Then
            txtDiffFrequ.Text = dblDic.Count.ToString("0")
            FreqDiffGrid.Visibility = Windows.Visibility.Visible
        Else
            FreqDiffGrid.Visibility = Windows.Visibility.Collapsed
        End If


        ' Replaces the quick count set when the worker completed.
        ClipItemCount = realItems


    End Sub

    Private Sub ucChartMain_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        UpdateView()
    End Sub

    ''' <summary>
    ''' Forwards the clipper's value; exceptions thrown by subscribers are caught here.
    ''' </summary>
    Private Sub ucCliper1_UserChangedValue(ByVal sender As System.Object, ByVal NewValue As Double) Handles ucCliper1.UserChangedValue
        Try


            RaiseEvent UserChangedValue(NewValue)
        Catch ex As Exception

        End Try
    End Sub
End Class
