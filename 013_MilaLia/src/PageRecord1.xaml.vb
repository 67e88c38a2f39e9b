' Edits the list of Snapshot entries that make up one recorded script. The script shown is the one
' at Application.cStatic.SelectedScriptIndex, and the grid dgv1 binds straight to its
' SnapshotItems collection, so every insert, remove or move here changes the script in place. The
' add buttons call SetRowIndexToLScript first to clamp the script index and find the insert
' position after the selected row. UpdateView rebinds the grid, the title area, the icon and the
' event list on load, on refresh and whenever the shared cStatic object raises PropertyChanged.
' Several handlers swallow exceptions silently, while the take-snapshot, add and save handlers
' show the message.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports MilaLia.TB.Imaging

''' <summary>
''' Interaction logic for PageRecord1.xaml
''' </summary>
Public Class PageRecord1
    Implements System.ComponentModel.INotifyPropertyChanged

    Dim cPlayRecord As New clsPlayRecord
    Private WithEvents Nav As NavigationService

    ''' <summary>
    ''' Default text for the pause prompt, replaced by whatever non-empty value the user last typed.
    ''' </summary>
    Dim _LastDelay As String = "1000"
    Dim _LastMessage As String = ""
    ''' <summary>
    ''' Created on the first icon click and reused after that.
    ''' </summary>
    Dim dlgOpen As System.Windows.Forms.OpenFileDialog = Nothing

    ' declared with the "Event" keyword to conform to .NET conventions
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Marked as "protected" for conformance to MVVM design patterns
    ''' </summary>
    ''' <param name="name"></param>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' WithEvents makes cStat_PropertyChanged run UpdateView for every change the shared object
    ''' reports, so assigning cStatic is what attaches that handler.
    ''' </summary>
    Private WithEvents cStat As clsStatic
    Public Property cStatic() As clsStatic
        Get
            Return cStat
        End Get
        Set(ByVal value As clsStatic)
            cStat = value
            Me.RaisePropertyChanged("cStatic")
        End Set
    End Property

    Private Sub PageRecord1_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Both fields come from the application-wide object before UpdateView binds the controls.
        Nav = Application.cStatic.NavigationService
        cStatic = Application.cStatic
        UpdateView()
    End Sub

    ''' <summary>
    ''' On success the selection moves down one row, btnAddDelay_Click prompts for a pause and
    ''' inserts it after that row, then the selection moves down again. The second move happens even
    ''' if the pause prompt is cancelled.
    ''' </summary>
    Private Sub btnTakeSnapshop_Click(sender As Object, e As RoutedEventArgs) Handles btnTakeSnapshop.Click
        Try
            Dim Idx = SetRowIndexToLScript()
            If cPlayRecord.AddPropertiesFromSettingsManager(Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems, Idx) Then
                dgv1.SelectedIndex += 1
                Idx = SetRowIndexToLScript()
                btnAddDelay_Click(Nothing, Nothing)
                dgv1.SelectedIndex += 1
                Idx = SetRowIndexToLScript()
                ' Scrolling has its own Try so that a failure here shows no message.
                Try
                    dgv1.ScrollIntoView(dgv1.SelectedItem)
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid selection into the script's SnapshotIndex and returns it, or the last item
    ''' index when nothing is selected. Example: no selection and 5 items gives 4, so callers
    ''' inserting at Idx + 1 append at 5; an empty list gives -1, so they insert at 0.
    ''' </summary>
    Private Function SetRowIndexToLScript() As Integer
        ' Keeps the script index inside the list if scripts were removed. An empty LScripts still
        ' yields -1 and throws on the next line.
        Application.cStatic.SelectedScriptIndex = Math.Min(Application.cStatic.SelectedScriptIndex, Application.cStatic.LScripts.Count - 1)
        Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotIndex = dgv1.SelectedIndex
        Dim Idx As Integer = -1
        Idx = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotIndex
        If Idx < 0 Then Idx = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Count - 1
        Return Idx
    End Function

    ''' <summary>
    ''' Unlike the other add buttons, this uses SelectedIndex + 1 directly, so with no selection
    ''' (-1) the event goes to the top of the list. With no event selected, Ev is Nothing, the
    ''' exception is swallowed and nothing is added.
    ''' </summary>
    Private Sub btnAddEvent_Click(sender As Object, e As RoutedEventArgs) Handles btnAddEvent.Click
        Try
            Dim sn As New Snapshot
            Dim Ev As clsEventItem = lstEvents.SelectedItem
            sn.Title = Ev.Title
            ' Titles that already start with "#" are stored unchanged. All others get the
            ' "PluginKey|#EVENT#" prefix that playback needs.
            If Not Ev.Title.StartsWith("#") Then
                sn.PropList.Add(Ev.PluginKey & "|#EVENT#" & Ev.Title & "=" & Ev.ValueString)
            Else
                sn.PropList.Add(Ev.Title & "=" & Ev.ValueString)

            End If
            Dim NewIdx As Integer = dgv1.SelectedIndex + 1
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Insert(NewIdx, sn)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnDeleteEntry_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteEntry.Click
        Try
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Remove(dgv1.SelectedItem)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any property change on the shared object rebuilds the whole view, not only the one that
    ''' changed.
    ''' </summary>
    Private Sub cStat_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles cStat.PropertyChanged
        UpdateView()
    End Sub
    Private Sub UpdateView()
        ' A failure in one of these three bindings skips the rest of this block, but the event
        ' list below is still refreshed.
        Try
            dgv1.ItemsSource = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems
            EditTitleGrid.DataContext = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            imgIcon.Source = ucToolbarToggle.ImageStringToImageSource(Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).IconString)
        Catch ex As Exception

        End Try

        Try
            ' The event list is refreshed through cPlayRecord before it is rebound.
            cPlayRecord.UpdateEventList(cStat.LEvents)
            lstEvents.ItemsSource = cStatic.LEvents
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            ' A False result and an exception are reported separately.
            If Not Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SaveToFile() Then MessageBox.Show("#Error saving script")
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Removing and reinserting clears the grid selection, so SetIndex reselects the moved item.
    ''' Example: the item at 3 is reinserted at 2, while the first row stays at 0.
    ''' </summary>
    Private Sub btnUp_Click(sender As Object, e As RoutedEventArgs) Handles btnUp.Click
        Try
            Dim sn As Snapshot = dgv1.SelectedItem
            If sn Is Nothing Then Exit Sub
            Dim Inx As Integer = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.IndexOf(sn)
            Dim NewIndex As Integer = Math.Max(0, Inx - 1)
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Remove(sn)
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Insert(NewIndex, sn)
            ' Invoke is used when the call does not come from the grid's dispatcher thread.
            If dgv1.Dispatcher.CheckAccess = False Then
                dgv1.Dispatcher.Invoke(Sub() SetIndex(NewIndex))
            Else
                SetIndex(NewIndex)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub SetIndex(ByVal NewIndex As Integer)
        Try
            dgv1.SelectedIndex = NewIndex
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' NewIndex is computed while the item is still in the list. Example: with 5 items, the item at
    ''' 2 goes to 3. The item at 4 gets Min(4, 5) = 4, which after removal equals the new Count, so
    ''' it is appended and stays last.
    ''' </summary>
    Private Sub btnDown_Click(sender As Object, e As RoutedEventArgs) Handles btnDown.Click
        Try
            Dim sn As Snapshot = dgv1.SelectedItem
            If sn Is Nothing Then Exit Sub
            Dim Inx As Integer = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.IndexOf(sn)
            Dim NewIndex As Integer = Math.Min(Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Count - 1, Inx + 1)
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Remove(sn)
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Insert(NewIndex, sn)
            If dgv1.Dispatcher.CheckAccess = False Then
                dgv1.Dispatcher.Invoke(Sub() SetIndex(NewIndex))
            Else
                SetIndex(NewIndex)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnRefreshEvents_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshEvents.Click
        UpdateView()
    End Sub

    ''' <summary>
    ''' Has no Handles clause. The sender must be a Button whose Tag holds the row's Snapshot, and
    ''' that snapshot is passed to LoadPropertiesToSettingsManager with False.
    ''' </summary>
    Private Sub btnPlaySnap_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim sn As Snapshot = CType(DirectCast(sender, Button).Tag, Snapshot)
            cPlayRecord.LoadPropertiesToSettingsManager(sn, False)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Nav_Navigated(sender As Object, e As NavigationEventArgs) Handles Nav.Navigated
    End Sub

    Private Sub Nav_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles Nav.Navigating
    End Sub

    ''' <summary>
    ''' The prompt starts with the last message. An empty result, which includes cancelling, adds
    ''' nothing.
    ''' </summary>
    Private Sub btnAddMessage_Click(sender As Object, e As RoutedEventArgs) Handles btnAddMessage.Click
        Try
            Dim Idx = SetRowIndexToLScript()
            Dim Msg As String = InputBox("Type message: ", "Add message", _LastMessage)
            If Not String.IsNullOrEmpty(Msg) Then
                _LastMessage = Msg
                Dim sn As New Snapshot
                sn.Title = "Message"
                sn.PropList.Add("#SYSTEM#|Message=" & Msg)
                Dim sn2st As New SnapshotToStringConverter
                ' Description is filled from PropList through the converter, since this entry is
                ' built by hand rather than recorded.
                sn.Description = CType(sn2st.Convert(sn.PropList, GetType(String), Nothing, Nothing), String)
                Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Insert(Idx + 1, sn)
                Idx = SetRowIndexToLScript()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnAddDelay_Click(sender As Object, e As RoutedEventArgs) Handles btnAddDelay.Click
        Try
            Dim Idx = SetRowIndexToLScript()
            ' The value is stored as typed, with no check that it is a number.
            Dim DelayString As String = InputBox("Pause time [Milliseconds]: ", "Add pause", _LastDelay)
            If Not String.IsNullOrEmpty(DelayString) Then
                _LastDelay = DelayString
                Dim sn As New Snapshot
                sn.Title = "Delay"
                sn.PropList.Add("#SYSTEM#|DelayMs=" & DelayString)
                Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Insert(Idx + 1, sn)
                Idx = SetRowIndexToLScript()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnAddGoto_Click(sender As Object, e As RoutedEventArgs) Handles btnAddGoto.Click
        Try
            Dim Idx = SetRowIndexToLScript()
            ' The typed ID goes into both the title and the GotoKey property without checks.
            Dim GoToString As String = InputBox("Type the ID of row to go: ", "Add GoTo", "")
            If Not String.IsNullOrEmpty(GoToString) Then
                Dim sn As New Snapshot
                sn.Title = "GoTo " & GoToString
                sn.PropList.Add("#SYSTEM#|GotoKey=" & GoToString)
                Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Insert(Idx + 1, sn)
                Idx = SetRowIndexToLScript()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the grid selection into each Snapshot's IsItemSelected flag, clearing rows that were
    ''' deselected before marking the new ones.
    ''' </summary>
    Private Sub dgv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgv1.SelectionChanged
        Try
            If e.RemovedItems IsNot Nothing Then
                For Each sn As Snapshot In e.RemovedItems
                    sn.IsItemSelected = False
                Next
            End If
            If e.AddedItems IsNot Nothing Then
                For Each sn As Snapshot In e.AddedItems
                    sn.IsItemSelected = True
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Has no Try, so errors in loading or scaling reach the caller.
    ''' </summary>
    Private Sub btnIcon_Click(sender As Object, e As RoutedEventArgs) Handles btnIcon.Click


        If dlgOpen Is Nothing Then
            dlgOpen = New System.Windows.Forms.OpenFileDialog()
            dlgOpen.Filter = "Images|*.png;*.jpg"
            dlgOpen.FilterIndex = 0
        End If

        If dlgOpen.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim bmp As System.Drawing.Bitmap = modImaging.LoadBitmapWithoutLock(dlgOpen.FileName, True)
            ' Rescales with argument 50 and repeats until both sides are at most 256 pixels,
            ' disposing each replaced bitmap.
            Do
                If bmp.Width <= 256 And bmp.Height <= 256 Then Exit Do
                Dim scaled As System.Drawing.Bitmap = modImaging.CreateReScaledImage(bmp, 50)
                bmp.Dispose()
                bmp = scaled
            Loop
            ' The icon is kept as Base64 PNG text in IconString, which ImageStringToImageSource
            ' turns back into an image below.
            Dim Bild As String = Convert.ToBase64String(modImaging.BitmapToArray(bmp, System.Drawing.Imaging.ImageFormat.Png))
            bmp.Dispose()
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).IconString = Bild
        Else
            Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).IconString = ""
            MessageBox.Show("Icon deleted")
        End If
        imgIcon.Source = ucToolbarToggle.ImageStringToImageSource(Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).IconString)
    End Sub

End Class
