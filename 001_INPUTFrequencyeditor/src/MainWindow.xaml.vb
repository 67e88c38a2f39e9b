' Edits a list of frequency sets in two linked forms: cards and a grid, and a text box that shows
' one chosen property per line. FrequencyItemsAll is the master list. FrequencyItems is a capped
' subset of it, bound to the card list and rebuilt by UpdateFrequencyItemsNow after the master
' changes. Most refreshes go through DispatcherTimers whose Tick handlers stop them before doing
' the work, so several requests within one interval lead to one run. Item changes reach the text
' through ItemsToText and ItemsToTextNow. Typed text comes back through a progress-bar countdown
' into TextToItemsNow, and _SetToTextBoxActive keeps the code's own writes to the text from being
' parsed back.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports INPUT___Frequency_editor.TB.Math

''' <summary>
''' Interaktionslogik für MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' TmrUpdateFrequencyItems, TmrUpdateSimpleTextBox, TmrUpdateExtendedView and
    ''' TmrRunOnCollectionChange are one-shot: each Tick handler stops its timer and then calls the
    ''' matching work method. Their intervals are set in the constructor.
    ''' </summary>
    Private WithEvents TmrUpdateFrequencyItems As New DispatcherTimer
    Private WithEvents TmrUpdateSimpleTextBox As New DispatcherTimer
    Private WithEvents TmrUpdateExtendedView As New DispatcherTimer
    Private WithEvents TmrRunOnCollectionChange As New DispatcherTimer
    ''' <summary>
    ''' Unlike the other timers, this one keeps ticking, advancing ProgSetToItems, and stops only
    ''' when the bar reaches 100.
    ''' </summary>
    Private WithEvents TmrSetToItems As New DispatcherTimer
    ''' <summary>
    ''' True from ItemsToText until ItemsToTextNow has rewritten txtEditor. While it is set,
    ''' txtEditor_TextChanged and TmrSetToItems_Tick ignore the text, so generated text is not
    ''' parsed back into the items.
    ''' </summary>
    Private _SetToTextBoxActive As Boolean
    ''' <summary>
    ''' When False, typing only resets the progress bar, and the text is applied once btnAutoUpdate
    ''' turns auto update back on.
    ''' </summary>
    Private _AllowAutoUpdate As Boolean = True
    ''' <summary>
    ''' Set from chkShowAll; lifts the ItemsMax cap in UpdateFrequencyItemsNow.
    ''' </summary>
    Private _FilterShowAllActive As Boolean = False
    Dim cPrint As New PrintProcessing.clsPrint
    ''' <summary>
    ''' Highest master index kept in the card list while the cap applies. Indexes 0 to ItemsMax are
    ''' kept, so up to 20 cards are shown.
    ''' </summary>
    Dim ItemsMax As Integer = 19
    ''' <summary>
    ''' Set by Item_MouseDown and read and cleared by the ItemControl1 mouse-up handlers, so a click
    ''' on an item can be told apart from a click on empty list space.
    ''' </summary>
    Private _ItemsAreSelected As Boolean
    ''' <summary>
    ''' Limits the settings restore in PublicChildGrid_LayoutUpdated to its first call.
    ''' </summary>
    Private _MyLayoutUpdateNeeded As Boolean

    ''' <summary>
    ''' Gets called when Run on collection change is activated and a collection change has occured.
    ''' </summary>
    ''' <param name="item">Set the value to a clsNumericUpDownSingle Object to start the GUI TextBox value change and raise the change event. Set it to nothing to indicate that the run process has failed.</param>
    Public Event GetRunButton(ByRef item As JalraBex.clsNumericUpDownSingle)

    Private _InitTime As Date = Now
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Created on the first read of the property, which also hooks its CollectionChanged handler,
    ''' so code can use FrequencyItemsAll without assigning it first.
    ''' </summary>
    Private _FrequencyItemsAll As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet) = Nothing
    Public Property FrequencyItemsAll As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _FrequencyItemsAll Is Nothing Then
                _FrequencyItemsAll = New ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
                AddHandler _FrequencyItemsAll.CollectionChanged, AddressOf FrequencyItemsAll_CollectionChanged
            End If
            Return _FrequencyItemsAll
        End Get
        Set(value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            ' Reference comparison: assigning the instance already held does nothing. It neither
            ' rehooks the handler nor raises PropertyChanged.
            If Not (_FrequencyItemsAll Is value) Then
                If _FrequencyItemsAll IsNot Nothing Then
                    ' Unhooking the old collection stops its later changes from rebuilding this
                    ' window's subset.
                    RemoveHandler _FrequencyItemsAll.CollectionChanged, AddressOf FrequencyItemsAll_CollectionChanged
                End If

                _FrequencyItemsAll = value

                If _FrequencyItemsAll IsNot Nothing Then
                    AddHandler _FrequencyItemsAll.CollectionChanged, AddressOf FrequencyItemsAll_CollectionChanged
                End If

                UpdateFrequencyItems()

                RaisePropertyChanged("FrequencyItemsAll")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any change to the master list, Clear included, only schedules a rebuild. The subset is
    ''' untouched until the TmrUpdateFrequencyItems tick.
    ''' </summary>
    Private Sub FrequencyItemsAll_CollectionChanged(sender As Object, e As EventArgs)
        UpdateFrequencyItems()
    End Sub


    ''' <summary>
    ''' WithEvents wires _FrequencyItems_CollectionChanged, which hooks item PropertyChanged
    ''' handlers, so only items in this subset are hooked.
    ''' </summary>
    Private WithEvents _FrequencyItems As New ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    Public Property FrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _FrequencyItems Is Nothing Then
                _FrequencyItems = New ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
            End If
            Return _FrequencyItems
        End Get
        Set(value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            ' The incoming value is ignored. Assigning the property, as chkShowAll_Checked does
            ' with FrequencyItems = FrequencyItems, only schedules a rebuild of the existing
            ' subset, raises PropertyChanged and points both the cards and the grid at the subset.
            UpdateFrequencyItems()
            RaisePropertyChanged("FrequencyItems")
            If ItemControl1.ItemsSource IsNot FrequencyItems Then ItemControl1.ItemsSource = FrequencyItems
            If dgv1.ItemsSource IsNot FrequencyItems Then dgv1.ItemsSource = FrequencyItems
        End Set
    End Property

    Private Sub UpdateFrequencyItems()
        TmrUpdateFrequencyItems.Start()
    End Sub

    Private Sub UpdateFrequencyItemsNow()

        ' Examples: with 30 master items and the filter off, ItemsMaxLocal is 19. With 5 items it
        ' is 5. With show all it is the full count.
        Dim ItemsMaxLocal As Integer = ItemsMax
        If FrequencyItemsAll.Count < ItemsMaxLocal Then ItemsMaxLocal = FrequencyItemsAll.Count

        If _FilterShowAllActive = True Then
            ItemsMaxLocal = FrequencyItemsAll.Count
        End If

        ' Walks backwards so RemoveAt does not shift indexes still to be visited. It drops items
        ' no longer in the master list and, from the end, any beyond ItemsMaxLocal + 1 items. With
        ' 30 items and a cap of 19, the subset is trimmed to 20.
        For i = FrequencyItems.Count - 1 To 0 Step -1
            Try
                If Not FrequencyItemsAll.Contains(FrequencyItems(i)) Or FrequencyItems.Count - 1 > ItemsMaxLocal Then
                    FrequencyItems.RemoveAt(i)
                End If
            Catch ex As Exception

            End Try

        Next

        ' Ensures master indexes 0 to ItemsMaxLocal are present. A missing item is appended and i
        ' is decremented, so the same index is checked again, found, and the loop moves on. With
        ' 30 master items this yields 20 cards. With 5 items it yields all 5, because the loop
        ' bound already stops at index 4.
        For i = 0 To FrequencyItemsAll.Count - 1

            If i > ItemsMaxLocal Then Exit For

            If Not FrequencyItems.Contains(FrequencyItemsAll.Item(i)) Then
                FrequencyItems.Add(FrequencyItemsAll.Item(i))
                i -= 1
            End If
        Next

        ' When the subset holds every item, chkShowAll is disabled and the more-items panel
        ' collapsed; with 30 items and 20 shown, both become available. The block is skipped while
        ' show all is active, so the box stays enabled for unchecking.
        If _FilterShowAllActive = False Then
            If FrequencyItems.Count = FrequencyItemsAll.Count Then
                chkShowAll.IsEnabled = False
                MoreItemsExtendedGrid.Visibility = Windows.Visibility.Collapsed
            Else
                chkShowAll.IsEnabled = True
                MoreItemsExtendedGrid.Visibility = Windows.Visibility.Visible
            End If
        End If

        ' The extended-view flag is reapplied after each rebuild, so newly created cards get it
        ' too.
        UpdateExtendedView()
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        ' Only the master list is cleared here. The cards go at the next TmrUpdateFrequencyItems
        ' tick, one RemoveAt at a time, which unhooks each item's handler.
        FrequencyItemsAll.Clear()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click

        Try
            ' SelectedItems stays stable during this loop. Removals touch only the master list,
            ' and the card list, bound to FrequencyItems, changes only when the timer tick
            ' rebuilds the subset.
            For i = 0 To ItemControl1.SelectedItems.Count - 1
                Dim item As FrequencyInterfaceLibrary.FrequencySet = ItemControl1.SelectedItems(i)
                FrequencyItemsAll.Remove(item)
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        ' The new item is appended to the master list and put into editing state. It appears as a
        ' card after the next rebuild if it falls within the cap or show all is active.
        Dim item As New FrequencyInterfaceLibrary.FrequencySet

        FrequencyItemsAll.Add(item)

        item.IsEditing = True
    End Sub

    Public Sub New()
        InitializeComponent()

        ' The master list starts with one default item. Reading FrequencyItemsAll here creates the
        ' list and hooks its handler.
        FrequencyItemsAll.Add(New FrequencyInterfaceLibrary.FrequencySet)
        FrequencyItemsAll = FrequencyItemsAll

        txtEditor.DataContext = FrequencyItems

        'default 150 milliseconds

        TmrUpdateSimpleTextBox.Interval = TimeSpan.FromMilliseconds(150)
        TmrUpdateExtendedView.Interval = TimeSpan.FromMilliseconds(350)  'TmrUpdateSimpleTextBox*2 + 50
        TmrSetToItems.Interval = TimeSpan.FromMilliseconds(50)
        TmrUpdateFrequencyItems.Interval = TimeSpan.FromMilliseconds(150)
        TmrRunOnCollectionChange.Interval = TimeSpan.FromMilliseconds(2550)


        InfoGrid.DataContext = Me

        FrequencyItemsAll = FrequencyItemsAll

        ' The cards show the capped subset, while the grid starts on the full master list.
        ItemControl1.ItemsSource = FrequencyItems
        dgv1.ItemsSource = FrequencyItemsAll
    End Sub

    ''' <summary>
    ''' Keeps item PropertyChanged subscriptions in step with the subset: removed items are unhooked
    ''' and added ones hooked, so Item_PropertyChanged hears only cards currently shown. lastele
    ''' ends on the last added item, or on the last removed one if nothing was added, and that item
    ''' is scrolled into view.
    ''' </summary>
    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        Dim lastele As FrequencyInterfaceLibrary.FrequencySet = Nothing

        If e.OldItems IsNot Nothing Then
            For Each lastele In e.OldItems
                RemoveHandler lastele.PropertyChanged, AddressOf Item_PropertyChanged
            Next
        End If

        If e.NewItems IsNot Nothing Then
            For Each lastele In e.NewItems
                AddHandler lastele.PropertyChanged, AddressOf Item_PropertyChanged
            Next
        End If

        Try
            If lastele IsNot Nothing Then ItemControl1.ScrollIntoView(lastele)
        Catch ex As Exception

        End Try

        ' Each change to the subset also restarts the run countdown and schedules a text refresh.
        RunOnCollectionChange()
        ItemsToText()
    End Sub

    Private Sub ItemsToText()
        ' The guard is raised at once rather than at the tick, so typing during the 150 ms wait is
        ' not parsed and is then replaced. Restarting the timer pushes the refresh back with each
        ' call.
        _SetToTextBoxActive = True
        TmrUpdateSimpleTextBox.Stop()
        TmrUpdateSimpleTextBox.Start()
    End Sub

    ''' <summary>
    ''' Runs for property changes of shown items, and from Image_MouseLeftButtonDown with no sender.
    ''' Besides scheduling a text refresh, it spreads some edits across the selection and recomputes
    ''' the shared time shown in txtTimer.
    ''' </summary>
    Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim strTime As String

        ItemsToText()

        strTime = Nothing

        Dim count As Integer

        If FrequencyItems IsNot Nothing AndAlso sender IsNot Nothing AndAlso TypeOf (sender) Is FrequencyInterfaceLibrary.FrequencySet Then
            count = FrequencyItemsAll.Where(Function(it As FrequencyInterfaceLibrary.FrequencySet) it.IsSelected).Count

            ' With more than one item selected anywhere in the master list, a change to Time,
            ' WobblePercent, WaveForm or PowerPercent is copied to every other selected item.
            ' Example: three items are selected and one gets a new Time, so the other two take the
            ' same ticks. Other property names, IsSelected among them, are not copied.
            If count > 1 Then
                Dim itemEdited As FrequencyInterfaceLibrary.FrequencySet
                itemEdited = sender

                For Each currItem In FrequencyItemsAll
                    If currItem Is itemEdited Then Continue For
                    If currItem.IsSelected = True Then
                        If e.PropertyName = "Time" Then
                            currItem.Time = itemEdited.Time
                        ElseIf e.PropertyName = "WobblePercent" Then
                            currItem.WobblePercent = itemEdited.WobblePercent
                        ElseIf e.PropertyName = "WaveForm" Then
                            currItem.WaveForm = itemEdited.WaveForm
                        ElseIf e.PropertyName = "PowerPercent" Then
                            currItem.PowerPercent = itemEdited.PowerPercent
                        End If
                    End If
                Next
            End If


        End If

        ' strTime ends as the common Time of all items, as text. A single difference turns it into
        ' an empty string, and an empty list leaves it Nothing; both show "##:##".
        If FrequencyItemsAll IsNot Nothing Then
            For Each item As FrequencyInterfaceLibrary.FrequencySet In FrequencyItemsAll
                If strTime Is Nothing Then strTime = item.Time.ToString
                If strTime <> item.Time.ToString Then strTime = ""
            Next
        End If

        ' Time is held in ticks. A span of 90 s shows as "01:30", and once the hour component is
        ' above zero the hours are added, so 5400 s shows as "01:30:00".
        Me.Dispatcher.BeginInvoke(Sub()

                                      If Not String.IsNullOrEmpty(strTime) Then
                                          Dim myts As TimeSpan = New TimeSpan(CType(TB.Math.modMath.myVal(strTime), Long))
                                          If myts.Hours > 0 Then
                                              txtTimer.Text = myts.Hours.ToString("00") & ":" & myts.Minutes.ToString("00") & ":" & myts.Seconds.ToString("00")
                                          Else
                                              txtTimer.Text = myts.Minutes.ToString("00") & ":" & myts.Seconds.ToString("00")
                                          End If

                                      Else
                                          txtTimer.Text = "##:##"
                                      End If

                                  End Sub)
    End Sub
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub TmrUpdateSimpleTextBox_Tick(sender As Object, e As EventArgs) Handles TmrUpdateSimpleTextBox.Tick
        TmrUpdateSimpleTextBox.Stop()

        ItemsToTextNow()
    End Sub

    Private Sub ItemsToTextNow()
        ' Writes one line per master item for the property chosen in cmbEditor and sums all Time
        ' values into txtTotalTime. The caret and selection are saved first and put back after the
        ' text is replaced; a failure to restore them is ignored.
        Dim sb As New System.Text.StringBuilder

        Dim cursorPos As Integer = txtEditor.SelectionStart
        Dim selLen As Integer = txtEditor.SelectionLength

        Dim tag As String = "FREQUENCY"
        Dim timeTotal As TimeSpan = TimeSpan.FromMilliseconds(0)

        Try
            ' The selected combo item's Tag, with any "|" removed, picks the column. If nothing is
            ' selected or the cast fails, tag stays "FREQUENCY".
            tag = DirectCast(cmbEditor.SelectedItem, ComboBoxItem).Tag.ToString.Replace("|", "")
        Catch ex As Exception

        End Try


        For Each item In FrequencyItemsAll
            Select Case tag
                Case "FREQUENCY"
                    ' Example: 1234.5 becomes "00001234.50", zero-padded to eight integer digits,
                    ' with the current culture's decimal separator.
                    sb.AppendLine(String.Format("{0:00000000.00}", item.Frequency))

                Case "WOBBLE"
                    sb.AppendLine(String.Format("{0:000}", item.WobblePercent))

                Case "ENVELOPE"
                    sb.AppendLine(If(item.EnvelopeActive, "1", "0"))

                Case "TIME"
                    ' Minutes are total minutes, floored, so 90 min 30 s shows as "90:30".
                    ' TextToItemsNow reads that back as 90 minutes and 30 seconds.
                    Dim myts As TimeSpan = New TimeSpan(item.Time)
                    sb.AppendLine(String.Format("{0:00}:{1:00}", System.Math.Floor(myts.TotalMinutes), myts.Seconds))

                Case "WAVEFORM"
                    ' Shows the numeric enum value followed by its name in parentheses.
                    ' TextToItemsNow uses only the part before the first space.
                    Dim strBez As String = item.WaveForm.ToString
                    sb.AppendLine(String.Format("{0:0} (" & strBez & ")", CType(item.WaveForm, Integer)))

                Case "AMPLITUDE"
                    ' Only Mean and Peak items have an amplitude in this column; other items get
                    ' "-".
                    If item.WaveForm = FrequencyInterfaceLibrary.WaveFormEnum.Mean Or item.WaveForm = FrequencyInterfaceLibrary.WaveFormEnum.Peak Then
                        sb.AppendLine(String.Format("{0:000}", item.PowerPercent))
                    Else
                        sb.AppendLine("-")
                    End If

                Case "MEASURE VALUE"
                    sb.AppendLine(String.Format("{0:000}", item.MeasureValuePercent))

            End Select


            'add all single times
            timeTotal = timeTotal.Add(New TimeSpan(item.Time))

        Next

        txtEditor.Text = sb.ToString
        ' Hours are total hours, so a total of 25 h shows as "25:00:00".
        txtTotalTime.Text = System.Math.Floor(timeTotal.TotalHours).ToString("00") & timeTotal.ToString("\:mm\:ss")

        Try
            txtEditor.SelectionStart = cursorPos
            txtEditor.SelectionLength = selLen
        Catch ex As Exception

        End Try

        ' Cleared only after the new text is in place, so the TextChanged raised by the assignment
        ' above is ignored.
        _SetToTextBoxActive = False
    End Sub

    ''' <summary>
    ''' Parses txtEditor back into the master list for the property chosen in cmbEditor. The list is
    ''' first resized to the number of non-empty lines, then line n sets the property of item n. A
    ''' failing line colours the box red on white and parsing goes on with the next line. A failure
    ''' outside the per-line step colours it orange. Each run starts from black on white.
    ''' </summary>
    Private Sub TextToItemsNow()
        Dim propertyName As String = "FREQUENCY"

        txtEditor.Background = New SolidColorBrush(Colors.White)
        txtEditor.Foreground = New SolidColorBrush(Colors.Black)
        Try
            propertyName = DirectCast(cmbEditor.SelectedItem, ComboBoxItem).Tag.ToString.Replace("|", "")
        Catch ex As Exception

        End Try

        Try
            Dim txt As String = txtEditor.Text

            ' Line breaks and semicolons both act as separators, and empty entries are dropped.
            ' Blank lines therefore vanish, and "100;200" on one line counts as two lines.
            txt = txt.Replace(Environment.NewLine, ";")
            txt = txt.Replace(vbCr, ";")
            txt = txt.Replace(vbLf, ";")

            While txt.Contains(";;")
                txt = txt.Replace(";;", ";")
            End While

            Dim lines As New List(Of String)

            For Each value As String In txt.Split(New [Char]() {";"c})
                value = value.Trim

                If Not String.IsNullOrEmpty(value) Then lines.Add(value)
            Next

            ' Surplus items are removed from the end and missing ones appended as defaults. Each
            ' change raises the master list's CollectionChanged and schedules a subset rebuild.
            ' item ends as the last one removed or added, and that item is used for the scroll
            ' below.
            Dim item As FrequencyInterfaceLibrary.FrequencySet = Nothing

            'Resort List to exact size
            While FrequencyItemsAll.Count > lines.Count
                item = FrequencyItemsAll.Item(FrequencyItemsAll.Count - 1)
                FrequencyItemsAll.Remove(item)
            End While

            'Resort List to exact size
            While FrequencyItemsAll.Count < lines.Count
                item = New FrequencyInterfaceLibrary.FrequencySet
                FrequencyItemsAll.Add(item)
            End While

            'show last
            Try
                If item IsNot Nothing Then ItemControl1.ScrollIntoView(item)
            Catch ex As Exception

            End Try

            Dim idx As Integer = 0

            For Each strLine In lines

                Try
                    item = FrequencyItemsAll.Item(idx)

                    Select Case propertyName
                        Case "FREQUENCY" : item.Frequency = kHzMhzToHz(strLine)
                        ' "-" stands for items without an amplitude (not Mean/Peak): they keep theirs.
                        Case "AMPLITUDE" : If strLine <> "-" Then item.PowerPercent = myTrim(myVal(strLine), 0, 100)
                        ' Only the exact text "1" enables the envelope; anything else, "true"
                        ' included, disables it.
                        Case "ENVELOPE" : item.EnvelopeActive = If(strLine = "1", True, False)
                        Case "WOBBLE" : item.WobblePercent = myTrim(myVal(strLine), 0, 100)
                        Case "WAVEFORM"
                            Dim wvfMode As FrequencyInterfaceLibrary.WaveFormEnum = 0
                            ' A line such as "2 (name)" is cut to "2" and used as the number. A
                            ' name alone is title-cased, so "peak" becomes "Peak", and parsed by
                            ' name. If that parse fails, Enum.TryParse leaves wvfMode at 0, and 0
                            ' is assigned.
                            If strLine.Contains(" ") Then strLine = strLine.Split(" ")(0)
                            If IsNumeric(strLine) Then
                                wvfMode = CInt(strLine)
                            Else
                                strLine = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(strLine.ToLower)
                                System.Enum.TryParse(Of FrequencyInterfaceLibrary.WaveFormEnum)(strLine, wvfMode)
                            End If


                            item.WaveForm = wvfMode

                        Case "TIME"
                            Dim hours As String = ""
                            Dim minutes As String = ""
                            Dim seconds As String = ""

                            ' Two parts are read as minutes:seconds and three as
                            ' hours:minutes:seconds, so "1:02:03" gives 1 h 2 min 3 s. TimeSpan
                            ' accepts a minutes count above 59, which lets the "90:30" form
                            ' written by ItemsToTextNow fit.
                            If strLine.Split(":").Length = 2 Then
                                minutes = strLine.Split(":")(0)
                                seconds = strLine.Split(":")(1)
                            ElseIf strLine.Split(":").Length = 3 Then
                                hours = strLine.Split(":")(0)
                                minutes = strLine.Split(":")(1)
                                seconds = strLine.Split(":")(2)
                            End If

                            Dim myts As TimeSpan = New TimeSpan(myVal(hours, True), myVal(minutes, True), myVal(seconds, True))
                            item.Time = myts.Ticks

                        Case "MEASURE VALUE"
                            item.MeasureValuePercent = myTrim(myVal(strLine, True), 0, 100)

                    End Select
                Catch ex As Exception
                    txtEditor.Background = New SolidColorBrush(Colors.Red)
                    txtEditor.Foreground = New SolidColorBrush(Colors.White)
                End Try

                idx += 1
            Next

        Catch ex As Exception
            txtEditor.Background = New SolidColorBrush(Colors.Orange)
            txtEditor.Foreground = New SolidColorBrush(Colors.White)
        End Try

        RaisePropertyChanged("FrequencyItemsAll")

    End Sub

    Private Sub TmrSetToItems_Tick(sender As Object, e As EventArgs) Handles TmrSetToItems.Tick
        ' A keystroke sets the bar to 1, and it needs 50 steps of 2 to get past 99. The text is
        ' therefore parsed on about the 51st tick, roughly 2.5 s after the last edit.
        If ProgSetToItems.Value < 100 Then
            ProgSetToItems.Value += 2
        Else
            TmrSetToItems.Stop()
            ' If code is rewriting the text at that moment, this parse is skipped, not postponed.
            If _SetToTextBoxActive = False Then
                TextToItemsNow()
            End If
        End If
    End Sub
    Private Sub txtEditor_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtEditor.TextChanged

        ' Only text typed by the user gets here with the guard clear. Each keystroke resets the
        ' bar to 1 and restarts the countdown, so parsing waits for a pause in typing. With auto
        ' update off, the countdown is stopped and the bar stays at 1.
        If _SetToTextBoxActive = False Then

            ProgSetToItems.Value = 1

            TmrSetToItems.Stop()

            If _AllowAutoUpdate = True Then
                TmrSetToItems.Start()
            End If

        End If

    End Sub

    Private Sub btnAutoUpdate_Click(sender As Object, e As RoutedEventArgs) Handles btnAutoUpdate.Click
        ' Turning auto update on restarts the countdown from wherever the bar stands, so pending
        ' edits are parsed once it reaches 100. If the bar is already full, the next tick parses
        ' the current text at once. Turning it off stops the countdown and shows RectManuUpdate.
        _AllowAutoUpdate = Not _AllowAutoUpdate

        If _AllowAutoUpdate Then
            TmrSetToItems.Start()
            RectManuUpdate.Visibility = Windows.Visibility.Collapsed
        Else
            RectManuUpdate.Visibility = Windows.Visibility.Visible
            TmrSetToItems.Stop()
        End If
    End Sub

    Private Sub cmbEditor_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbEditor.SelectionChanged
        ' Regenerates the text for the newly chosen property. Text typed but not yet parsed is
        ' replaced.
        ItemsToText()
    End Sub

    ''' <summary>
    ''' Copies the card list's selection into IsSelected of each shown item: unselected items are
    ''' cleared in a first pass and selected ones set in a second. Items outside the subset keep
    ''' their flag. The button states are set through BeginInvoke, once the selection change has
    ''' been handled.
    ''' </summary>
    Private Sub ItemControl1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Try
            For i = 0 To FrequencyItems.Count - 1

                If Not ItemControl1.SelectedItems.Contains(FrequencyItems(i)) Then
                    FrequencyItems.Item(i).IsSelected = False
                End If

            Next

            For i = 0 To FrequencyItems.Count - 1
                If ItemControl1.SelectedItems.Contains(FrequencyItems(i)) Then
                    FrequencyItems.Item(i).IsSelected = True
                End If
            Next
        Catch ex As Exception

        End Try

        'update info
        Me.Dispatcher.BeginInvoke(Sub()
                                      btnRemove.IsEnabled = ItemControl1.SelectedItems.Count > 0
                                      btnClear.IsEnabled = ItemControl1.Items.Count > 0
                                  End Sub)
    End Sub

    Private Sub RunOnCollectionChange()

        ' Shows the busy marker and restarts the 2550 ms countdown, so a run fires only after the
        ' subset has been quiet that long.
        RectRunOnCollectionChange.Visibility = Windows.Visibility.Visible

        TmrRunOnCollectionChange.Stop()
        TmrRunOnCollectionChange.Start()

    End Sub

    ''' <summary>
    ''' Runs only when chkRunOnCollectionChange is checked and some shown item is selected.
    ''' GetRunButton is raised with item1 set to Nothing. A handler that fills it in supplies the
    ''' control to drive; leaving it Nothing means no run. The marker is hidden here unless a run
    ''' thread has taken over, and that thread hides it itself.
    ''' </summary>
    Private Sub RunOnCollectionChangeNow()

        Dim TaskStarted As Boolean = False

        If chkRunOnCollectionChange.IsChecked = True Then

            Try

                Dim item As FrequencyInterfaceLibrary.FrequencySet = Nothing
                item = FrequencyItems.Where(Function(FIt As FrequencyInterfaceLibrary.FrequencySet) FIt.IsSelected = True).FirstOrDefault
                If item IsNot Nothing Then

                    Dim item1 As JalraBex.clsNumericUpDownSingle = Nothing
                    RaiseEvent GetRunButton(item1)
                    If item1 IsNot Nothing Then
                        Dim mythread As New System.Threading.Thread(AddressOf RunOnCollectionChangeThread)
                        mythread.IsBackground = True
                        mythread.Name = "RunOnCollectionChangeThread"
                        mythread.Start(item1)
                        TaskStarted = True
                    End If

                End If
            Catch ex As Exception

            End Try
        End If

        If TaskStarted = False Then
            RectRunOnCollectionChange.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub


    ''' <summary>
    ''' Runs on a background thread so the two-second wait does not block the UI. Both value changes
    ''' go through Dispatcher.BeginInvoke because the control belongs to the UI thread: the value
    ''' goes to 0, then after 2000 ms to 1, and the marker is hidden.
    ''' </summary>
    Private Sub RunOnCollectionChangeThread(obj As Object)

        Dim item As JalraBex.clsNumericUpDownSingle = CType(obj, JalraBex.clsNumericUpDownSingle)
        Me.Dispatcher.BeginInvoke(Sub()
                                      item.Value = 0
                                  End Sub)

        System.Threading.Thread.Sleep(2000)

        Me.Dispatcher.BeginInvoke(Sub()
                                      item.Value = 1
                                      RectRunOnCollectionChange.Visibility = Windows.Visibility.Collapsed
                                  End Sub)

    End Sub

    Private Sub btnToggleBigView_Checked(sender As Object, e As RoutedEventArgs) Handles btnToggleBigView.Checked, btnToggleBigView.Unchecked
        UpdateExtendedView()
    End Sub

    Private Sub UpdateExtendedView()
        ' Restarting the 350 ms timer turns several requests in a row into one walk of the visual
        ' tree.
        TmrUpdateExtendedView.Stop()
        TmrUpdateExtendedView.Start()
    End Sub

    ''' <summary>
    ''' Sets ExtendedView on each ucFrequencySet found anywhere in the card list's visual tree to
    ''' the state of btnToggleBigView. Only cards whose visuals currently exist are reached.
    ''' </summary>
    Private Sub UpdateExtendedViewNow()

        Dim childs As List(Of DependencyObject) = GetChildsRekursiv(ItemControl1)

        For Each item In childs
            If TypeOf (item) Is FrequencyInterfaceLibrary.ucFrequencySet Then
                Dim Entry As FrequencyInterfaceLibrary.ucFrequencySet = CType(item, FrequencyInterfaceLibrary.ucFrequencySet)
                Entry.ExtendedView = btnToggleBigView.IsChecked.Value
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns a depth-first, post-order list: each node's descendants come before the node, and
    ''' Parent itself is the last entry. A node without children yields a one-element list.
    ''' </summary>
    Private Function GetChildsRekursiv(Parent As DependencyObject) As List(Of DependencyObject)
        Dim cnt As Integer = VisualTreeHelper.GetChildrenCount(Parent)
        Dim lst As New List(Of DependencyObject)

        If cnt > 0 Then
            For i = 0 To cnt - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(Parent, i)
                lst.AddRange(GetChildsRekursiv(child))
            Next
        End If
        lst.Add(Parent)

        Return lst
    End Function

    Private Sub ItemControl1_KeyDown(sender As Object, e As KeyEventArgs) Handles ItemControl1.KeyDown
        ' The Delete key removes the selected cards the same way btnRemove does.
        If e.Key = Key.Delete Then
            btnRemove_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs for both Checked and Unchecked. The self-assignment of FrequencyItems runs its setter,
    ''' which schedules a rebuild under the new filter and points the grid at the subset. Unchecking
    ''' trims the cards back to the cap on the next tick.
    ''' </summary>
    Private Sub chkShowAll_Checked(sender As Object, e As RoutedEventArgs) Handles chkShowAll.Checked, chkShowAll.Unchecked
        If chkShowAll.IsChecked Then
            _FilterShowAllActive = True
        Else
            _FilterShowAllActive = False
        End If

        FrequencyItems = FrequencyItems
    End Sub

    Private Sub MoreItemsExtendedGrid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles MoreItemsExtendedGrid.MouseLeftButtonDown
        ' Checking the box raises Checked, which runs chkShowAll_Checked.
        chkShowAll.IsChecked = True
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        cPrint.PrintControl(PublicChildGrid)
    End Sub

    Private Sub TmrUpdateExtendedView_Tick(sender As Object, e As EventArgs) Handles TmrUpdateExtendedView.Tick
        TmrUpdateExtendedView.Stop()
        UpdateExtendedViewNow()
    End Sub

    ''' <summary>
    ''' A release on the list without a preceding Item_MouseDown counts as a click on empty space
    ''' and clears selection and editing on all shown items. The flag is then reset for the next
    ''' click.
    ''' </summary>
    Private Sub ItemControl1_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles ItemControl1.MouseLeftButtonUp
        If _ItemsAreSelected = False Then
            For Each item As FrequencyInterfaceLibrary.FrequencySet In FrequencyItems
                item.IsSelected = False
                item.IsEditing = False
            Next
        End If
        _ItemsAreSelected = False
    End Sub

    Private Sub ItemControl1_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles ItemControl1.MouseRightButtonUp
        If _ItemsAreSelected = False Then

        End If
        _ItemsAreSelected = False
    End Sub

    Private Sub Item_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Marks that the press landed on an item; it runs before the list's mouse-up for the same
        ' click.
        _ItemsAreSelected = True
    End Sub

    ''' <summary>
    ''' LayoutUpdated fires many times, and the flag limits the restore to the first call. Only a
    ''' restored value of "1" changes a control. Setting IsChecked raises the Checked handlers, so
    ''' btnShowAsList_CheckedChanged stores its setting again and btnToggleBigView schedules an
    ''' extended-view update.
    ''' </summary>
    Private Sub PublicChildGrid_LayoutUpdated(sender As Object, e As EventArgs)
        If _MyLayoutUpdateNeeded = False Then
            _MyLayoutUpdateNeeded = True

            Dim strSetting As String

            Try
                UpdateExtendedView()

                strSetting = "0"
                If AppSettings.TryToRestoreSetting("EditorIsBigView", strSetting) Then
                    If strSetting = "1" Then btnToggleBigView.IsChecked = True
                End If

                If AppSettings.TryToRestoreSetting("EditorRunWhenSelected", strSetting) Then
                    If strSetting = "1" Then chkRunOnCollectionChange.IsChecked = True
                End If

                If AppSettings.TryToRestoreSetting("EditorListMode", strSetting) Then
                    If strSetting = "1" Then btnShowAsList.IsChecked = True
                End If

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Copies each item as one line of Name=value; pairs over all public properties found by
    ''' reflection, converted with TypeToString. A property whose read or conversion throws is left
    ''' out of its line.
    ''' </summary>
    Private Sub btnClipboardCopy(sender As Object, e As RoutedEventArgs)
        Try
            Dim sb As New System.Text.StringBuilder

            For Each it In FrequencyItemsAll
                For Each prop As System.Reflection.PropertyInfo In it.GetType.GetProperties
                    Dim strVal As String

                    Try
                        Dim objVal As Object = prop.GetValue(it, Nothing)
                        strVal = TB.Controls.modControls.TypeToString(objVal)
                        sb.Append(prop.Name & "=" & strVal & ";")
                    Catch ex As Exception

                    End Try

                Next
                sb.AppendLine()
            Next

            Clipboard.Clear()
            Clipboard.SetText(sb.ToString)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the master list with items read from the clipboard text. Line feeds become carriage
    ''' returns, so a CRLF yields an empty entry that is skipped. The list is cleared before
    ''' parsing, so if parsing stops on an exception, the items added so far remain.
    ''' </summary>
    Private Sub btnClipboardPaste(sender As Object, e As RoutedEventArgs)
        Try
            Dim strCB As String = Clipboard.GetText
            strCB = strCB.Replace(Microsoft.VisualBasic.vbLf, Microsoft.VisualBasic.vbCr)

            Me.FrequencyItemsAll.Clear()

            ' This header fragment marks a tabular form. The first non-empty line gives the
            ' property names separated by ";", and each later row is turned into Name=value; pairs
            ' by column position.
            If strCB.Contains("IsEditing;IsVisible;") Then
                Dim strOut As String = ""
                Dim propertyHeader As String = Nothing

                For Each strLine In strCB.Split(vbCr)
                    If Not String.IsNullOrEmpty(strLine) Then
                        If String.IsNullOrEmpty(propertyHeader) Then
                            propertyHeader = strLine
                        Else
                            For i = 0 To propertyHeader.Split(";").Length - 1
                                Dim propName As String
                                propName = propertyHeader.Split(";")(i)
                                Dim strVal As String
                                strVal = strLine.Split(";")(i)
                                strOut &= propName & "=" & strVal & ";"
                            Next
                            strOut &= vbNewLine
                        End If
                    End If
                Next

                strCB = strOut

            End If

            For Each strLine In strCB.Split(vbCr)

                If Not String.IsNullOrEmpty(strLine) Then

                    ' Each line is read in the first matching form: Name=value; pairs, a ";" list,
                    ' a ", " list, or a space-separated list.
                    If strLine.Contains("=") And strLine.Contains(";") Then

                        Try

                            Dim FrequencyItem As New FrequencyInterfaceLibrary.FrequencySet

                            For Each fMember In strLine.Split(";")
                                For Each prop As System.Reflection.PropertyInfo In FrequencyItem.GetType.GetProperties
                                    ' Property names match case-insensitively, and StringToType
                                    ' gets the item's current value as its default. A failing
                                    ' property is skipped while the rest still apply. The item is
                                    ' added only if its Frequency is above 0.
                                    If prop.Name.ToLower = fMember.Split("=")(0).ToLower Then
                                        Try
                                            Dim strValue As String = fMember.Split("=")(1)
                                            Dim defaultValue As Object = prop.GetValue(FrequencyItem, Nothing)
                                            Dim newValue As Object = TB.Controls.modControls.StringToType(strValue, defaultValue)
                                            prop.SetValue(FrequencyItem, newValue, Nothing)
                                        Catch ex As Exception
                                            FrequencyItem.ToString()
                                        End Try
                                    End If
                                Next
                            Next

                            If FrequencyItem.Frequency > 0 Then Me.FrequencyItemsAll.Add(FrequencyItem)
                        Catch ex As Exception

                        End Try


                    ElseIf strLine.Contains(";") Then
                        ' The ";" list keeps any value above 0 after kHzMhzToHz. The comma and
                        ' space lists below fall back to myVal when that gives 0, and keep only
                        ' values above 1000.
                        For Each strFrequency In strLine.Split(";")
                            Dim frequency As Single = modMath.kHzMhzToHz(strFrequency)

                            If frequency > 0 Then
                                Dim item As New FrequencyInterfaceLibrary.FrequencySet()
                                item.Frequency = frequency
                                FrequencyItemsAll.Add(item)
                            End If
                        Next
                    ElseIf strLine.Contains(", ") Then
                        For Each strFrequency In strLine.Split(",")
                            Dim frequency As Single = modMath.kHzMhzToHz(strFrequency)
                            If frequency = 0 Then frequency = modMath.myVal(strFrequency, True)

                            If frequency > 1000 Then
                                Dim item As New FrequencyInterfaceLibrary.FrequencySet()
                                item.Frequency = frequency
                                FrequencyItemsAll.Add(item)
                            End If
                        Next
                    Else
                        For Each strFrequency In strLine.Split(" ")
                            Dim frequency As Single = modMath.kHzMhzToHz(strFrequency)
                            If frequency = 0 Then frequency = modMath.myVal(strFrequency, True)

                            If frequency > 1000 Then
                                Dim item As New FrequencyInterfaceLibrary.FrequencySet()
                                item.Frequency = frequency
                                FrequencyItemsAll.Add(item)
                            End If
                        Next
                    End If

                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAddNewItem(sender As Object, e As RoutedEventArgs)
        btnAdd_Click(Nothing, Nothing)
    End Sub

    Private Sub TmrUpdateFrequencyItems_Tick(sender As Object, e As EventArgs) Handles TmrUpdateFrequencyItems.Tick
        TmrUpdateFrequencyItems.Stop()
        UpdateFrequencyItemsNow()
    End Sub

    Private Sub TmrRunOnCollectionChange_Tick(sender As Object, e As EventArgs) Handles TmrRunOnCollectionChange.Tick
        TmrRunOnCollectionChange.Stop()
        RunOnCollectionChangeNow()
    End Sub

    ''' <summary>
    ''' Click is raised by user interaction, not by setting IsChecked in code, so the restore in
    ''' PublicChildGrid_LayoutUpdated does not write the setting back.
    ''' </summary>
    Private Sub chkRunOnCollectionChange_Click(sender As Object, e As RoutedEventArgs) Handles chkRunOnCollectionChange.Click
        Dim strMode As String
        If chkRunOnCollectionChange.IsChecked Then
            strMode = "1"
        Else
            strMode = "0"
        End If

        AppSettings.StoreSetting("EditorRunWhenSelected", strMode)
    End Sub

    Private Sub btnToggleBigView_Click(sender As Object, e As RoutedEventArgs) Handles btnToggleBigView.Click
        Dim strMode As String
        If btnToggleBigView.IsChecked Then
            strMode = "1"
        Else
            strMode = "0"
        End If

        ' Stored for PublicChildGrid_LayoutUpdated to restore; as with the run checkbox, only user
        ' clicks reach this handler.
        AppSettings.StoreSetting("EditorIsBigView", strMode)
    End Sub


    Private Sub txtTimer_KeyDown(sender As Object, e As KeyEventArgs) Handles txtTimer.KeyDown
        If e.Key = Key.Enter Then
            ' Moving focus away raises txtTimer_LostFocus, which applies the typed time.
            TimeGrid.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Applies the typed duration to every item in the master list. Commas, dots and spaces all
    ''' count as ":". A single number is taken as minutes, two parts as minutes and seconds, and
    ''' three as hours, minutes and seconds. Any other count of parts leaves all three at "0". The
    ''' background is reset even when parsing fails.
    ''' </summary>
    Private Sub txtTimer_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtTimer.LostFocus
        Try

            Dim strTimer As String = Me.txtTimer.Text
            strTimer = strTimer.Trim
            strTimer = strTimer.Replace(",", ":")
            strTimer = strTimer.Replace(".", ":")
            strTimer = strTimer.Replace(" ", ":")

            Dim strH As String = "0"
            Dim strM As String = "0"
            Dim strS As String = "0"

            If strTimer.Split(":").Length = 1 Then
                strM = strTimer
            ElseIf strTimer.Split(":").Length = 2 Then
                strM = strTimer.Split(":")(0)
                strS = strTimer.Split(":")(1)
            ElseIf strTimer.Split(":").Length = 3 Then
                strH = strTimer.Split(":")(0)
                strM = strTimer.Split(":")(1)
                strS = strTimer.Split(":")(2)
            End If

            Dim mh As Integer = CInt(modMath.myVal(strH))
            Dim mm As Integer = CInt(modMath.myVal(strM))
            Dim ms As Integer = CInt(modMath.myVal(strS))

            Dim ts As New TimeSpan(mh, mm, ms)

            For Each it In FrequencyItemsAll
                it.Time = ts.Ticks
            Next

        Catch ex As Exception

        End Try

        Me.txtTimer.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 255, 255))
    End Sub

    Private Sub Image_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Called with no sender and no event data, so the selection-copy step is skipped and only
        ' the text refresh and the shared-time display run.
        Item_PropertyChanged(Nothing, Nothing)
    End Sub

    Private Sub txtTimer_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtTimer.GotFocus
        ' This tint marks the box as being edited; txtTimer_LostFocus sets it back to white.
        Me.txtTimer.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 220, 200))

    End Sub

    ''' <summary>
    ''' Clearing the card selection runs ItemControl1_SelectionChanged, which clears IsSelected on
    ''' visible items before the grid takes over. The grid is then rebound to the full list.
    ''' </summary>
    Private Sub btnShowAsList_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles btnShowAsList.Checked, btnShowAsList.Unchecked

        Me.ItemControl1.SelectedIndex = -1
        Me.dgv1.ItemsSource = Me.FrequencyItemsAll
        Dim strVal As String = "0"
        If btnShowAsList.IsChecked Then strVal = "1"
        ' Read back by PublicChildGrid_LayoutUpdated, which checks btnShowAsList when the value is
        ' "1".
        AppSettings.StoreSetting("EditorListMode", strVal)
    End Sub

    Private Sub dgv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgv1.SelectionChanged
        ' In list mode, the grid's selection sets IsSelected for every item in the master list,
        ' items beyond the card cap included. The copy loop in Item_PropertyChanged then reaches
        ' them as targets.
        If btnShowAsList.IsChecked = True Then
            For Each item In FrequencyItemsAll
                If Me.dgv1.SelectedItems.Contains(item) Then
                    item.IsSelected = True
                Else
                    item.IsSelected = False
                End If
            Next
        End If

    End Sub
End Class
