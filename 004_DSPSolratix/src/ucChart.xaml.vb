' Displays a collection of FrequencySet measurements either as a grid of ucChartBar columns or,
' when bars would be too narrow or too many, through the embedded ucLineChart, with an optional
' pinned snapshot drawn in ucLineChartPinned behind a dimmed live chart. Range, color and mode
' setters, collection changes and item property changes all call UpdateGraph. UpdateGraph starts a
' BackgroundWorker that only sleeps 550 ms, and its completion runs UpdateGraphNow on the
' dispatcher, so a burst of changes collapses into one redraw from the latest state.
' UpdateGraphNow recomputes the frequency range, picks bar or line mode, and places each item by
' its frequency. Bar hover, line-chart hover and SetSingleSelection all go through SetToolTip,
' which sets SelectedFrequencySet and raises ChangeToolTipText.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports FrequencyInterfaceLibrary
Imports FrequencyInterfaceLibrary.Helper
Imports MAIN___Interface
Imports DSP___Solratix.TB.Math.modMath

Public Class ucChart
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter below calls this only after its backing field has actually changed.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Dim WithEvents TmrUpdateMouse As New DispatcherTimer
    Dim cRandomF As RandomGen
    Dim dtTmrUpdateStart As New Stopwatch
    ''' <summary>
    ''' Created on first use by UpdateGraph; its DoWork only waits, and its completion triggers the
    ''' real redraw.
    ''' </summary>
    Dim WithEvents BwUpdate As BackgroundWorker


