' Hosts a frequency chart (ucChart1) fed by a horizontal range selector (ucZoomHorizontal1), with
' toolbar toggles for auto scale, random mode, pinning, bar drawing, background colour, printing,
' clipping and a zoom slider. When the selected range changes, the filtered sets go to the chart
' and ClipPercent is assigned to itself, which recomputes the clip percentage. The percentage is
' also stored in the first set's Notes so that RedrawCompleted can restore it later. The zoom
' slider scales each set's MeasureValuePercent on a timer tick. Toolbar states are saved through
' AppSettings and read back by Restore when the chart loads.
Imports TB.ComTools
Imports DSP___Solratix.TB.Math.modMath
Imports FrequencyInterfaceLibrary
Imports PrintProcessing
Imports TB
Imports DSP___Solratix.TB.Controls.modControls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading


Partial Public Class MainWindow
    Inherits Window
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Declared WithEvents so that PrintFinished can restore the chart background opacity that
    ''' btnPrint_Click hid before printing.
    ''' </summary>
    Private WithEvents cPrint As New PrintProcessing.clsPrint
    Public SettingsKey As String = "" 'Will be set from outside at database-changed
    Dim cXml As New clsXmlBuilder

    Public Event RandomActive(sender As Object, value As Boolean)

    ''' <summary>
    ''' Public so that outside code can replace the text of the confirmation shown by
    ''' btnTrash_Click.
    ''' </summary>
    Public DeleteAllQuestionString As String = "Sure to delete this SOLRATIX?"


    ''' <summary>
    ''' Created with a 500 ms interval in the constructor and started by slider changes. Each tick
    ''' stops it, so scaling runs once per tick with the slider value current at that moment.
    ''' </summary>
    WithEvents TmrZoom As DispatcherTimer

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged so that bindings to properties such as ClipPercent refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
    Private _ClipPercent As Double = 50
    ''' <summary>
    ''' The setter limits the value with myTrim to the range 0 to 100, then reruns the clip
    ''' calculation. Assigning the property to itself therefore forces a recomputation.
    ''' </summary>
    Public Property ClipPercent() As Double
        Get
            Return _ClipPercent
        End Get
        Set(value As Double)
            value = myTrim(value, 0, 100)
            _ClipPercent = value
            UpdateClipPercentInGui()
            RaisePropertyChanged("ClipPercent")
        End Set
    End Property

    ''' <summary>
    ''' Applies the saved stretch, bar, background and clip settings. Any exception stops the rest
    ''' silently, so the settings read before it stay applied.
    ''' </summary>
    Sub Restore()
        Try

            Dim DefaultValue As String = "1"
            ' If the stretch setting can't be read, auto scale is treated as on.
            If AppSettings.TryToRestoreSetting("SolratixMainWindow_Stretch", DefaultValue) = False Then
                DefaultValue = "1"
            End If

            ' The click handler only toggles, so it is called only when the current image state
            ' differs from the stored value. The constructor collapses the image, so a stored "1"
            ' turns auto scale on, and values other than "0" and "1" change nothing.
            If DefaultValue = "1" Then
                If imgAutoScaleActive.Visibility = Visibility.Collapsed Then
                    btnAutoScaleHoricontal_Click(Nothing, Nothing)
                End If
            End If
            If DefaultValue = "0" Then
                If imgAutoScaleActive.Visibility = Visibility.Visible Then
                    btnAutoScaleHoricontal_Click(Nothing, Nothing)
                End If
            End If

            ' Each read starts from "1", which decides the result whenever the read leaves the
            ' string as it was.
            DefaultValue = "1"
            AppSettings.TryToRestoreSetting("SolratixMainWindow_AsBar", DefaultValue)
            If DefaultValue = "1" Then
                btnChartAsBar.IsChecked = True
            Else
                btnChartAsBar.IsChecked = False
            End If

            DefaultValue = "1"
            AppSettings.TryToRestoreSetting("GraphBackgroundBlack", DefaultValue)
            If DefaultValue = "1" Then
                SetBackgroundBlack(True)
            Else
                SetBackgroundBlack(False)
            End If
            ' Item 0 of the chart's context menu is the black background toggle. It is checked to
            ' match, and then its Checked handler is called directly so that SetBackgroundBlack
            ' runs with the item's state.
            DirectCast(ucChart1.ContextMenu.Items(0), MenuItem).IsChecked = (DefaultValue = "1")
            chkMakeItBlack_Checked(ucChart1.ContextMenu.Items(0), Nothing)

            DefaultValue = "1"
            ' The combo index is stored as text by btnCalcClip_Click. A failed read selects option
            ' 0.
            If AppSettings.TryToRestoreSetting("SolratixMainWindow_rbAutoClipIndex", DefaultValue) Then
                cmbClipOption.SelectedIndex = CInt(myVal(DefaultValue))
            Else
                cmbClipOption.SelectedIndex = 0
            End If
            AppSettings.TryToRestoreSetting("SolratixMainWindow_txtAutoClipMinimum", txtAutoClip.Text)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The black background grid is hidden for printing. Its opacity is saved here and restored in
    ''' cPrint_PrintFinished.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        OldBackgroundOpacity = ucChart1.BlackBackgroundGrid.Opacity
        ucChart1.BlackBackgroundGrid.Opacity = 0


        cPrint.PrintControl(ucChart1)
    End Sub

    Private Sub btnPrint_MouseEnter(sender As Object, e As MouseEventArgs) Handles btnPrint.MouseEnter
    End Sub

    Private Sub btnPrint_MouseLeave(sender As Object, e As MouseEventArgs) Handles btnPrint.MouseLeave
    End Sub

    ''' <summary>
    ''' An InitializeComponent failure is only reported, and construction continues. The timer is
    ''' created after it, which is why ScrollZoom1_ValueChanged checks for Nothing: the slider can
    ''' raise ValueChanged while the XAML is being loaded.
    ''' </summary>
    Public Sub New()

        Try
            Me.InitializeComponent()
        Catch ex As Exception
            MessageBox.Show("#Fatal error in DSP - SOLRATIX:MainWindow:new:" & ex.Message)
        End Try

        TmrZoom = New DispatcherTimer
        TmrZoom.Interval = TimeSpan.FromMilliseconds(500)

        ' Auto scale starts off. Restore then toggles it according to the stored setting.
        Me.btnAutoScaleHoricontal.IsChecked = False
        imgAutoScaleActive.Visibility = Visibility.Collapsed

    End Sub


    Private Sub cPrint_PrintFinished() Handles cPrint.PrintFinished
        ucChart1.BlackBackgroundGrid.Opacity = OldBackgroundOpacity
    End Sub

    Dim OldBackgroundOpacity As Double

    ''' <summary>
    ''' The visibility of imgAutoScaleActive is the state being toggled. The chart's AutoScale and
    ''' the button's check follow it, and the result is stored as "1" or "0". Restore calls this
    ''' handler with Nothing arguments.
    ''' </summary>
    Private Sub btnAutoScaleHoricontal_Click(sender As Object, e As RoutedEventArgs) Handles btnAutoScaleHoricontal.Click
        'DEV: 20-Nov-2014: Changed to several img()-Boxes from Button-Background
        If imgAutoScaleActive.Visibility = Visibility.Visible Then
            imgAutoScaleActive.Visibility = Visibility.Collapsed
        Else
            imgAutoScaleActive.Visibility = Visibility.Visible
        End If

        If imgAutoScaleActive.Visibility = Visibility.Visible Then
            ucChart1.AutoScale = True
            btnAutoScaleHoricontal.IsChecked = True
        Else
            ucChart1.AutoScale = False
            btnAutoScaleHoricontal.IsChecked = False
        End If

        Try
            Dim Value As String = "0"
            If ucChart1.AutoScale = True Then
                Value = "1"
            End If
            AppSettings.StoreSetting("SolratixMainWindow_Stretch", Value)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAutoScaleHoricontal_MouseEnter(sender As Object, e As MouseEventArgs) Handles btnAutoScaleHoricontal.MouseEnter
    End Sub

    Private Sub btnAutoScaleHoricontal_MouseLeave(sender As Object, e As MouseEventArgs) Handles btnAutoScaleHoricontal.MouseLeave
    End Sub

    Private Sub btnRandomFrequencies_MouseEnter(sender As Object, e As MouseEventArgs) Handles btnRandomFrequencies.MouseEnter
    End Sub

    Private Sub btnRandomFrequencies_MouseLeave(sender As Object, e As MouseEventArgs) Handles btnRandomFrequencies.MouseLeave
    End Sub

    ''' <summary>
    ''' Flips the indicator image, then applies the new state through UpdateRandomActiv.
    ''' </summary>
    Private Sub btnRandomFrequencies_Click(sender As Object, e As RoutedEventArgs) Handles btnRandomFrequencies.Click
        If imgRandomActive.Visibility = Visibility.Visible Then
            imgRandomActive.Visibility = Visibility.Collapsed
        Else
            imgRandomActive.Visibility = Visibility.Visible
        End If

        UpdateRandomActiv(imgRandomActive.Visibility = Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Sets the image, the chart and the button together, and raises RandomActive on every call,
    ''' even when the value hasn't changed.
    ''' </summary>
    Sub UpdateRandomActiv(value As Boolean)
        If value Then
            imgRandomActive.Visibility = Visibility.Visible
            ucChart1.RandomActive = True
            btnRandomFrequencies.IsChecked = True
        Else
            imgRandomActive.Visibility = Visibility.Collapsed
            ucChart1.RandomActive = False
            btnRandomFrequencies.IsChecked = False
        End If

        RaiseEvent RandomActive(Me, value)
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked. A Nothing value of IsChecked takes the Else branch and
    ''' unpins.
    ''' </summary>
    Private Sub btnLockFrequencies_Checked(sender As Object, e As RoutedEventArgs) Handles btnLockFrequencies.Checked, btnLockFrequencies.Unchecked
        'Pin the filtered frequencies
        'Lock current items
        If btnLockFrequencies.IsChecked Then
            imgLockActive.Visibility = Visibility.Visible
            ucChart1.PinItems = True
        Else
            imgLockActive.Visibility = Visibility.Collapsed
            ucChart1.PinItems = False
        End If
    End Sub

    ''' <summary>
    ''' The toolbar is shown only while the grid is taller than 300 units.
    ''' </summary>
    Private Sub PublicChildGrid_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If Me IsNot Nothing AndAlso PublicChildGrid.RenderSize.Height > 300 Then
            Toolbar1.Visibility = Visibility.Visible
        Else
            Toolbar1.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Previewing the key lets arrow keys reach the inner chart before child controls handle them.
    ''' Right or Up passes True, and Left or Down passes False.
    ''' </summary>
    Private Sub PublicChildGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles PublicChildGrid.PreviewKeyDown
        If e.Key = Key.Right Or e.Key = Key.Up Then
            ucChart1.ucChart1.SetSingleSelection(True)
        ElseIf e.Key = Key.Left Or e.Key = Key.Down Then
            ucChart1.ucChart1.SetSingleSelection(False)
        End If

    End Sub

    ''' <summary>
    ''' Dispatcher.BeginInvoke queues the change on the window's thread, so the handler works
    ''' whichever thread raises the event.
    ''' </summary>
    Private Sub ucChart1_DrawAsBarEnableSet(value As Boolean) Handles ucChart1.DrawAsBarEnableSet
        'When measurervalue exceeding a certain level the bar btnChartAsBar
        'should not be available.
        Dispatcher.BeginInvoke(
            Sub()
                btnChartAsBar.IsEnabled = value
            End Sub)
    End Sub

    Private Sub btnChartAsBar_Checked(sender As Object, e As RoutedEventArgs) Handles btnChartAsBar.Checked, btnChartAsBar.Unchecked
        ' Copies the nullable check state straight to the inner chart on both Checked and
        ' Unchecked.
        ucChart1.ucChart1.ChartAsBar = btnChartAsBar.IsChecked
    End Sub

    ''' <summary>
    ''' The setting is written here rather than in the Checked handler, so Restore's assignment to
    ''' IsChecked doesn't write it back.
    ''' </summary>
    Private Sub btnChartAsBar_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnChartAsBar.MouseLeftButtonUp
        Dim Value As String = "0"
        If btnChartAsBar.IsChecked Then
            Value = "1"
        End If
        AppSettings.StoreSetting("SolratixMainWindow_AsBar", Value)
    End Sub

    ''' <summary>
    ''' After the user confirms, the handler clears the selector's items and drops the manual clip
    ''' flag, so the next calculation uses the chosen clip option again.
    ''' </summary>
    Private Sub btnTrash_Click(sender As Object, e As RoutedEventArgs) Handles btnTrash.Click
        If MessageBox.Show(DeleteAllQuestionString,
                           "",
                           MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            ucZoomHorizontal1.FrequencyItems.Clear()
            ucChart1.ucCliper1.ManuallyValue = False
        End If
    End Sub

    ''' <summary>
    ''' Trash and lock are enabled when items are pinned or the selector holds items. A ClipPercent
    ''' found in the first set's Notes is applied only if it lies strictly between 0 and 100 and
    ''' differs from the cliper by more than 1. For example, a note of 30 with the cliper at 30.5 is
    ''' ignored, while a note of 30 with the cliper at 45 sets 30.
    ''' </summary>
    Private Sub ucChart1_RedrawCompleted() Handles ucChart1.RedrawCompleted

        Dispatcher.BeginInvoke(
            Sub()
                If Not ucChart1.PinItems And
                    (ucZoomHorizontal1.FrequencyItems Is Nothing OrElse
                     ucZoomHorizontal1.FrequencyItems.Count = 0) Then

                    btnTrash.IsEnabled = False
                    btnLockFrequencies.IsEnabled = False
                Else
                    btnTrash.IsEnabled = True
                    btnLockFrequencies.IsEnabled = True

                    If ucChart1.FrequencyItems IsNot Nothing AndAlso
                       ucChart1.FrequencyItems.Count > 0 Then
                        If ucChart1.FrequencyItems(0).Notes.ContainsKey("ClipPercent") Then
                            Dim ClipPercent As Double = ucChart1.FrequencyItems(0).Notes("ClipPercent")
                            If Math.Abs(ClipPercent - ucChart1.ucCliper1.ClipPercent) > 1 And
                                ClipPercent > 0 And
                                ClipPercent < 100 Then

                                ucChart1.ucCliper1.ClipPercent = ClipPercent
                            End If
                        End If
                    End If
                End If

            End Sub)

    End Sub

    ''' <summary>
    ''' Option 0 uses the ClipPercent field and option 1 uses the number in txtAutoClip as a
    ''' percentage. Options 2 and 3 scan P from 100 down to 0 and take the first, highest P at which
    ''' GetClipItems returns at least that many items. For example, with 5 in the box, if P 60 is
    ''' the first to give 5 items, option 2 yields 60 and option 3 yields 61. If no P qualifies, the
    ''' result stays 0.
    ''' </summary>
    Private Sub UpdateClipPercentInGui()
        Try
            Dim ClipValue As Integer = myVal(txtAutoClip.Text)
            ' NewPerc is an Integer, so fractional percentages are rounded by the implicit
            ' conversion. For example, 42.6 becomes 43.
            Dim NewPerc As Integer = 0
            Select Case cmbClipOption.SelectedIndex
                Case 0
                    NewPerc = _ClipPercent
                Case 1
                    NewPerc = ClipValue
                Case 2, 3
                    For P = 100 To 0 Step -1
                        If ucCliper.GetClipItems(ucChart1.FrequencyItems,
                                                 P).Count >= ClipValue Then
                            If cmbClipOption.SelectedIndex = 2 Then
                                NewPerc = P
                            Else
                                NewPerc = P + 1
                            End If

                            Exit For
                        End If
                    Next
            End Select

            ' A value the user set on the cliper overrides every computed option.
            If ucChart1.ucCliper1.ManuallyValue Then
                NewPerc = ucChart1.ucCliper1.ClipPercent
            End If

            Dim NewValue As Double = myTrim(NewPerc, 0, 100)
            ucChart1.ucCliper1.ClipPercent = NewValue
            Dim WasActive As Boolean = ucChart1.ucCliper1.Active
            ' Active is forced on only when the cliper holds a value more than 0.01 away from the
            ' one just assigned.
            If Math.Abs(ucChart1.ucCliper1.ClipPercent - NewValue) > 0.01 Then
                ucChart1.ucCliper1.Active = True
            End If

            Try
                If ucChart1.FrequencyItems IsNot Nothing AndAlso ucChart1.FrequencyItems.Count > 0 Then
                    ' Stores the applied percentage on the first set so that RedrawCompleted can
                    ' bring it back after a redraw.
                    AddToDic(ucChart1.FrequencyItems(0).Notes, "ClipPercent", ucChart1.ucCliper1.ClipPercent)
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the manual flag so that the computed value wins, and saves the option and the minimum
    ''' that Restore reads.
    ''' </summary>
    Private Sub btnCalcClip_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcClip.Click
        ucChart1.ucCliper1.ManuallyValue = False
        AppSettings.StoreSetting("SolratixMainWindow_rbAutoClipIndex", cmbClipOption.SelectedIndex)
        AppSettings.StoreSetting("SolratixMainWindow_txtAutoClipMinimum", txtAutoClip.Text)
        UpdateClipPercentInGui()
    End Sub

    ''' <summary>
    ''' Settings are applied once the chart has loaded, when its context menu and child controls
    ''' exist.
    ''' </summary>
    Private Sub ucChartMain_Loaded(sender As Object, e As RoutedEventArgs)
        Restore()
    End Sub


    ''' <summary>
    ''' Starts the zoom timer instead of scaling directly, so slider movement doesn't rescale on
    ''' every value.
    ''' </summary>
    Private Sub ScrollZoom1_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles ScrollZoom1.ValueChanged
        If TmrZoom IsNot Nothing Then
            TmrZoom.Start()
        End If
    End Sub

    ''' <summary>
    ''' Stopping first makes each start produce a single tick.
    ''' </summary>
    Private Sub TmrZoom_Tick(sender As Object, e As EventArgs) Handles TmrZoom.Tick
        TmrZoom.Stop()

        If ucChart1.FrequencyItems IsNot Nothing Then
            For Each Fs As FrequencySet In ucChart1.FrequencyItems
                Dim CurrentPercValue As Double
                ' A pass stores each set's MeasureValuePercent under "OriginalMeasureValuePercent"
                ' and the value it writes under "ZoomedMeasureValuePercent". While the set still
                ' holds that written value the stored original is read; a value measured since
                ' then becomes the new original.
                If Fs.Notes.ContainsKey("OriginalMeasureValuePercent") AndAlso
                        Fs.Notes("OriginalMeasureValuePercent") IsNot Nothing AndAlso
                        Fs.Notes.ContainsKey("ZoomedMeasureValuePercent") AndAlso
                        Object.Equals(Fs.Notes("ZoomedMeasureValuePercent"), Fs.MeasureValuePercent) Then
                    CurrentPercValue = Fs.Notes("OriginalMeasureValuePercent")
                Else
                    'OriginalValue, user changes here from actual value
                    CurrentPercValue = Fs.MeasureValuePercent
                    AddToDic(Fs.Notes, "OriginalMeasureValuePercent", Fs.MeasureValuePercent)
                End If

                ' Always scales from the stored original, not the zoomed value, so zooms don't
                ' compound. Example: stored 40 with slider 250 gives 40 / 100 * 250 = 100.
                Fs.MeasureValuePercent = CurrentPercValue / 100 * ScrollZoom1.Value
                AddToDic(Fs.Notes, "ZoomedMeasureValuePercent", Fs.MeasureValuePercent)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The button's Tag must hold an integer zoom percentage. Integer.Parse throws on any other
    ''' text.
    ''' </summary>
    Private Sub btnZoom_Click(sender As Object, e As RoutedEventArgs)

        Dim btnZ As Button = sender

        ScrollZoom1.Value = Integer.Parse(btnZ.Tag.ToString)

    End Sub

    ''' <summary>
    ''' A reset sets 100, which gives a factor of 1 in the tick formula and so restores the original
    ''' values. Steps move by SmallChange, clamped to the slider's limits.
    ''' </summary>
    Private Sub ucChart1_ZoomRequest(IsUp As Boolean, Reset As Boolean) Handles ucChart1.ZoomRequest
        If Reset Then
            ScrollZoom1.Value = 100
        Else
            If IsUp Then
                ScrollZoom1.Value = myTrim(ScrollZoom1.Value + ScrollZoom1.SmallChange,
                                           ScrollZoom1.Minimum,
                                           ScrollZoom1.Maximum)
            Else
                ScrollZoom1.Value = myTrim(ScrollZoom1.Value - ScrollZoom1.SmallChange,
                                           ScrollZoom1.Minimum,
                                           ScrollZoom1.Maximum)
            End If
        End If


    End Sub


    ''' <summary>
    ''' Hands the filtered list reference to the chart only when it is a different object, so an
    ''' unchanged list isn't reassigned.
    ''' </summary>
    Private Sub ucZoomHorizontal1_FrequenciesChanged() Handles ucZoomHorizontal1.FrequenciesChanged

        'Copy filtered dataset to chartpanel.
        If ucChart1.FrequencyItems IsNot ucZoomHorizontal1.FrequencyItemsFiltered Then
            ucChart1.FrequencyItems = ucZoomHorizontal1.FrequencyItemsFiltered
        End If

        ' Once the range is narrowed (left above 0.5 or right below 99.5), the selector shrinks to
        ' 24 units. NaN returns it to automatic height.
        If ucZoomHorizontal1.LeftPercent > 0.5 Or ucZoomHorizontal1.RightPercent < 99.5 Then
            ucZoomHorizontal1.Height = 24
        Else
            ucZoomHorizontal1.Height = Double.NaN
        End If

        ' Assigning the property to itself runs the setter, which recomputes clipping for the new
        ' items.
        ClipPercent = ClipPercent

    End Sub

    ''' <summary>
    ''' The Click handler only saves the choice. The Checked handler applies it, and Restore also
    ''' calls that handler directly.
    ''' </summary>
    Private Sub chkMakeItBlack_Click(sender As Object, e As RoutedEventArgs)
        If DirectCast(sender, MenuItem).IsChecked Then
            AppSettings.StoreSetting("GraphBackgroundBlack", "1")
        Else
            AppSettings.StoreSetting("GraphBackgroundBlack", "0")
        End If
    End Sub

    Private Sub chkMakeItBlack_Checked(sender As Object, e As RoutedEventArgs)
        SetBackgroundBlack(DirectCast(sender, MenuItem).IsChecked)
    End Sub

    ''' <summary>
    ''' A black background gets light grey text (210), and a transparent background gets dark grey
    ''' text (40), so the labels stay readable.
    ''' </summary>
    Private Sub SetBackgroundBlack(value As Boolean)
        If value Then
            ucChart1.BlackBackgroundGrid.Opacity = 1
            ucChart1.TextBrush1 = New SolidColorBrush(Color.FromArgb(255, 210, 210, 210))
        Else
            ucChart1.BlackBackgroundGrid.Opacity = 0
            ucChart1.TextBrush1 = New SolidColorBrush(Color.FromArgb(255, 40, 40, 40))
        End If
    End Sub

    ''' <summary>
    ''' Resyncs the menu check with the stored setting each time the menu opens. A missing setting
    ''' reads as unchecked here.
    ''' </summary>
    Private Sub ucChart1_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles ucChart1.ContextMenuOpening
        Dim Value As String = "0"
        AppSettings.TryToRestoreSetting("GraphBackgroundBlack", Value)
        DirectCast(ucChart1.ContextMenu.Items(0), MenuItem).IsChecked = (Value = "1")
    End Sub

    ''' <summary>
    ''' Records the user's new clip percentage on the first set. With no items the indexing throws,
    ''' and the exception is swallowed.
    ''' </summary>
    Private Sub ucChart1_UserChangedValue(NewValue As Double) Handles ucChart1.UserChangedValue
        Try
            AddToDic(ucChart1.FrequencyItems(0).Notes, "ClipPercent", ucChart1.ucCliper1.ClipPercent)
        Catch ex As Exception

        End Try

    End Sub
End Class
