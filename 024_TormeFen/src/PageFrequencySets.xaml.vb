' Shows a user's stored frequency sets in a grid and lets the operator capture the current
' application or SOLRATIX frequency list as a new set, save, print the grid, and send a stored set
' back to be loaded. Changes to either shared frequency list, additions and the page load all go
' through RefreshItems, which restarts a pair of DispatcherTimers so that a burst of changes ends
' in a single RefreshItemsNow call that rebinds the grid. The enabled state of btnSave serves as
' the unsaved-changes flag: edits, additions and Delete key presses enable it, a successful save
' disables it, and Back asks for confirmation while it is on. Public methods that touch controls
' re-post themselves to the Dispatcher when called from another thread.
Imports FrequencyInterfaceLibrary
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports PrintProcessing
Imports Microsoft.Win32
Imports FrequencyInterfaceLibrary.Helper.FrequencyHelper
Imports TB_Language_Editor.TB.SystemMain.Language

Public Class PageFrequencySets
    ''' <summary>
    ''' These hold the same collection objects as cStatic's two shared lists once RefreshItemsNow
    ''' assigns them. Because they are WithEvents, each assignment moves the CollectionChanged
    ''' handlers to the assigned collection.
    ''' </summary>
    Private WithEvents ItemsApplication As ObservableCollection(Of FrequencySet)
    Private WithEvents ItemsSolratix As ObservableCollection(Of FrequencySet)
    ''' <summary>
    ''' TmrUpdate1 and TmrUpdate2 form the two-stage refresh delay, and TmrHideLoad ends the load
    ''' indication five seconds after a set is loaded.
    ''' </summary>
    Private WithEvents TmrUpdate1, TmrUpdate2, TmrHideLoad As DispatcherTimer

    ''' <summary>
    ''' Grid model taken from the database user in RefreshItemsNow, or an empty model when that user
    ''' is not found.
    ''' </summary>
    Private WithEvents Items As SimpleDataViewModels
    Dim cPrint As New clsPrint
    ''' <summary>
    ''' Set by the add methods so the next refresh selects the newly added last row instead of
    ''' restoring the remembered index.
    ''' </summary>
    Dim _NextScrollToEnd As Boolean
    ' LANGUAGE-Strings
    Private MsgBoxProceedWithoutSavingData As String = "Data not saved. Proceed without saving data?"
    ' END LANGUAGE-Strings

    Private ucW As ucCircleProgress = Nothing

    Sub New()
        ' Initialisiert das Fenster
        InitializeComponent()

        TmrUpdate1 = New DispatcherTimer
        ' A short first delay serves the refresh after load. TmrUpdate1_Tick lengthens it to 100
        ' ms for every later refresh.
        TmrUpdate1.Interval = TimeSpan.FromMilliseconds(6)

        TmrUpdate2 = New DispatcherTimer
        TmrUpdate2.Interval = TimeSpan.FromMilliseconds(150)

        TmrHideLoad = New DispatcherTimer
        TmrHideLoad.Interval = TimeSpan.FromMilliseconds(5000)
        btnSave.IsEnabled = False
    End Sub
    ''' <summary>
    ''' First stage: it starts the page spinner and hands off to TmrUpdate2. RefreshItems restarts
    ''' TmrUpdate1 on every call, so three changes 30 ms apart give one tick about 100 ms after the
    ''' last change.
    ''' </summary>
    Private Sub TmrUpdate1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmrUpdate1.Tick
        TmrUpdate1.Interval = TimeSpan.FromMilliseconds(100)
        TmrUpdate1.Stop()
        WaitForLoad1.CircleColor = New SolidColorBrush(Color.FromArgb(70, 240, 100, 0))
        WaitForLoad1.Run = True
        TmrUpdate2.Stop()
        TmrUpdate2.Start()
    End Sub
    ''' <summary>
    ''' Second stage, 150 ms later: it rebuilds the view, then stops the spinner. RefreshItems also
    ''' stops this timer, so a change during the wait postpones the rebuild.
    ''' </summary>
    Private Sub TmrUpdate2_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmrUpdate2.Tick
        TmrUpdate2.Stop()
        RefreshItemsNow()
        WaitForLoad1.Run = False
    End Sub
    ''' <summary>
    ''' Any add, remove or reset in the shared list schedules a refresh so the counts and titles
    ''' follow it.
    ''' </summary>
    Private Sub ItemsApplication_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles ItemsApplication.CollectionChanged
        RefreshItems()
    End Sub
    Private Sub ItemsSolratix_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles ItemsSolratix.CollectionChanged
        RefreshItems()
    End Sub

    Private Sub btnAddApplication_Click(sender As Object, e As RoutedEventArgs) Handles btnAddApplication.Click
        AddApplication()
    End Sub
    ''' <summary>
    ''' Stores the current application list as a new set on the user being shown. Off the UI thread
    ''' it re-queues itself with BeginInvoke and returns at once, so the set is added later, not
    ''' before the call returns.
    ''' </summary>
    Public Sub AddApplication()
        ' Fügt der Liste einen Frequenzsatz hinzu.

        If Not Me.Dispatcher.CheckAccess() Then
            Dim d As New NoArgDelegate(AddressOf AddApplication) ' Invoke this function again.
            Me.Dispatcher.BeginInvoke(d)
        Else
            Try

                Dim i As SimpleDataViewModel = New SimpleDataViewModel

                ' The set receives the result of CloneCollection instead of the shared collection
                ' object that keeps changing.
                i.FrequencyItems = FrequencyInterfaceLibrary.Helper.FrequencyHelper.CloneCollection(cStatic.FrequencyItemsApplication)

                i.DateCreated = DateTime.Now
                ' RefreshItemsNow fills this box with the first item's Title note, the current
                ' time, or an empty string when the list is empty.
                i.Title = txtApplicationTitle.Text
                ' Handlers may assign the ByRef value; VB copies it back into the SoftwareTitle
                ' property after the event returns.
                RaiseEvent GetSoftwareTitle(i.SoftwareTitle)

                cStatic.UserItemForDetailPage.FrequencyModels.Items.Add(i)
                EnableSave()
                _NextScrollToEnd = True
                RefreshItems()
            Catch ex As Exception
                MessageBox.Show("#Error 91093:" & ex.Message)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' DeleteOld is true when the Delete key was pressed in the grid since the last save; the
    ''' stored file is then removed before saving.
    ''' </summary>
    Public Sub SaveUserData(DeleteOld As Boolean)
        ' Speichert Messwerte

        If Not Me.Dispatcher.CheckAccess() Then
            Dim d As New BoolArgDelegate(AddressOf SaveUserData) ' Invoke this function again.
            Me.Dispatcher.BeginInvoke(d, {DeleteOld})
        Else
            Try

                ' A failed delete is swallowed so the save still proceeds.
                Try
                    If DeleteOld Then
                        If cStatic.UserItemForDetailPage.fi IsNot Nothing Then
                            If cStatic.UserItemForDetailPage.fi.Exists Then cStatic.UserItemForDetailPage.fi.Delete()
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' If Save throws, the catch below skips the next line, so btnSave stays enabled
                ' and the page still counts as unsaved.
                cStatic.UserItemForDetailPage.Save()
                ' Disabled only after a successful save, so Back no longer warns once saved.
                btnSave.IsEnabled = False

                ' Stop before Begin restarts the saved animation from its start when saving twice
                ' in quick succession.
                Dim sb As Media.Animation.Storyboard = SaveGrid.FindResource("stSaved")
                sb.Stop()
                sb.Begin()
            Catch ex As Exception
                MessageBox.Show("#Error 91094:" & ex.Message)
            End Try
        End If

    End Sub


    Private Sub btnAddSolratix_Click(sender As Object, e As RoutedEventArgs) Handles btnAddSolratix.Click
        AddSolratix()
    End Sub

    Public Event GetSoftwareTitle(ByRef value As String)
    ''' <summary>
    ''' Works like AddApplication but for the SOLRATIX list, and the new set is tagged.
    ''' </summary>
    Public Sub AddSolratix()
        ' Fügt der Liste einen Frequenzsatz hinzu.

        If Not Me.Dispatcher.CheckAccess() Then
            Dim d As New NoArgDelegate(AddressOf AddSolratix) ' Invoke this function again.
            Me.Dispatcher.BeginInvoke(d)
        Else
            Try

                Dim i As SimpleDataViewModel = New SimpleDataViewModel

                i.FrequencyItems = FrequencyInterfaceLibrary.Helper.FrequencyHelper.CloneCollection(cStatic.FrequencyItemsSolratix)

                i.DateCreated = DateTime.Now
                i.Title = txtSolratixTitle.Text
                ' LoadFrequencies and the Append button use this tag to send the set to the SOLRATIX
                ' side.
                i.AddTag("SOLRATIX")
                RaiseEvent GetSoftwareTitle(i.SoftwareTitle)
                cStatic.UserItemForDetailPage.FrequencyModels.Items.Add(i)
                EnableSave()
                _NextScrollToEnd = True
                RefreshItems()
            Catch ex As Exception
                MessageBox.Show("#Error 91093:" & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Posted to the Dispatcher so it can be called from any thread; the button becomes enabled on
    ''' a later dispatcher pass, not at once.
    ''' </summary>
    Private Sub EnableSave()
        Me.Dispatcher.BeginInvoke(Sub() btnSave.IsEnabled = True)
    End Sub

    ''' <summary>
    ''' Ending a row edit marks the page as unsaved.
    ''' </summary>
    Private Sub dgv_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs) Handles dgv.RowEditEnding
        Try
            EnableSave()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        cPrint.PrintControl(dgv)
    End Sub
 
    ''' <summary>
    ''' An enabled btnSave means unsaved changes. Cancel keeps the user on the page, and OK goes
    ''' back without saving.
    ''' </summary>
    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        If btnSave.IsEnabled Then
            If MessageBox.Show(MsgBoxProceedWithoutSavingData, "", MessageBoxButton.OKCancel) = System.Windows.MessageBoxResult.Cancel Then
                Exit Sub
            End If
            cStatic.NavigationService.GoBack()
        Else
            cStatic.NavigationService.GoBack()
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        ProgSave.Visibility = Visibility.Visible
        ' DeleteOld is cleared after the call returns, whatever the save outcome.
        SaveUserData(DeleteOld)
        DeleteOld = False
    End Sub

    ''' <summary>
    ''' Ends the load indication started by LoadFrequencies by restoring the cursor and stopping
    ''' both spinners, which lets LoadFrequencies accept a new request.
    ''' </summary>
    Private Sub TmrHideLoad_Tick(sender As Object, e As EventArgs) Handles TmrHideLoad.Tick
        TmrHideLoad.Stop()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        WaitForLoad1.Run = False
        If ucW IsNot Nothing Then ucW.Run = False
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgv.SelectionChanged
        ' An index of -1 means no selection; it is ignored so that clearing the grid does not
        ' overwrite the remembered row.
        If dgv.SelectedIndex > -1 Then cStatic.UserItemForDetailPage.LastSelectedApplicationIndex = dgv.SelectedIndex
    End Sub

    Private DeleteOld As Boolean
    ''' <summary>
    ''' A Delete key press marks the page unsaved and makes the next save remove the stored file
    ''' first.
    ''' </summary>
    Private Sub dgv_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles dgv.PreviewKeyDown
        If e.Key = Input.Key.Delete Then
            DeleteOld = True
            EnableSave()
        End If
    End Sub

#Region "RefreshItems"
    ''' <summary>
    ''' Refresh Items
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshItems()

        ' Only schedules the refresh. The toolbar stays disabled until RefreshItemsNow finishes,
        ' so no set can be added against titles that have not been refreshed.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        TmrUpdate2.Stop()
        TmrUpdate1.Stop()
        TmrUpdate1.Start()
        AddingToolbar.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Refresh Items NOW! Wait as short as possible.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshItemsNow()

        Try
            ' Reassigning the WithEvents fields attaches the change handlers to whatever
            ' collection objects cStatic now holds.
            ItemsApplication = cStatic.FrequencyItemsApplication
            ItemsSolratix = cStatic.FrequencyItemsSolratix
            txtApplicationItemCount.Text = cStatic.FrequencyItemsApplication.Count.ToString
            ' With three items and a Title note "X" on the first, the box shows "X"; without the
            ' note it keeps the current time; with zero items it is emptied below.
            txtApplicationTitle.Text = Date.Now.ToString
            If cStatic.FrequencyItemsApplication.Count > 0 Then
                If cStatic.FrequencyItemsApplication(0).Notes.ContainsKey("Title") Then
                    txtApplicationTitle.Text = cStatic.FrequencyItemsApplication(0).Notes("Title")
                End If
            End If
            If cStatic.FrequencyItemsApplication.Count = 0 Then
                txtApplicationTitle.Text = ""
            End If

            txtSolratixItemCount.Text = cStatic.FrequencyItemsSolratix.Count.ToString

            ' The SOLRATIX side defaults to the literal text instead of the time, and is emptied
            ' when the list is empty.
            txtSolratixTitle.Text = "SOLRATIX"
            If cStatic.FrequencyItemsSolratix.Count > 0 Then
                If cStatic.FrequencyItemsSolratix(0).Notes.ContainsKey("Title") Then
                    txtSolratixTitle.Text = cStatic.FrequencyItemsSolratix(0).Notes("Title")
                End If
            End If
            If cStatic.FrequencyItemsSolratix.Count = 0 Then
                txtSolratixTitle.Text = ""
            End If

            ' The user is re-read from the database by Id; if none is found, the grid shows an
            ' empty model.
            Dim ui As UserInfo2014ViewModelItem = cStatic.Database.UserById(cStatic.UserItemForDetailPage.Id)
            If ui IsNot Nothing Then
                Try
                    ' Errors while binding ProgSave are ignored so the grid still gets its items.
                    ProgSave.DataContext = ui._FrequencyModels
                Catch ex As Exception

                End Try

                Items = ui.FrequencyModels
            Else
                Items = New SimpleDataViewModels
            End If

            dgv.ItemsSource = Items.Items
            Try
                ' After an add to a grid of 4 rows there are 5, so index 4 is selected and the
                ' flag is cleared; otherwise the remembered index is restored.
                If Not _NextScrollToEnd Then
                    dgv.SelectedIndex = cStatic.UserItemForDetailPage.LastSelectedApplicationIndex
                Else
                    dgv.SelectedIndex = dgv.Items.Count - 1
                    _NextScrollToEnd = False
                End If

                If dgv.SelectedItem IsNot Nothing Then dgv.ScrollIntoView(dgv.SelectedItem)
                dgv.Focus()
            Catch ex As Exception

            End Try
        Catch ex As Exception
            MessageBox.Show("#Error 91092:" & ex.Message)
        End Try

        ' Reached after a caught error too, so the toolbar and the cursor are restored in that
        ' case as well.
        AddingToolbar.IsEnabled = True
        Me.Cursor = Nothing
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

#End Region

#Region "LoadFrequencies"
    ''' <summary>
    ''' Each row button carries its SimpleDataViewModel in Tag.
    ''' </summary>
    Private Sub btnLoadFrequencies_Click(sender As Object, e As RoutedEventArgs)
        Dim Btn As Button = sender
        Dim i As SimpleDataViewModel = Btn.Tag
        LoadFrequencies(i, Btn)

    End Sub

    ''' <summary>
    ''' Builds a temporary set: clones of the stored set, with the current shared list of the same
    ''' side inserted in front.
    ''' </summary>
    Private Sub btnAppendFrequencies_Click(sender As Object, e As RoutedEventArgs)
        Dim Btn As Button = sender
        Dim i As SimpleDataViewModel = Btn.Tag
        ' Check if SOLRATIX
        Dim IsSolratix As Boolean = i.ContainsTag("SOLRATIX")
        ' Lade Applications und appende die SOLRATIX - Frequenzen
        Dim fm As New ObservableCollection(Of FrequencySet)
        Dim x As New SimpleDataViewModel
        ' Shares the Tags object of the stored set, so the SOLRATIX check in LoadFrequencies gives the
        ' same result.
        x.Tags = i.Tags
        x.FrequencyItems = fm

        For Each it As FrequencySet In i.FrequencyItems
            fm.Add(it.Clone)
        Next

        If IsSolratix Then

            For Each it As FrequencySet In cStatic.FrequencyItemsSolratix
                ' Inserting each item at index 0 reverses the current list: stored [S1,S2] and
                ' current [A,B] give [B,A,S1,S2].
                fm.Insert(0, it)

            Next
        Else

            For Each it As FrequencySet In cStatic.FrequencyItemsApplication
                fm.Insert(0, it)
            Next
        End If
        LoadFrequencies(x, Btn)
    End Sub

    ''' <summary>
    ''' Ignored while WaitForLoad1 runs, which covers a pending refresh and the five seconds after a
    ''' previous load.
    ''' </summary>
    Private Sub LoadFrequencies(item As SimpleDataViewModel, btn As Button)

        If WaitForLoad1.Run = False Then
            WaitForLoad1.Run = True
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor ' Shows the hourclass picture
            ' Expects the button content to be a Grid whose second child is the row spinner; any
            ' other layout throws here.
            Dim ucC As ucCircleProgress = CType(CType(btn.Content, Grid).Children(1), ucCircleProgress)

            ucC.Run = True
            ' Only one row spinner runs at a time: the previous one is stopped, and ucW keeps the
            ' new one for TmrHideLoad.
            If ucW IsNot Nothing Then ucW.Run = False
            ucW = ucC
            ' Check if SOLRATIX
            Dim IsSolratix As Boolean = item.ContainsTag("SOLRATIX")
            ' Lade Applications und appende die SOLRATIX - Frequenzen
            Dim fm As New ObservableCollection(Of FrequencySet)
            For Each it As FrequencySet In item.FrequencyItems
                fm.Add(it.Clone)
            Next

            ' Receivers get a new collection of cloned items rather than the stored set's
            ' collection. The flag tells them which side the set belongs to.
            cStatic.LoadEventHelper.OnSettingLoadRequest(fm, IsSolratix)

            If IsSolratix Then
                ' Green stands for SOLRATIX and blue for application. The toolbar spinner copies the
                ' row color.
                ucC.CircleColor = New SolidColorBrush(Color.FromArgb(74, 0, 255, 0))
            Else
                ucC.CircleColor = New SolidColorBrush(Color.FromArgb(74, 0, 0, 255))
            End If
            WaitForLoad1.CircleColor = ucC.CircleColor
            ' After five seconds TmrHideLoad_Tick stops the spinners and accepts loads again.
            TmrHideLoad.Start()

        End If
       
    End Sub
#End Region


    ''' <summary>
    ''' These match the signatures of AddApplication, AddSolratix and SaveUserData so those methods
    ''' can re-post themselves to the Dispatcher.
    ''' </summary>
    Private Delegate Sub NoArgDelegate()
    Private Delegate Sub BoolArgDelegate(ByVal b As Boolean)


    ''' <summary>
    ''' ItemsSource is cleared first so the grid stays empty until the scheduled refresh binds the
    ''' current model.
    ''' </summary>
    Private Sub PageFrequencySets_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Cursor = Input.Cursors.Wait
        dgv.ItemsSource = Nothing
        RefreshItems()

        ' Applies the current language to the grid and labels.
        clsLanguageControlHelper.SetLanguageToControls("dgvPageFrequencySets", cStatic.Language, dgv, True)
        clsLanguageControlHelper.SetLanguageToControls("btnSave", cStatic.Language, btnSave, True)
        clsLanguageControlHelper.SetLanguageToControls("btnAddApplication", cStatic.Language, btnAddApplication, True)
        clsLanguageControlHelper.SetLanguageToControls("btnAddSolratix", cStatic.Language, btnAddSolratix, True)
        clsLanguageControlHelper.SetLanguageToControls("lblApplication", cStatic.Language, lblApplication, True)
        clsLanguageControlHelper.SetLanguageToControls("lblSolratix", cStatic.Language, lblSolratix, True)
        clsLanguageControlHelper.SetLanguageToControls("txtSaved", cStatic.Language, txtSaved, True)

        ' Loads the confirmation text that btnBack_Click shows from the language data into the
        ' field.
        cStatic.Language.GetWord("MsgBoxProceedWithoutSavingData", MsgBoxProceedWithoutSavingData, True)

        ' Hidden until the stSaved storyboard plays after a save.
        SaveGrid.Opacity = 0
    End Sub
End Class