#Region "Selected"
    Public Event ChangeToolTipText(ByVal sender As FrequencySet)
    ''' <summary>
    ''' Raised by UpdateGraphNow on every redraw with the computed bar eligibility.
    ''' </summary>
    Public Event DrawAsBarEnableSet(ByVal value As Boolean)
    Private _ChartAsBar As Boolean = True
    ''' <summary>
    ''' This is a preference only; UpdateGraphNow still falls back to the line chart when bars would
    ''' be too narrow or too many.
    ''' </summary>
    Property ChartAsBar As Boolean
        Get
            Return _ChartAsBar
        End Get
        Set(value As Boolean)
            If _ChartAsBar <> value Then
                _ChartAsBar = value
                UpdateGraph()
                RaisePropertyChanged(NameOf(ChartAsBar))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Snapshot built through Clone when PinItems is switched on; it is read by ucLineChartPinned,
    ''' by the range merge in UpdateGraphNow and by ItemCount.
    ''' </summary>
    Public PinnedItems As New ObservableCollection(Of FrequencySet)
    Private _PinItems As Boolean = False
    Property PinItems As Boolean
        Get
            Return _PinItems
        End Get
        Set(value As Boolean)
            If _PinItems <> value Then
                _PinItems = value
                ' If FrequencyItems is Nothing, the flag is still stored as True, but the Else
                ' branch runs and the view stays unpinned.
                If _PinItems AndAlso FrequencyItems IsNot Nothing Then
                    ' An exception anywhere in the snapshot is swallowed, so the pinned view may
                    ' be left partly set up.
                    Try
                        LineChartGridPinned.Visibility = Windows.Visibility.Visible
                        ChildGrid.Opacity = 0.5
                        ucLineChart.Opacity = 0.5
                        PinnedItems.Clear()
                        For Each s In FrequencyItems
                            Dim iSet As FrequencySet = s.Clone
                            ' Flags are reset so the snapshot draws as plain visible items,
                            ' whatever the live item's selection or running state.
                            iSet.IsSelected = False : iSet.IsRunning = False : iSet.IsVisible = True
                            PinnedItems.Add(iSet)
                        Next

                        Dim Min As Double, Max As Double, Interval As Double
                        ' GetFreqencyRange fills Min, Max and Interval by reference; only Min and
                        ' Max are used here.
                        GetFreqencyRange(PinnedItems, Min, Max, Interval)
                        ucLineChartPinned.Minimum = Min : ucLineChartPinned.Maximum = Max

                        LineChartGridPinned.Visibility = Windows.Visibility.Visible

                        ' Assigning Nothing first makes the second assignment a change of value,
                        ' even when PinnedItems is the same collection object as after an earlier
                        ' pin.
                        ucLineChartPinned.FrequencyItems = Nothing : ucLineChartPinned.FrequencyItems = PinnedItems

                    Catch ex As Exception

                    End Try
                Else
                    ' Switching off only hides the pinned chart and restores opacity; PinnedItems
                    ' keeps its contents but is ignored while PinItems is False.
                    LineChartGridPinned.Visibility = Windows.Visibility.Hidden
                    ChildGrid.Opacity = 1
                    ucLineChart.Opacity = 1
                End If
                ' No redraw is requested here, so the merged range and ItemCount take effect at
                ' the next UpdateGraph.
                RaisePropertyChanged(NameOf(PinItems))
            End If
        End Set
    End Property
    Private _SelectedFrequencySet As FrequencySet = Nothing
    Property SelectedFrequencySet As FrequencySet
        Get
            Return _SelectedFrequencySet
        End Get
        Set(value As FrequencySet)
            If _SelectedFrequencySet <> value Then
                _SelectedFrequencySet = value
                RaisePropertyChanged(NameOf(SelectedFrequencySet))
            End If
        End Set
    End Property

    Private _AutoScale As Boolean = True
    Property AutoScale As Boolean
        Get
            Return _AutoScale
        End Get
        Set(value As Boolean)
            If _AutoScale <> value Then
                _AutoScale = value
                UpdateGraph()
                RaisePropertyChanged(NameOf(AutoScale))
            End If
        End Set
    End Property

    Private _RandomActive As Boolean = False
    Property RandomActive As Boolean
        Get
            Return _RandomActive
        End Get
        Set(value As Boolean)
            If _RandomActive <> value Then
                _RandomActive = value
                ' The generator is created only on first activation; later toggles only set its
                ' Run flag and leave FrequencyItems alone.
                If _RandomActive And cRandomF Is Nothing Then
                    cRandomF = New RandomGen
                    Dim L As New ObservableCollection(Of FrequencySet)
                    ' With a positive, increasing range, the random set spans it in 24 steps
                    ' (Minimum 100 and Maximum 340 give an interval of 10); otherwise the count
                    ' overload is asked for 24 items.
                    If Minimum > 0 And Minimum < Maximum Then
                        L = cRandomF.GetRandomFrequencies(Minimum, Maximum, (Maximum - Minimum) / 24)
                    Else
                        L = cRandomF.GetRandomFrequencies(24)
                    End If
                    If FrequencyItems Is Nothing Then FrequencyItems = New ObservableCollection(Of FrequencySet)
                    ' Contents are replaced in place, so the collection handler hooks each new
                    ' item as it is added.
                    FrequencyItems.Clear()
                    For Each s As FrequencySet In L
                        FrequencyItems.Add(s)
                    Next
                End If
                If cRandomF IsNot Nothing Then cRandomF.Run = _RandomActive
                RaisePropertyChanged(NameOf(RandomActive))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Items currently carrying the Item_PropertyChanged handler, tracked separately because a
    ''' Reset from Clear does not report the removed items.
    ''' </summary>
    Private _HookedItems As New List(Of FrequencySet)
    ''' <summary>
    ''' Declared WithEvents, so replacing the collection moves the CollectionChanged subscription to
    ''' the new object.
    ''' </summary>
    WithEvents _FrequencyItems As New ObservableCollection(Of FrequencySet)
    Property FrequencyItems As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItems
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItems IsNot value Then
                ' Handlers come off the old items before the swap; calling the change handler with
                ' Nothing then hooks every item of the new collection.
                DetachHookedItems()
                _FrequencyItems = value
                _FrequencyItems_CollectionChanged(Nothing, Nothing)
                UpdateGraph()
                RaisePropertyChanged(NameOf(FrequencyItems))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps the collection's items hooked for property changes; a Nothing argument signals a full
    ''' rehook after the collection was replaced.
    ''' </summary>
    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        If e IsNot Nothing Then
            ' Clear raises Reset without OldItems, so the tracked list is the only way to unhook
            ' the cleared items.
            If e.Action = Specialized.NotifyCollectionChangedAction.Reset Then DetachHookedItems()
            If e.OldItems IsNot Nothing Then
                For Each item As FrequencySet In e.OldItems
                    RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                    _HookedItems.Remove(item)
                Next
            End If
            If e.NewItems IsNot Nothing Then
                For Each item As FrequencySet In e.NewItems
                    AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                    _HookedItems.Add(item)
                Next
            End If
        Else
            If _FrequencyItems IsNot Nothing Then
                For Each item As FrequencySet In _FrequencyItems
                    AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                    _HookedItems.Add(item)
                Next
            End If
        End If
        UpdateGraph()
    End Sub

    Private Sub DetachHookedItems()
        For Each item As FrequencySet In _HookedItems
            RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
        Next
        _HookedItems.Clear()
    End Sub

    ''' <summary>
    ''' A change to any property of any item, such as its measured value, schedules a redraw.
    ''' </summary>
    Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        UpdateGraph()
    End Sub
