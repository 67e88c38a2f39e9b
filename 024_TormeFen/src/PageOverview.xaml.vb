' Shows the users from cStatic.Database in a sorted, filterable grid, with buttons to add or
' remove users, print the grid, open a user's detail or frequency page, and back up or restore the
' database directory as a zip. New restores the last selected row index from AppSettings, and
' Loaded queues DelayedLoad, which builds the sorted view once and reselects that row. Only after
' DelayedLoad has finished does a selection change store the index again. The view in _LTagsSorted
' is shared by loading, searching and refreshing, so searching needs DelayedLoad to have created
' it first.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TormeFen.TB.Web.WPF
Imports TormeFen.TB.Math

Public Class PageOverview

    Dim cPrint As New PrintProcessing.clsPrint

    Dim fiGlobalCfg As System.IO.FileInfo
    ''' <summary>
    ''' Row index of the last selection, where -1 means none. It is restored in New, applied in
    ''' DelayedLoad, and written back only once _Loaded is True.
    ''' </summary>
    Dim LastUsedRowIndex As Integer = -1

    ''' <summary>
    ''' Hands the edited item from dgv_RowEditEnding to the delayed reselect callback.
    ''' </summary>
    Private _SelectAfterSorting As UserInfo2014ViewModelItem

    Private WithEvents cLanguage As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
    ''' <summary>
    ''' Keeps UpdateLanguage to the first Loaded; later changes arrive through
    ''' cLanguage_LanguageChanged.
    ''' </summary>
    Private _SetLanguage As Boolean = False

    Public Property CurrentSelectedUser As UserInfo2014ViewModelItem = Nothing
    Public Event CurrentUserChanged(Usr As UserInfo2014ViewModelItem)

    Private _Loaded As Boolean = False
    Private Sub PageOverview_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim LoadDelegate As NoArgDelegate = AddressOf DelayedLoad
        ' BeginInvoke defers DelayedLoad until after this handler returns rather than running it
        ' inline.
        dgv.Dispatcher.BeginInvoke(LoadDelegate)


        ' Reassigning the WithEvents field moves the LanguageChanged subscription to the current
        ' shared language object.
        If cLanguage IsNot cStatic.Language Then
            cLanguage = cStatic.Language
        End If

        If _SetLanguage = False Then
            _SetLanguage = True
            UpdateLanguage()
        End If

        Dim TestDataModel As DataModel = LayoutRoot.FindResource("DataModel1")
        TestDataModel.LargeViewActive = True

    End Sub

    Private Delegate Sub NoArgDelegate()
    Dim _LTagsSorted As System.ComponentModel.ICollectionView

    ''' <summary>
    ''' Builds the view only while the grid has no source, which is why UpdateDatabase clears
    ''' ItemsSource first. Users sort by Permission, then LastName, then FirstName, so two users
    ''' with equal Permission are ordered by last name.
    ''' </summary>
    Private Sub DelayedLoad()
        Try

            If dgv.ItemsSource Is Nothing Then
                ' GetDefaultView returns the collection's shared default view, so this sort and
                ' any later filter apply wherever that default view is used.
                _LTagsSorted = System.Windows.Data.CollectionViewSource.GetDefaultView(cStatic.Database.Users)
                _LTagsSorted.SortDescriptions.Clear()
                _LTagsSorted.SortDescriptions.Add(New System.ComponentModel.SortDescription("Permission", System.ComponentModel.ListSortDirection.Ascending))
                _LTagsSorted.SortDescriptions.Add(New System.ComponentModel.SortDescription("LastName", System.ComponentModel.ListSortDirection.Ascending))
                _LTagsSorted.SortDescriptions.Add(New System.ComponentModel.SortDescription("FirstName", System.ComponentModel.ListSortDirection.Ascending))


                dgv.ItemsSource = _LTagsSorted

            End If


            Try
                ' Any failure while restoring the selection is swallowed, so loading still
                ' completes.
                dgv.SelectedIndex = LastUsedRowIndex
                dgv.ScrollIntoView(dgv.SelectedItem)
                dgv.Focus()
            Catch ex As Exception
            End Try


        Catch ex As Exception

        End Try

        ' Set last, so the selection made during loading is not stored back as a new setting.
        _Loaded = True
    End Sub

    Private Sub btnPhoto_Click(sender As Object, e As RoutedEventArgs)
        Dim ctl As Button = sender
        Dim Item As UserInfo2014ViewModelItem = ctl.Tag
        ucUserDetail2014.SavePhoto(Item)
    End Sub

    Private Sub dgv_InitializingNewItem(sender As Object, e As InitializingNewItemEventArgs) Handles dgv.InitializingNewItem

    End Sub

    ''' <summary>
    ''' Saves the committed row, then starts a thread that reselects it after 500 ms, once sorting
    ''' may have moved the row.
    ''' </summary>
    Private Sub dgv_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs) Handles dgv.RowEditEnding
        Dim Item As UserInfo2014ViewModelItem = e.Row.DataContext
        cStatic.Database.Save(Item)
        _SelectAfterSorting = Item
        Dim NewThread As New System.Threading.Thread(AddressOf SelectAfterSorthingThread)
        NewThread.Start()
    End Sub

    Private Sub SelectAfterSorthingThread()
        ' The sleep runs on the worker thread so the UI stays responsive. The grid is touched only
        ' through the Dispatcher, because its controls belong to the UI thread.
        System.Threading.Thread.Sleep(500)

        Me.Dispatcher.BeginInvoke(Sub()
                                      Try
                                          dgv.ScrollIntoView(_SelectAfterSorting)
                                          dgv.SelectedItem = _SelectAfterSorting
                                      Catch ex As Exception

                                      End Try

                                  End Sub)

    End Sub

    ''' <summary>
    ''' The button's Tag carries the row's user item, which reaches the detail page through
    ''' cStatic.UserItemForDetailPage.
    ''' </summary>
    Private Sub btnShowDetails_Click(sender As Object, e As RoutedEventArgs)
        Dim ctl As Button = sender
        Dim Item As UserInfo2014ViewModelItem = ctl.Tag
        cStatic.UserItemForDetailPage = Item
        cStatic.NavigationService.Navigate(cStatic.PageUserDetails)
    End Sub

    Private Sub btnShowFrequecies_Click(sender As Object, e As RoutedEventArgs)
        Dim ctl As Button = sender
        Dim Item As UserInfo2014ViewModelItem = ctl.Tag
        cStatic.UserItemForDetailPage = Item
        cStatic.NavigationService.Navigate(cStatic.PageFrequencySets)
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        cPrint.PrintControl(dgv)
    End Sub

    Private Sub dgv_UnloadingRow(sender As Object, e As DataGridRowEventArgs) Handles dgv.UnloadingRow

    End Sub

    Private Sub dgv_LoadingRow(sender As Object, e As DataGridRowEventArgs) Handles dgv.LoadingRow

        ' Rows not bound to a user item get NewRowStyle.
        If TypeOf e.Row.DataContext Is UserInfo2014ViewModelItem = False Then
            e.Row.Style = LayoutRoot.FindResource("NewRowStyle")
        End If

    End Sub

    ''' <summary>
    ''' The item is marked inactive and saved before it leaves the in-memory collection. With no
    ''' selection, MyUser is Nothing, and the resulting exception is swallowed, so nothing happens.
    ''' </summary>
    Private Sub btnRemoveUser_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveUser.Click
        Try
            Dim MyUser As UserInfo2014ViewModelItem
            MyUser = dgv.SelectedItem
            Dim Msg As String = "Sure delete" & vbNewLine & MyUser.LastName & " " & MyUser.FirstName
            Dim Antwort As MessageBoxResult = MessageBox.Show(Msg, "Delte user", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If Antwort = MessageBoxResult.Yes Then
                MyUser.ActiveAdmin = False
                MyUser.Save()
                cStatic.Database.Users.Remove(MyUser)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAddUser_Click(sender As Object, e As RoutedEventArgs) Handles btnAddUser.Click
        Dim MyUser As UserInfo2014ViewModelItem
        MyUser = cStatic.Database.Add()
        ' Gives the new user a placeholder name from its Id, so Id 7 becomes "unnamed 7". The user
        ' is saved before navigating, and the detail page is given both the item and the id in its
        ' URI.
        MyUser.LastName = "unnamed " & MyUser.Id.ToString
        MyUser.Save()
        cStatic.UserItemForDetailPage = MyUser
        cStatic.NavigationService.Navigate(modWeb.GetNavigationUri("PageUserDetails.xaml?id=" & MyUser.Id.ToString))
    End Sub

    Public Sub New()

        InitializeComponent()

        ' If no stored setting exists, the default "-1" is kept, which means no row is
        ' preselected.
        Dim LastUsedRowIndex_Str As String = "-1"
        AppSettings.TryToRestoreSetting("UserManager_LastUsedRowIndex", LastUsedRowIndex_Str)
        Me.LastUsedRowIndex = CType(myVal(LastUsedRowIndex_Str), Integer)


        cLanguage = cStatic.Language

    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgv.SelectionChanged
        ' Deselection (index -1) neither stores an index nor raises CurrentUserChanged.
        If dgv.SelectedIndex > -1 Then

            If _Loaded = True Then
                LastUsedRowIndex = dgv.SelectedIndex
                AppSettings.StoreSetting("UserManager_LastUsedRowIndex", LastUsedRowIndex.ToString)
            End If

            Try
                ' If the selected item is not a user item, CurrentSelectedUser becomes Nothing,
                ' and the event is still raised.
                Me.CurrentSelectedUser = dgv.SelectedItem
            Catch ex As Exception
                Me.CurrentSelectedUser = Nothing
            End Try

            RaiseEvent CurrentUserChanged(Me.CurrentSelectedUser)
        End If
    End Sub

#Region "Language"

    Private Sub cLanguage_LanguageChanged(NewLanguage As TB_Language_Editor.TB.SystemMain.Language.clsWordItems) Handles cLanguage.LanguageChanged
        UpdateLanguage()
    End Sub

    Private Sub UpdateLanguage()
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("dgvPageOverview", cStatic.Language, dgv, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtSearchText", cLanguage, txtSearchText, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtLoadText", cLanguage, btnClearSearch, True)
    End Sub

#End Region

    Private Sub dgv_KeyDown(sender As Object, e As KeyEventArgs) Handles dgv.KeyDown
        If e.Key = Input.Key.F5 Then
            UpdateDatabase()
        End If
    End Sub

    ''' <summary>
    ''' Clearing ItemsSource forces DelayedLoad to rebuild the sorted view over the reloaded users.
    ''' Any error is shown in a message box.
    ''' </summary>
    Private Sub UpdateDatabase()
        Try

            dgv.ItemsSource = Nothing
            cStatic.Database.LoadAllUsersFromDirectory()
            DelayedLoad()
        Catch ex As Exception
            MessageBox.Show("#Error 34819: " & ex.Message)
        End Try
    End Sub

    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearch.Click
        ' An empty search string makes the filter accept every item, so clearing shows all users
        ' again.
        txtSearchFilter.Text = ""
        btnSearch_Click(Nothing, Nothing)
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        Dim SearchStr As String = txtSearchFilter.Text.ToLower.Trim

        ' The lambda captures the trimmed, lower-cased text, so matching is a case-insensitive
        ' substring test on name or city. For example, "ber" matches the city "Berlin". The filter
        ' runs on the view built in DelayedLoad.
        _LTagsSorted.Filter = Function(Item As UserInfo2014ViewModelItem)
                                  Dim ItemFound As Boolean = String.IsNullOrEmpty(SearchStr)

                                  If Item.GetName.ToLower.Contains(SearchStr) Then ItemFound = True
                                  If Item.City.ToLower.Contains(SearchStr) Then ItemFound = True

                                  Return ItemFound
                              End Function
    End Sub

    Private Sub txtSearchFilter_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchFilter.KeyDown
        If e.Key = Key.Return Then
            ' Marking the key handled stops Return from being processed further after the search
            ' runs.
            e.Handled = True
            btnSearch_Click(Nothing, Nothing)
        End If
    End Sub

    Dim dlgFileOpen As System.Windows.Forms.OpenFileDialog

    Dim dlgFileSave As System.Windows.Forms.SaveFileDialog

    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click

        ' The dialog is created once and reused on later exports.
        If dlgFileSave Is Nothing Then
            dlgFileSave = New System.Windows.Forms.SaveFileDialog
            dlgFileSave.Filter = "F-SCANT3 backup as zip file|*.zip"
            dlgFileSave.FilterIndex = 1
        End If

        If dlgFileSave.ShowDialog() = Forms.DialogResult.OK Then
            Me.Cursor = Input.Cursors.Wait
            Dim DB As System.IO.DirectoryInfo = UserInfo2014ViewModelItems.GetDatabaseDirectory()
            ' If zipping fails, the cursor is reset, the message is shown and the method returns.
            ' On success, Explorer opens with the new file selected, and any failure there is
            ' ignored.
            Try
                TB.FileSystem.modFileSystem.ZipFile(DB.FullName, dlgFileSave.FileName)
            Catch ex As Exception
                Me.Cursor = Nothing
                MessageBox.Show(ex.Message)
                Return
            End Try
            Try
                Process.Start("explorer.exe", "/e, /select," & dlgFileSave.FileName)
            Catch ex As Exception
            End Try
        End If
        Me.Cursor = Nothing
    End Sub

    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs) Handles btnImport.Click

        If dlgFileOpen Is Nothing Then
            dlgFileOpen = New System.Windows.Forms.OpenFileDialog
            dlgFileOpen.Filter = "F-SCANT3 backup as zip file|*.zip"
            dlgFileOpen.FilterIndex = 1
        End If


        ' The chosen backup is unzipped into the database directory, and then the users are
        ' reloaded through UpdateDatabase.
        If dlgFileOpen.ShowDialog() = Forms.DialogResult.OK Then
            Me.Cursor = Input.Cursors.Wait
            Dim DB As System.IO.DirectoryInfo = UserInfo2014ViewModelItems.GetDatabaseDirectory()
            TB.FileSystem.modFileSystem.UnZip(dlgFileOpen.FileName, DB.FullName)
            UpdateDatabase()
            Me.Cursor = Nothing
        End If
    End Sub

End Class