#End Region

    Private _ColorTop As Windows.Media.Color = Windows.Media.Colors.Blue
    Property ColorTop As Windows.Media.Color
        Get
            Return _ColorTop
        End Get
        Set(value As Windows.Media.Color)
            If _ColorTop <> value Then
                _ColorTop = value
                UpdateGraph()
                RaisePropertyChanged(NameOf(ColorTop))
            End If
        End Set
    End Property


    Private _ColorBottom As Windows.Media.Color = Windows.Media.Colors.Blue
    Property ColorBottom As Windows.Media.Color
        Get
            Return _ColorBottom
        End Get
        Set(value As Windows.Media.Color)
            If _ColorBottom <> value Then
                _ColorBottom = value
                UpdateGraph()
                RaisePropertyChanged(NameOf(ColorBottom))
            End If
        End Set
    End Property

    Private _Minimum As Double = 0
    Property Minimum As Double
        Get
            Return _Minimum
        End Get
        Set(value As Double)
            ' The value passes through myTrim with bounds 0 and 99000000 before the comparison, so
            ' the trimmed value is what gets stored.
            value = myTrim(value, 0, 99000000)
            If _Minimum <> value Then
                _Minimum = value
                UpdateGraph()
                RaisePropertyChanged(NameOf(Minimum))
            End If
        End Set
    End Property
    Private _Maximum As Double = 100
    Property Maximum As Double
        Get
            Return _Maximum
        End Get
        Set(value As Double)
            value = myTrim(value, 0, 99000000)
            If _Maximum <> value Then
                _Maximum = value
                UpdateGraph()
                RaisePropertyChanged(NameOf(Maximum))
            End If
        End Set
    End Property
    Private _Interval As Double = 1
    Property Interval As Double
        Get
            Return _Interval
        End Get
        Set(value As Double)
            ' Unlike Minimum and Maximum, the interval is not trimmed; ItemCount ignores it when
            ' it is zero or negative.
            If _Interval <> value Then
                _Interval = value
                UpdateGraph()
                RaisePropertyChanged(NameOf(Interval))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Time of the last keyboard step; starting a day in the past leaves the two-second guard in
    ''' SetToolTip open from the start.
    ''' </summary>
    Dim _KeyWasPressed As Date = Date.Now.Subtract(TimeSpan.FromDays(1))


    ''' <summary>
    ''' Requests are coalesced: while the worker is busy, further calls are ignored, and the redraw
    ''' after its 550 ms wait reads whatever state exists at that moment.
    ''' </summary>
    Private Sub UpdateGraph()
        If BwUpdate Is Nothing Then BwUpdate = New BackgroundWorker
        If Not BwUpdate.IsBusy Then
            dtTmrUpdateStart.Restart()
            BwUpdate.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Number of bar slots, recomputed on each read. It is 1 when both ends are positive, otherwise
    ''' (Maximum - Minimum) / Interval + 1 (100 to 200 in steps of 10 gives 11). With more than
    ''' three pinned items, the pinned chart's width divided by the spacing of pinned items 1 and 2
    ''' can raise it (1000 / 50 gives 20).
    ''' </summary>
    Private ReadOnly Property ItemCount As Integer
        Get
            Dim Count As Integer = 0
            If Minimum > 0 And Maximum > 0 Then Count = 1
            If Interval > 0 Then If Maximum > Minimum Then Count = (Maximum - Minimum) / Interval + 1
            If PinItems = True Then
                If PinnedItems.Count > 3 Then
                    Dim W As Double = ucLineChartPinned.Maximum - ucLineChartPinned.Minimum
                    Dim H As Double = PinnedItems(2).Frequency - PinnedItems(1).Frequency
                    Dim I As Double = W / H
                    If I > Count Then Count = CInt(I)
                End If
            End If
            Return Count
        End Get
    End Property

    ''' <summary>
    ''' Runs on the UI thread after the delay. It derives the range from the items, merged with any
    ''' pinned range, chooses bar or line mode, then either lays out and fills the bar grid or hands
    ''' everything to ucLineChart.
    ''' </summary>
    Private Sub UpdateGraphNow()

        Dim ChildItemCount As Integer = 0
        ' Handlers are removed here and added back after filling, so bars kept from the previous
        ' pass end up with one subscription each.
        AddRemoveHandlers(False)
        Dim Width As Double = 10
        If FrequencyItems IsNot Nothing Then
            Dim Min As Double, Max As Double, Interval As Double
            GetFreqencyRange(FrequencyItems, Min, Max, Interval)
            Try
                If PinItems = True Then
                    If PinnedItems IsNot Nothing Then
                        Dim Min2 As Double, Max2 As Double, Interval2 As Double
                        GetFreqencyRange(PinnedItems, Min2, Max2, Interval2)

                        If Min <> Min2 Or Max <> Max2 Then

                        End If
                        ' The shown range covers both sets, so live 100–200 and pinned 50–180 give
                        ' 50–200.
                        Min = Math.Min(Min, Min2)
                        Max = Math.Max(Max, Max2)

                    End If
                End If
            Catch ex As Exception

            End Try
            ' These go through the property setters, so a changed value is trimmed and UpdateGraph
            ' is called again.
            Minimum = Min : Maximum = Max : Me.Interval = Interval
            If PinItems = True AndAlso PinnedItems.Count > 2 Then

            End If
            ' Auto scale fits ItemCount slots into the rendered width and lets the control size
            ' itself; otherwise each item gets 14 units and the control widens with the item
            ' count.
            If AutoScale = True AndAlso Me IsNot Nothing AndAlso Me.RenderSize.Width > 10 Then
                Width = Me.RenderSize.Width / ItemCount
                Me.Width = Double.NaN
            Else
                Width = 14
                Me.Width = FrequencyItems.Count * Width
            End If
        End If
        ' Bars need more than 5 units each, at most 60 items and at most 500 slots; for example,
        ' 600 units over 200 slots gives 3 units, which forces the line chart.
        Dim DrawAsBar As Boolean = True
        If Width <= 5 Then DrawAsBar = False
        If FrequencyItems IsNot Nothing AndAlso FrequencyItems.Count > 60 Then DrawAsBar = False
        If ItemCount > 500 Then DrawAsBar = False
        ' Raised before ChartAsBar is applied, so it reports whether bars are possible rather than
        ' whether they are shown.
        RaiseEvent DrawAsBarEnableSet(DrawAsBar)
        If ChartAsBar = False Then DrawAsBar = False
        If DrawAsBar = True Then
            ucLineChart.FrequencyItems = Nothing
            LineChartGrid.Visibility = Windows.Visibility.Hidden
            ChildGrid.Visibility = Windows.Visibility.Visible

            ' The grid is first trimmed to ItemCount children and one column per child, then filled up. Each
            ' new bar's column is the child count before it is added, which keeps bar i in column
            ' i.
            Do
                If ChildGrid.Children.Count <= ItemCount Then Exit Do
                ChildGrid.Children.RemoveAt(ChildGrid.Children.Count - 1)
            Loop
            Do
                If ChildGrid.ColumnDefinitions.Count <= ChildGrid.Children.Count Then Exit Do
                ChildGrid.ColumnDefinitions.RemoveAt(ChildGrid.ColumnDefinitions.Count - 1)
            Loop
            Do
                If ChildGrid.Children.Count >= ItemCount Then Exit Do
                Dim cd As New Windows.Controls.ColumnDefinition With {.Width = New Windows.GridLength(1, Windows.GridUnitType.Star)}
                ChildGrid.ColumnDefinitions.Add(cd)
                Dim b As New ucChartBar
                b.ColorTop = ColorTop
                b.ColorBottom = ColorBottom
                Grid.SetColumn(b, ChildGrid.Children.Count)
                ChildGrid.Children.Add(b)
            Loop

            ' ChildItemCount starts at 0 and is passed by reference as the animation delay, so
            ' each bar whose value changes starts 10 ms after the previous one.
            If FrequencyItems IsNot Nothing Then
                For Each s As FrequencySet In FrequencyItems
                    SetItem(s.Frequency, s.MeasureValuePercent, ChildItemCount, s)
                Next
            End If
            AddRemoveHandlers(True)
        Else
            ' Line mode discards all bars, so returning to bars rebuilds them from scratch.
            If ChildGrid.Children.Count > 0 Then ChildGrid.Children.Clear()
            LineChartGrid.Visibility = Windows.Visibility.Visible
            ChildGrid.Visibility = Windows.Visibility.Hidden

            ucLineChart.ColorTop = Windows.Media.Color.FromArgb(ColorTop.A, ColorTop.R, ColorTop.G, ColorTop.B)
            ucLineChart.ColorBottom = Windows.Media.Color.FromArgb(ColorBottom.A, ColorBottom.R, ColorBottom.G, ColorBottom.B)
            ucLineChart.Minimum = Minimum
            ucLineChart.Maximum = Maximum
            ucLineChart.FrequencyItems = FrequencyItems
        End If

    End Sub
    ''' <summary>
    ''' Every child is treated as a ucChartBar, so ChildGrid must hold nothing else.
    ''' </summary>
    Private Sub AddRemoveHandlers(DoAdd As Boolean)
        For Each obj As ucChartBar In ChildGrid.Children
            Dim b As ucChartBar = obj
            If DoAdd Then
                AddHandler b.MouseEnter, AddressOf ucBar_MouseEnter
                AddHandler b.MouseLeave, AddressOf ucBar_MouseLeave
            Else
                RemoveHandler b.MouseEnter, AddressOf ucBar_MouseEnter
                RemoveHandler b.MouseLeave, AddressOf ucBar_MouseLeave
            End If
        Next
    End Sub

    ''' <summary>
    ''' Steps the selection one item left or right in FrequencyItems order. With nothing selected,
    ''' IndexOf gives -1, so a right step selects item 0 and a left step does nothing. Failures,
    ''' such as a missing collection, are swallowed.
    ''' </summary>
    Sub SetSingleSelection(ByVal MoveRight As Boolean)
        Try
            Dim Index As Integer = FrequencyItems.IndexOf(Me.SelectedFrequencySet)
            If MoveRight = True Then Index += 1 Else Index -= 1
            If Index >= 0 And Index <= FrequencyItems.Count - 1 Then
                Dim I As FrequencySet = FrequencyItems(Index)
                If I IsNot Nothing Then
                    ' X comes from the line chart's scale through FrequencyToX.
                    Dim Pt As New Point(FrequencyToX(I.Frequency), 0)

                    ' The guard time is moved back so that this call passes, then set to now,
                    ' which holds off mouse-driven tooltips for two seconds after the step.
                    _KeyWasPressed = Date.Now.Subtract(TimeSpan.FromDays(1))
                    SetToolTip(I, Pt, Pt)
                    _KeyWasPressed = Date.Now
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Anchors the tooltip at the bar's left edge in ChildGrid coordinates, with Y at the top of
    ''' the filled part; height 200 at 75 percent gives 50.
    ''' </summary>
    Private Sub ucBar_MouseEnter(sender As Object, e As MouseEventArgs)
        Dim ucBar = DirectCast(sender, ucChartBar)
        Dim Pt As Point = ucBar.TranslatePoint(New Point(1, 0), ChildGrid)
        Pt.Y = ucBar.RenderSize.Height / 100 * (100 - ucBar.ValuePercent)
        Dim Pt2 As Point = New Point(Pt.X + ucBar.ActualWidth, Pt.Y)
        SetToolTip(ucBar.FrequencySet, Pt, Pt2)
    End Sub

    ''' <summary>
    ''' Does nothing within two seconds of a keyboard step, so the mouse cannot override a step at
    ''' once. The left margin comes from Position.X, also when the tooltip is hidden.
    ''' </summary>
    Private Sub SetToolTip(ByVal Item As FrequencySet, ByVal Position As Point, ByVal Position2 As Point)
        If Date.Now.Subtract(_KeyWasPressed).TotalSeconds < 2 Then Exit Sub
        If Item IsNot Nothing Then
            SelectedFrequencySet = Item
            RaiseEvent ChangeToolTipText(Item)
            ToolTipPosition3.Visibility = Windows.Visibility.Visible
            ToolTipPosition3.Opacity = 0.9

        Else
            RaiseEvent ChangeToolTipText(Nothing)
            ToolTipPosition3.Visibility = Windows.Visibility.Hidden
        End If
        ToolTipPosition3.Margin = New Thickness(Position.X, 0, 0, 0)

    End Sub
    ''' <summary>
    ''' Leaving a bar clears the selection and hides the tooltip without checking the keyboard
    ''' guard.
    ''' </summary>
    Private Sub ucBar_MouseLeave(sender As Object, e As MouseEventArgs)
        Dim ucBar = DirectCast(sender, ucChartBar)
        SelectedFrequencySet = Nothing
        RaiseEvent ChangeToolTipText(Nothing)
        ToolTipPosition3.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Maps a frequency linearly to an Integer slot index; 150 in 100–200 with 11 slots gives 10 /
    ''' 100 * 50 = 5. An index outside the grid throws and is swallowed, so that item is not drawn.
    ''' Only a changed value restarts the bar's animation, delayed by DelayMs, which then grows by
    ''' 10.
    ''' </summary>
    Sub SetItem(ByVal Position As Double, ByVal ValuePercent As Double, ByRef DelayMs As Integer, FrequencySetItem As FrequencySet)
        Dim CurrentPosition As Integer = 0
        Try
            If Maximum > Minimum AndAlso ItemCount > 0 Then
                CurrentPosition = ((ItemCount - 1) / (Maximum - Minimum)) * (Position - Minimum)
            End If
            Dim ItemAt As ucChartBar = ChildGrid.Children(CurrentPosition - 0)
            ItemAt.FrequencySet = FrequencySetItem
            If ItemAt.ValuePercent <> ValuePercent Then
                If ItemAt.Storyboard1 IsNot Nothing Then ItemAt.Storyboard1.BeginTime = TimeSpan.FromMilliseconds(DelayMs)
                ItemAt.ValuePercent = ValuePercent
                DelayMs += 10
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        TmrUpdateMouse.Interval = TimeSpan.FromMilliseconds(650)
        ChildGrid.Children.Clear()
        ' Clear raises a Reset, which runs the collection handler and so schedules a first
        ' UpdateGraph.
        FrequencyItems.Clear()
        RaiseEvent ChangeToolTipText(Nothing)
        ToolTipPosition3.Visibility = Windows.Visibility.Hidden
        ToolTipPosition3.Opacity = 0

    End Sub

    ''' <summary>
    ''' Lets UpdateGraphAsync be queued on the Dispatcher when completion arrives off the UI thread.
    ''' </summary>
    Private Delegate Sub NoArgDelegate()

    ''' <summary>
    ''' This is where the delayed redraw starts; it is marshalled to the UI thread because
    ''' UpdateGraphNow touches WPF elements.
    ''' </summary>
    Private Sub BwUpdate_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BwUpdate.RunWorkerCompleted
        dtTmrUpdateStart.Restart()
        If Dispatcher.CheckAccess() Then
            UpdateGraphAsync()
        Else
            Dim NAD As New NoArgDelegate(AddressOf UpdateGraphAsync)
            Dispatcher.BeginInvoke(NAD)
        End If
    End Sub

    ''' <summary>
    ''' Any exception from a redraw is swallowed, so it cannot escape the worker completion or the
    ''' dispatcher queue.
    ''' </summary>
    Private Sub UpdateGraphAsync()
        Try
            UpdateGraphNow()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Snaps to the item nearest the cursor's frequency; PosToFrequencyItem rewrites Pt to that
    ''' item's point, and with no item Pt becomes (-1, -1) while the tooltip is hidden.
    ''' </summary>
    Private Sub ucLineChart_MouseMove(sender As Object, e As MouseEventArgs) Handles ucLineChart.MouseMove
        Dim Pt As Point = e.GetPosition(ucLineChart.Pt1)
        Dim F As FrequencySet = PosToFrequencyItem(Pt)
        If F Is Nothing Then Pt = New Point(-1, -1)
        Dim Pt2 As New Point(Pt.X + 1, Pt.Y)
        SetToolTip(F, Pt, Pt2)

    End Sub


    ''' <summary>
    ''' Linear map onto ucLineChart's plot width: a 100–200 range over 400 units puts 150 at 200.
    ''' Equal Minimum and Maximum yield a non-finite value.
    ''' </summary>
    Private Function FrequencyToX(ByVal F As Double) As Double
        FrequencyToX = (F - ucLineChart.Minimum) / (ucLineChart.Maximum - ucLineChart.Minimum) * ucLineChart.Pt1.RenderSize.Width
    End Function
    ''' <summary>
    ''' Inverts FrequencyToX to get the cursor's frequency (X 200 over 400 units in 100–200 gives
    ''' 150), then scans every item and rewrites the ByRef Pt to the nearest item's plot point. Y is
    ''' measured down from the top, so height 200 at 75 percent gives 50.
    ''' </summary>
    Private Function PosToFrequencyItem(ByRef Pt As Point) As FrequencySet
        Dim F As Double = (ucLineChart.Maximum - ucLineChart.Minimum) / (ucLineChart.Pt1.RenderSize.Width) * Pt.X + ucLineChart.Minimum
        ' The nearest item is matched, however far it lies from the cursor's frequency.
        Dim LastFound As Double = Double.MaxValue
        Dim FoundItem As FrequencySet = Nothing
        If ucLineChart.FrequencyItems IsNot Nothing Then
            For Each s As FrequencySet In ucLineChart.FrequencyItems
                Dim L As Double = Math.Abs(s.Frequency - F)
                If L < LastFound Then
                    LastFound = L
                    FoundItem = s
                    Pt.X = ucLineChart.Pt1.RenderSize.Width / (ucLineChart.Maximum - ucLineChart.Minimum) * (s.Frequency - ucLineChart.Minimum)
                    Pt.Y = ucLineChart.Pt1.RenderSize.Height - ucLineChart.Pt1.RenderSize.Height / 100 * s.MeasureValuePercent
                End If
            Next
        End If
        Return FoundItem
    End Function

    ''' <summary>
    ''' The worker does no computation; the 550 ms sleep is the window during which further
    ''' UpdateGraph calls are ignored.
    ''' </summary>
    Private Sub BwUpdate_DoWork(sender As Object, e As DoWorkEventArgs) Handles BwUpdate.DoWork
        System.Threading.Thread.Sleep(550)
    End Sub

    ''' <summary>
    ''' Makes the tooltip visible once the storyboard that raises this handler has finished.
    ''' </summary>
    Private Sub ShowTooltipStoryboard_Completed(sender As Object, e As EventArgs)
        ToolTipPosition3.Visibility = Windows.Visibility.Visible

    End Sub
End Class
