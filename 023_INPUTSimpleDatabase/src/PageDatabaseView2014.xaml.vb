' A WPF page that loads a frequency database file and lets the user filter its items by keyword,
' frequency and tag. It also edits, imports, exports and copies the items, builds a string for a
' device, and syncs usage statistics with the web. On load or navigation, LoadDatabase fills
' SimpleDataModel1, and its LoadFinished event calls SetSearchModeForStart, which runs
' StartSearch. StartSearch captures the filter text into _KeywordFilter and _FrequencyFilter and
' starts BWSearchItems, whose worker thread reaches the UI only through Dispatcher calls. When the
' worker completes it sorts the grid and clears SearchActive, which restarts a timer whose tick
' rebuilds VisibleFrequencyItems from the grid rows.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports INPUT___SimpleDatabase.TB.Controls.modControls
Imports INPUT___SimpleDatabase.TB.FileSystem.modFileSystem
Imports INPUT___SimpleDatabase.TB.Math.modMath
Imports INPUT___SimpleDatabase.TB.String.modString
Imports INPUT___SimpleDatabase.TB.Web.modWeb
Imports INPUT___SimpleDatabase.TB.Web.WPF.modWeb
Imports TB_Language_Editor.TB.SystemMain.Language
Imports MAINInterface
Imports PrintProcessing

''' <summary>
''' Implements INotifyPropertyChanged so that bindings on SelectedTagItems, DatabaseStringForDevice,
''' SearchActive and the two frequency collections see new values. Each setter raises the event only
''' when the stored value actually changes.
''' </summary>
Public Class PageDatabaseView2014
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Holds every loaded item; the grid is bound to its FilteredItems. It is declared WithEvents
    ''' so that LoadFinished can finish the loading sequence.
    ''' </summary>
    Private WithEvents SimpleDataModel1 As New SimpleDataViewModels
    Dim Rand As New Random
    ''' <summary>
    ''' One stopwatch is shared by searching, loading, importing and exporting. txtTimeDatabase
    ''' shows whichever operation stopped it last.
    ''' </summary>
    Dim swSearchtime As New Stopwatch
    ''' <summary>
    ''' Runs the filtering in BWAddItems_DoWork. StartSearch refuses to start it while IsBusy, so
    ''' only one search runs at a time.
    ''' </summary>
    Private WithEvents BWSearchItems As New BackgroundWorker
    ''' <summary>
    ''' Set by btnCreateDemo_Click and cleared by the worker once the demo items are generated, so
    ''' each click produces one demo batch.
    ''' </summary>
    Private _CreateDemo As Boolean
    Private _CreatUnKnown As Boolean
    Public Event SearchFinished()
    Private WithEvents _Nav As NavigationService
    Private cPrint As New clsPrint
    ''' <summary>
    ''' While False, chkTag_Checked does not rebuild SelectedTagItems. SetTagString clears it while
    ''' it sets IsSelected on the tags, so those programmatic changes are not read back as user
    ''' clicks.
    ''' </summary>
    Private _TagUserClicked As Boolean = True
    ''' <summary>
    ''' Created in the constructor with a 500 ms interval. Clearing SearchActive restarts it, and
    ''' its tick calls UpdateViewItems once.
    ''' </summary>
    Private WithEvents TmrUpdateItemsInViewPropertyCollection As Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Cached result of the fiDatabase getter; btnLoadDatabase_Click resets it to Nothing to force
    ''' a new lookup.
    ''' </summary>
    Private _fiDatabase As FileInfo = Nothing
    ''' <summary>
    ''' Set as a side effect of the fiDatabase lookup. It stays Nothing if no matching .csv exists,
    ''' and it keeps its old value when a later lookup finds none.
    ''' </summary>
    Private _fiRangeFile As FileInfo = Nothing
    ''' <summary>
    ''' Resolves the database file lazily, on the first read after the cache is cleared. Files in
    ''' the "database" subfolder whose extension is exactly ".ft3" and whose lowercased name
    ''' contains "f-scant" are candidates. For the selected language indicator "de", a file ending
    ''' "de.ft3" wins over one ending "en.ft3", which in turn wins over the first candidate GetFiles
    ''' returned. The ".csv" files whose names contain "range" are ranked the same way into
    ''' _fiRangeFile.
    ''' </summary>
    Private ReadOnly Property fiDatabase As FileInfo
        Get
            If _fiDatabase Is Nothing Then

                Dim sFolder As String = clsHelper.SysFolder
                Dim sFolderDb As String = Path.Combine(sFolder, "database")
                Dim diDb As New DirectoryInfo(sFolderDb)
                Dim FItems As New List(Of FileInfo)
                Dim RangeItems As New List(Of FileInfo)
                Dim fiLanguage As FileInfo = Nothing
                Dim fiEN As FileInfo = Nothing
                Dim fiRangeFileLanguage As FileInfo = Nothing
                Dim fiRangeFileEN As FileInfo = Nothing


                ' Without the folder no candidates are collected; the default path below is used
                ' and the folder is created.
                If diDb.Exists Then
                    For Each fiFile As FileInfo In diDb.GetFiles
                        If fiFile.Extension = ".ft3" Then
                            If fiFile.Name.ToLower.Contains("f-scant") Then
                                FItems.Add(fiFile)
                                ' The language check needs both LanguageItem and
                                ' SelectedLanguageItem. If several files end with the indicator,
                                ' the last one enumerated wins.
                                If clsSimpleDatabase.LanguageItem IsNot Nothing AndAlso clsSimpleDatabase.LanguageItem.SelectedLanguageItem IsNot Nothing Then
                                    If fiFile.Name.EndsWith(clsSimpleDatabase.LanguageItem.SelectedLanguageItem.LanguageShortIndicator & ".ft3") Then
                                        'Found Language file:
                                        fiLanguage = fiFile
                                    End If
                                End If
                                ' EndsWith is case-sensitive here, so a name ending "EN.ft3" is
                                ' not taken as the English fallback.
                                If fiFile.Name.EndsWith("en.ft3") Then
                                    fiEN = fiFile
                                End If
                            End If
                        End If
                        If fiFile.Extension = ".csv" Then
                            If fiFile.Name.ToLower.Contains("range") Then
                                RangeItems.Add(fiFile)
                                If clsSimpleDatabase.LanguageItem IsNot Nothing AndAlso clsSimpleDatabase.LanguageItem.SelectedLanguageItem IsNot Nothing Then
                                    If fiFile.Name.EndsWith(clsSimpleDatabase.LanguageItem.SelectedLanguageItem.LanguageShortIndicator & ".csv") Then
                                        'Found Language file:
                                        fiRangeFileLanguage = fiFile
                                    End If
                                End If
                                If fiFile.Name.EndsWith("en.csv") Then
                                    fiRangeFileEN = fiFile
                                End If
                            End If

                        End If
                    Next

                    ' Ranking: selected language, then English, then the first candidate. If all
                    ' three are absent, _fiDatabase stays Nothing and falls through to the default
                    ' below.
                    If fiLanguage IsNot Nothing Then
                        _fiDatabase = fiLanguage
                    ElseIf (fiEN IsNot Nothing) Then
                        _fiDatabase = fiEN
                    ElseIf FItems.Count > 0 Then
                        _fiDatabase = FItems(0)
                    End If

                    If fiRangeFileLanguage IsNot Nothing Then
                        _fiRangeFile = fiRangeFileLanguage
                    ElseIf (fiRangeFileEN IsNot Nothing) Then
                        _fiRangeFile = fiRangeFileEN
                    ElseIf RangeItems.Count > 0 Then
                        _fiRangeFile = RangeItems(0)
                    End If

                End If
                ' No candidate was found, so a fixed file name inside the database folder is used.
                ' The folder is created so that a later save can write there even though the file
                ' does not exist yet.
                If _fiDatabase Is Nothing Then
                    Dim FileName As String = ("F-SCANT database 2014.ft3")
                    _fiDatabase = New FileInfo(Path.Combine(sFolderDb, FileName))
                    CreateDirectories(_fiDatabase.Directory)

                End If

            End If
            Return _fiDatabase
        End Get

    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged on the calling thread. The setters in this class are called from the
    ''' UI thread or inside Dispatcher calls.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


    Private _SelectedTagItems As String = ""
    ''' <summary>
    ''' A comma-separated list of tag captions. The setter turns Nothing into "" and pushes the
    ''' value to the tag check boxes and the combo box through SetTagString.
    ''' </summary>
    Public Property SelectedTagItems As String
        Get
            Return _SelectedTagItems
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = ""
            End If
            ' The comparison ignores commas, so "Red,Blue," and "Red,Blue" count as equal. Then
            ' neither the stored text nor PropertyChanged is updated.
            If Not _SelectedTagItems.Replace(",", "") = value.Replace(",", "") Then
                _SelectedTagItems = value
                RaisePropertyChanged("SelectedTagItems")
            End If
            ' Runs even when the value did not change, so the tag check boxes are re-synchronised
            ' on every assignment.
            SetTagString(_SelectedTagItems)
        End Set
    End Property

    ''' <summary>
    ''' Queues its work on the Dispatcher, so it can be called from any thread and the tag states
    ''' change after the caller returns. Each caption in SimpleDataViewModels.LTags is compared with
    ''' the list, the matching ones are marked selected, and the combo box shows the last match.
    ''' </summary>
    Private Sub SetTagString(V As String)
        Try
            Dispatcher.BeginInvoke(Sub()
                                       _TagUserClicked = False
                                       Dim MatchingTagItem As TagInfoViewModel = Nothing
                                       Dim Found As Boolean = False
                                       ' Semicolons become commas, so "Red;Blue" and "Red,Blue"
                                       ' select the same tags. The text is lowercased before
                                       ' TrimToChars with letters and comma.
                                       V = TrimToChars(V.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz,")
                                       For Each TagItem As TagInfoViewModel In SimpleDataViewModels.LTags
                                           Dim TItem = TrimToChars(TagItem.Caption.ToLower, "abcdefghijklmnopqrstuvwxyz")
                                           ' Both sides are wrapped in commas so whole entries are
                                           ' compared. "red" matches ",red,blue," but not
                                           ' ",reddish,".
                                           If ("," & V & ",").Contains("," & TItem & ",") Then
                                               TagItem.IsSelected = True
                                               MatchingTagItem = TagItem
                                               Found = True
                                           Else
                                               TagItem.IsSelected = False
                                           End If
                                       Next
                                       Try
                                           cmbTags.SelectedItem = MatchingTagItem
                                           ' A non-empty list that matched no tag is cleared and
                                           ' the tag list is saved. The assignment re-enters the
                                           ' setter, which queues another SetTagString with an
                                           ' empty list.
                                           If Not Found And V.Length > 0 Then
                                               SelectedTagItems = ""
                                               TagInfoViewModel.SaveTagList(SimpleDataViewModels.LTags)
                                           End If
                                       Catch ex As Exception

                                       End Try
                                       ' Restored last, so clicks made after this synchronisation
                                       ' are treated as user input again.
                                       _TagUserClicked = True
                                   End Sub)
        Catch ex As Exception

        End Try

    End Sub

    Private _DatabaseStringForDevice As String = ""
    ''' <summary>
    ''' The text built for the device by the export buttons. Because the setter raises only on
    ''' change, those buttons assign "" first so that a repeated identical export still notifies
    ''' bindings.
    ''' </summary>
    Public Property DatabaseStringForDevice As String
        Get
            Return _DatabaseStringForDevice
        End Get
        Set(value As String)
            If Not _DatabaseStringForDevice = value Then
                _DatabaseStringForDevice = value
                RaisePropertyChanged("DatabaseStringForDevice")
            End If
        End Set
    End Property


    Private WithEvents _SelectedFrequencyItems As ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    ''' <summary>
    ''' The frequencies handed on by btnLoad_Click. The getter creates an empty collection on
    ''' demand, and UpdateOutputFrequencyItemsNow replaces it wholesale rather than editing it.
    ''' </summary>
    Public Property SelectedFrequencyItems As ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _SelectedFrequencyItems Is Nothing Then
                _SelectedFrequencyItems = New ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
            End If
            Return _SelectedFrequencyItems
        End Get
        Set(value As ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If Not _SelectedFrequencyItems Is value Then
                _SelectedFrequencyItems = value
                RaisePropertyChanged("SelectedFrequencyItems")
            End If
        End Set
    End Property

    Private WithEvents _VisibleFrequencyItems As ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    ''' <summary>
    ''' The frequencies of the grid rows in view, rebuilt by UpdateViewItems after each search. It
    ''' is replaced wholesale, so bindings update through PropertyChanged.
    ''' </summary>
    Public Property VisibleFrequencyItems As ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _VisibleFrequencyItems Is Nothing Then
                _VisibleFrequencyItems = New ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
            End If
            Return _VisibleFrequencyItems
        End Get
        Set(value As ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If Not _VisibleFrequencyItems Is value Then
                _VisibleFrequencyItems = value
                RaisePropertyChanged("VisibleFrequencyItems")
            End If
        End Set
    End Property

    Private _SearchActive As Boolean = False
    ''' <summary>
    ''' Brackets a load or search. Going True resets and starts swSearchtime and spins
    ''' CircleProgress1. Going False stops the timing, shows the elapsed milliseconds, raises
    ''' SearchFinished and schedules UpdateViewItems.
    ''' </summary>
    Public Property SearchActive As Boolean
        Get
            Return _SearchActive
        End Get
        Set(value As Boolean)
            If Not _SearchActive = value Then
                _SearchActive = value
                If _SearchActive Then
                    swSearchtime.Reset()
                    swSearchtime.Start()
                    CircleProgress1.Run = True
                Else
                    ' Stop followed by Start restarts the 500 ms interval, so UpdateViewItems runs
                    ' once, half a second after the last search ended, even if searches end in
                    ' quick succession.
                    TmrUpdateItemsInViewPropertyCollection.Stop()
                    TmrUpdateItemsInViewPropertyCollection.Start()

                    swSearchtime.Stop()
                    txtTimeDatabase.Text = swSearchtime.ElapsedMilliseconds.ToString & "ms"
                    CircleProgress1.Run = False

                    RaiseEvent SearchFinished()
                End If
                RaisePropertyChanged("SearchActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stops itself first so the refresh happens once per restart. Exceptions from UpdateViewItems
    ''' are swallowed so the timer callback does not end the dispatcher loop.
    ''' </summary>
    Private Sub TmrUpdateItemsInViewPropertyCollection_Tick(sender As Object, e As EventArgs) Handles TmrUpdateItemsInViewPropertyCollection.Tick
        TmrUpdateItemsInViewPropertyCollection.Stop()
        Try
            UpdateViewItems()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The last pixel width of the tree column, remembered while the tree is hidden so that the
    ''' next frequency search can restore it.
    ''' </summary>
    Dim TreeGridLength As Double = 250
    ''' <summary>
    ''' Collects the frequencies of the selected rows when more than one is selected, and otherwise
    ''' of every row in the grid view. Each frequency is marked selected, given its row's measure
    ''' percent and protection, and tagged in Notes with the row's title, match delta and colour.
    ''' Each row with frequencies has its local use count raised and flagged as changed.
    ''' </summary>
    Private Sub UpdateViewItems()
        Dim FoundFrequencyItemsInView As New ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)

        Dim HasMatch As Boolean = False
        Dim SelectedDatabaseItems As New List(Of SimpleDataViewModel)
        ' With a single row selected, the whole grid view is used, not just that row.
        If dgv1.SelectedItems.Count > 1 Then
            ' Comparing GetType with Is keeps only objects of exactly SimpleDataViewModel,
            ' skipping placeholder rows and any derived types.
            For Each Item As SimpleDataViewModel In (From ObjItem As Object In CType(dgv1.SelectedItems, System.Collections.IEnumerable).Cast(Of Object) Where ObjItem.GetType Is GetType(SimpleDataViewModel) Select ObjItem)
                SelectedDatabaseItems.Add(Item)
            Next
        Else
            For Each Item As SimpleDataViewModel In (From ObjItem As Object In CType(dgv1.Items, System.Collections.IEnumerable).Cast(Of Object) Where ObjItem.GetType Is GetType(SimpleDataViewModel) Select ObjItem)
                SelectedDatabaseItems.Add(Item)
            Next
        End If

        For Each DatabaseItem As SimpleDataViewModel In SelectedDatabaseItems
            'Database Item:

            If DatabaseItem.FrequencyItems IsNot Nothing Then
                For Each FrequencyItem As FrequencyInterfaceLibrary.FrequencySet In DatabaseItem.FrequencyItems
                    Dim NewFrequencyItem As FrequencyInterfaceLibrary.FrequencySet = FrequencyItem
                    NewFrequencyItem.MeasureValuePercent = DatabaseItem.MeasureValuePercent
                    NewFrequencyItem.IsSelected = True
                    NewFrequencyItem.IsProtected = DatabaseItem.IsProtected
                    AddToDic(NewFrequencyItem.Notes, "Title", DatabaseItem.Title)
                    AddToDic(NewFrequencyItem.Notes, "MatchDelta", DatabaseItem.MatchDelta)
                    AddToDic(NewFrequencyItem.Notes, "MatchColor", DatabaseItem.MatchColor)
                    FoundFrequencyItemsInView.Add(NewFrequencyItem)
                Next

                DatabaseItem.StatisticCountLocal += 1
                DatabaseItem.StatisticCountLocalChanged = True
                HasMatch = True
            End If

            ' The limit is checked after each row's frequencies are added, so the result can
            ' exceed 50. With 48 gathered and a row adding 5, there are 53 and the loop stops.
            If FoundFrequencyItemsInView.Count > 50 Then
                'Max 50 frequencies per view
                Exit For
            End If
        Next
        VisibleFrequencyItems = FoundFrequencyItemsInView

    End Sub

    ''' <summary>
    ''' The flag is read and cleared inside the worker. If a search is already running, StartSearch
    ''' ignores the call and the flag stays set for the next search.
    ''' </summary>
    Private Sub btnCreateDemo_Click(sender As Object, e As RoutedEventArgs) Handles btnCreateDemo.Click
        _CreateDemo = True
        StartSearch()
    End Sub
    ''' <summary>
    ''' Does nothing once IsDataLoaded is set; btnLoadDatabase_Click clears that flag to force a
    ''' reload. LoadDelayed receives fiDatabase, which resolves the file, and completion is reported
    ''' through SimpleDataModel_LoadFinished. Any exception is reported as a missing database file.
    ''' </summary>
    Private Sub LoadDatabase()
        Cursor = Cursors.Wait

        Try
            If Not SimpleDataModel1.IsDataLoaded Then
                ' Setting SearchActive to True and then back to False brackets the start of the
                ' load: it shows the progress circle, records the time, and later raises
                ' SearchFinished.
                SearchActive = True
                SimpleDataModel1.AllowSaveTagList = True
                SimpleDataModel1.Dispatcher = Me.Dispatcher

                ' The folder is created before loading so that the default path chosen by
                ' fiDatabase has a directory.
                CreateDirectories(fiDatabase.Directory)
                SimpleDataModel1.LoadDelayed(fiDatabase)

                Dim sTooltip As String = fiDatabase.FullName
                If _fiRangeFile IsNot Nothing Then sTooltip &= vbNewLine & _fiRangeFile.FullName
                txtDatabaseAll.ToolTip = sTooltip
                txtDatabaseItemsAllText.ToolTip = sTooltip
                ' The grid is bound to the model's filtered view, so later Filter calls change the
                ' rows without rebinding.
                dgv1.ItemsSource = SimpleDataModel1.FilteredItems
                CheckGroupEnabled()

                SearchActive = False
                ProgressBar1.DataContext = SimpleDataModel1
                ucEditor1.IsEnabled = False
            End If

        Catch ex As Exception
            MessageBox.Show("#Error [9001]: database file not found: " & vbNewLine & ex.Message)
        End Try

        Cursor = Nothing
    End Sub
    ''' <summary>
    ''' Runs LoadDatabase first. It then adopts the shared language object, attaches a
    ''' caption-sorted view of the tags to cmbTags once, restores the sync settings and e-mail
    ''' address, checks the editor unlock, and restores the saved tag selection.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        LoadDatabase()
        ' Assigning LanguageItem runs RefreshLanguage, which translates the controls and message
        ' strings of this page.
        If LanguageItem IsNot clsSimpleDatabase.LanguageItem Then LanguageItem = clsSimpleDatabase.LanguageItem

        If cmbTags.ItemsSource Is Nothing Then
            ' The default view of LTags is shared by every binding to that collection, so the
            ' caption sort applies to them as well.
            Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(SimpleDataViewModels.LTags)
            view.SortDescriptions.Add(New SortDescription("Caption", ListSortDirection.Ascending))
            cmbTags.ItemsSource = view
        End If

        ' The local starts at "1", so unless a stored setting replaces it, automatic
        ' synchronisation is checked.
        Dim sAutoSynchronizeStatistic As String = "1"
        AppSettings.TryToRestoreSetting("chkAutoSynchronizeStatistic", sAutoSynchronizeStatistic)
        If sAutoSynchronizeStatistic = "1" Then chkAutoSynchronizeStatistic.IsChecked = True


        Dim sEmailAddress As String = ""
        AppSettings.TryToRestoreSetting("txtEmailAddress", sEmailAddress, True)
        txtEmailAddress.Text = sEmailAddress

        ' A missing date submits at once. A stored value is read as DateTime ticks, the format
        ' written by btnSynchronizeStatistic_Click. A value that does not parse submits nothing.
        If chkAutoSynchronizeStatistic.IsChecked Then
            ''Auto Synchronize all 7 days:
            Dim sLastUploadDate As String = ""
            AppSettings.TryToRestoreSetting("LastSyncDate", sLastUploadDate)
            Dim bSubmit As Boolean = False
            If String.IsNullOrEmpty(sLastUploadDate) Then
                bSubmit = True
            End If
            If Not String.IsNullOrEmpty(sLastUploadDate) Then
                Dim LastUploadTicks As Long = 0
                If Long.TryParse(sLastUploadDate, LastUploadTicks) Then
                    Dim LastUploadDate As DateTime = New DateTime(LastUploadTicks)
                    Dim diff As TimeSpan = DateTime.Now.Subtract(LastUploadDate)
                    If diff.TotalDays > 7 Then bSubmit = True
                End If
            End If
            If bSubmit Then
                btnSynchronizeStatistic_Click(Nothing, Nothing)
            Else
                ' If no submit is due, the statistics are downloaded only when the last download
                ' is more than 24 hours old.
                If DateTime.Now.Subtract(SimpleDataModel1.StatisticDownloadedFromWeb).TotalHours > 24 Then
                    DownloadStatisticFromWebAsync()
                End If
            End If
        End If

        CheckUnlockCode()
        btnSaveNeeded.DataContext = SimpleDataModel1

        Dim sSelectedTagItems As String = SelectedTagItems
        ' In Tag mode the tag list comes from the start page through SetSearchModeForStart, so the
        ' saved selection must not overwrite it.
        If Not PageSearchStart.SearchMode = PageSearchStart.SearchModeEnum.Tag Then
            AppSettings.TryToRestoreSetting("SelectedTagItems", sSelectedTagItems)
            SelectedTagItems = sSelectedTagItems
        End If
    End Sub

    ''' <summary>
    ''' Compares the stored unlock code with a value computed from each year in a three-year window
    ''' around the current year. A code made for one year therefore stays valid for the year after.
    ''' A match shows the edit check box; otherwise the unlock button is shown instead.
    ''' </summary>
    Private Sub CheckUnlockCode()
        Dim bUnlocked As Boolean
        Dim UnlockCode As String = ""
        AppSettings.TryToRestoreSetting("EditorUnlockCode", UnlockCode, True)
        Dim min As Integer = DateTime.Now.Year - 1
        Dim max As Integer = DateTime.Now.Year + 1
        For jYear = min To max
            Dim Code As String = Math.Pow(jYear + 15, 2).ToString
            If Code = UnlockCode Then
                bUnlocked = True
            End If
        Next

        If bUnlocked Then
            btnEditorModeUnlock.Visibility = Visibility.Collapsed
            chkIsEditable.Visibility = Visibility.Visible
        Else
            btnEditorModeUnlock.Visibility = Visibility.Visible
            chkIsEditable.Visibility = Visibility.Collapsed
        End If


    End Sub

    ''' <summary>
    ''' Mirrors the grid selection into each item's IsSelected, which btnCopyToClipboard_Click
    ''' reads. The editor gets the selected items and is enabled only in edit mode with at least one
    ''' row selected.
    ''' </summary>
    Private Sub dgv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not e.RemovedItems Is Nothing Then
            For Each item In e.RemovedItems
                If TypeOf item Is SimpleDataViewModel Then
                    CType(item, SimpleDataViewModel).IsSelected = False
                End If
            Next
        End If
        If Not e.AddedItems Is Nothing Then
            For Each item In e.AddedItems
                If TypeOf item Is SimpleDataViewModel Then
                    CType(item, SimpleDataViewModel).IsSelected = True
                End If
            Next
        End If
        If chkIsEditable.IsChecked Then
            If dgv1.SelectedItems.Count > 0 Then
                Dim DatabaseItemList As New List(Of SimpleDataViewModel)
                For Each item In dgv1.SelectedItems
                    If TypeOf item Is SimpleDataViewModel Then
                        DatabaseItemList.Add(CType(item, SimpleDataViewModel))
                    End If
                Next
                ucEditor1.SetItems(DatabaseItemList)
                ucEditor1.IsEnabled = True
            Else
                ucEditor1.IsEnabled = False
            End If
        Else
            ucEditor1.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. UI state is touched only inside Dispatcher calls. The searches
    ''' per frequency token use _KeywordFilter and _FrequencyFilter, which StartSearch captured, and
    ''' they read SelectedTagItems.
    ''' </summary>
    Private Sub BWAddItems_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles BWSearchItems.DoWork
        Dim ItemCount As Integer = 0

        ' Invoke blocks until the UI work is done, so ItemCount is set and the item list is
        ' cleared before the demo loop reads them.
        Dispatcher.Invoke(Sub()
                              CircleProgress2.Run = True
                              btnSearch.IsEnabled = False
                              SearchActive = True
                              If _CreateDemo Then
                                  SimpleDataModel1.Items.Clear()
                                  ' The loop below runs from 0 to ItemCount inclusive, so a slider
                                  ' value of 100 gives ItemCount 99 and 100 items.
                                  ItemCount = CInt(SliderGen1.Value - 1.0)
                              End If
                          End Sub)
        System.Threading.Thread.Sleep(5)


        If _CreateDemo Then
            _CreateDemo = False
            For jLine = 0 To ItemCount
                Dim newViewModel As New SimpleDataViewModel
                newViewModel.Title = LoremIpsum(10, 88)
                If System.String.IsNullOrEmpty(newViewModel.Title.Trim) Then newViewModel.Title = DateTime.Now.Ticks.ToString
                newViewModel.Description = LoremIpsum(10, 120)
                ' The current millisecond modulo 10 picks which demo fields are filled: above 5
                ' sets the manufacturer, above 7 adds a link, and above 8 marks the item
                ' protected.
                If Now.Millisecond Mod 10 > 5 Then
                    newViewModel.Manufacturer = "AltaZo"
                    If Now.Millisecond Mod 10 > 7 Then
                        newViewModel.ManufacturerUrl = "http://www.altazo.ch/fscant/list.aspx?item=" & HtmlUrlEncode(newViewModel.Title)
                    End If
                End If
                If Now.Millisecond Mod 10 > 8 Then newViewModel.IsProtected = True

                ' FreqCount is 0 to 10 and the loop is inclusive, so each demo item gets 1 to 11
                ' frequencies, each rounded to 0.1 and below 99999.
                Dim FreqCount As Integer = CInt(Rand.NextDouble * 10)
                For jFreq = 0 To FreqCount
                    newViewModel.FrequencyItems.Add(New FrequencyInterfaceLibrary.FrequencySet With {.Frequency = Math.Round(Rand.NextDouble * 99999, 1)})

                Next

                If jLine Mod 100 = 0 Then
                    Forms.Application.DoEvents()
                End If
                Dispatcher.Invoke(Sub() SimpleDataModel1.Items.Add(newViewModel))
            Next
        End If

        Dim TitleToRemove As New List(Of String)
        Dim listsToAdd As New List(Of ObservableCollection(Of SimpleDataViewModel))
        ' Only a frequency filter builds the per-token result lists that feed the tree; keyword
        ' and tag searches leave them empty.
        If Not System.String.IsNullOrEmpty(_FrequencyFilter) Then

            ' "[SOLRATIX]" entries are removed on the UI thread, and removal finishes before the
            ' per-frequency queries run.
            Dim FoundItems As List(Of SimpleDataViewModel) = (From fIt In SimpleDataModel1.Items Where fIt.Manufacturer = "[SOLRATIX]").ToList
            Dispatcher.Invoke(Sub()
                                  For Each FItem In FoundItems
                                      SimpleDataModel1.Items.Remove(FItem)
                                  Next
                              End Sub)


            ' Tokens are split on ";" and must be longer than one character after trimming. With
            ' "1000;;5" only "1000" survives. Each kept token is queried separately with the same
            ' keyword and tag filters, and its matches are sorted by FrequencyMinimum.
            Dim SplitArray() As String = _FrequencyFilter.Split(";"c)
            For Each srcString As String In SplitArray
                If Not System.String.IsNullOrEmpty(srcString) AndAlso srcString.Trim.Length > 1 Then
                    TitleToRemove.Add(srcString)

                    Dim OrderedSearchResultList As IEnumerable(Of SimpleDataViewModel) = From fIt In SimpleDataModel1.Items Where SimpleDataModel1.FindMatches(fIt, _KeywordFilter, srcString, SelectedTagItems) Order By fIt.FrequencyMinimum

                    ' The query is evaluated here with ToList, on the worker thread, so the tree
                    ' receives finished lists.
                    Dim ObservableCollectionWithMatches As New ObservableCollection(Of SimpleDataViewModel)(OrderedSearchResultList.ToList)
                    listsToAdd.Add(ObservableCollectionWithMatches)
                End If

            Next

        End If

        ' BeginInvoke queues the filtering of the grid on the UI thread without waiting. The tree
        ' update below is queued after it.
        Dispatcher.BeginInvoke(Sub() SimpleDataModel1.Filter(_KeywordFilter, _FrequencyFilter, SelectedTagItems))

        'Fill Treeview:
        Dispatcher.BeginInvoke(Sub()
                                   ' For a frequency search the tree column gets the remembered
                                   ' width, at least 45 px. Otherwise the current pixel width is
                                   ' remembered and the column is auto-sized while the tree and
                                   ' splitter are hidden.
                                   If Not System.String.IsNullOrEmpty(_FrequencyFilter) Then
                                       cdTree1.Width = New GridLength(Math.Max(45, TreeGridLength), GridUnitType.Pixel)
                                       GridSplitterTree1.Visibility = Visibility.Visible
                                       ucTreeView1.Visibility = Visibility.Visible
                                       ucTreeView1.UpdateTree(TitleToRemove, listsToAdd)
                                   Else
                                       If cdTree1.Width.IsAbsolute Then TreeGridLength = cdTree1.Width.Value
                                       cdTree1.Width = New GridLength(250, GridUnitType.Auto)
                                       GridSplitterTree1.Visibility = Visibility.Collapsed
                                       ucTreeView1.Visibility = Visibility.Collapsed
                                   End If
                                   CircleProgress2.Run = False
                               End Sub)

    End Sub


    ''' <summary>
    ''' Because StartSearch calls RunWorkerAsync on the UI thread, this handler runs there too. The
    ''' sort descriptions are rebuilt from the current filter text boxes.
    ''' </summary>
    Private Sub BWAddItems_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles BWSearchItems.RunWorkerCompleted
        dgv1.Items.SortDescriptions.Clear()
        ' Filters combine, so sorts add up. A keyword plus a frequency sorts by MatchDelta,
        ' FrequencyMinimum, Title and Description in that order, and a tag filter appends Tags.
        Dim NoFilter As Boolean = System.String.IsNullOrEmpty(txtKeywordFilter.Text) And System.String.IsNullOrEmpty(txtFrequencyFilter.Text) And System.String.IsNullOrEmpty(SelectedTagItems)
        If Not System.String.IsNullOrEmpty(txtFrequencyFilter.Text) Then
            dgv1.Items.SortDescriptions.Add(New SortDescription("MatchDelta", ListSortDirection.Ascending))
            dgv1.Items.SortDescriptions.Add(New SortDescription("FrequencyMinimum", ListSortDirection.Ascending))

        End If

        If NoFilter Or Not System.String.IsNullOrEmpty(txtKeywordFilter.Text) Then
            dgv1.Items.SortDescriptions.Add(New SortDescription("Title", ListSortDirection.Ascending))
            dgv1.Items.SortDescriptions.Add(New SortDescription("Description", ListSortDirection.Ascending))

        End If
        If Not System.String.IsNullOrEmpty(SelectedTagItems) Then
            dgv1.Items.SortDescriptions.Add(New SortDescription("Tags", ListSortDirection.Ascending))

        End If


        btnSearch.IsEnabled = True

        ' Clearing SearchActive stops the timing, raises SearchFinished and restarts the timer for
        ' UpdateViewItems.
        SearchActive = False

    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        StartSearch()
    End Sub
    Private Delegate Sub NoArgDelegate()

    Private _KeywordFilter As String = ""
    Private _FrequencyFilter As String = ""
    Private _LastGridLength1 As New GridLength(12, GridUnitType.Pixel)
    Private _LastGridLength2 As New GridLength(320, GridUnitType.Pixel)
    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it re-queues itself at Loaded priority and
    ''' returns. A call made while a search is running is dropped, not queued.
    ''' </summary>
    Public Sub StartSearch()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New NoArgDelegate(AddressOf StartSearch), Windows.Threading.DispatcherPriority.Loaded, Nothing)
            Exit Sub

        End If

        If Not BWSearchItems.IsBusy Then
            ' The filter text is copied into fields here, on the UI thread, because the worker
            ' must not read the text boxes.
            _KeywordFilter = txtKeywordFilter.Text
            _FrequencyFilter = txtFrequencyFilter.Text
            BWSearchItems.RunWorkerAsync()

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds SelectedTagItems as each selected caption followed by a comma, for example
    ''' "Blue,Red,", and keeps the drop-down open for more clicks. The group indicators are
    ''' refreshed even when the change came from SetTagString.
    ''' </summary>
    Private Sub chkTag_Checked(sender As Object, e As RoutedEventArgs)
        If _TagUserClicked Then
            Dim Tag As String = ""
            For Each TagItem As TagInfoViewModel In SimpleDataViewModels.LTags
                If TagItem.IsSelected Then
                    Tag &= TagItem.Caption & ","
                End If
            Next
            SelectedTagItems = Tag
            cmbTags.IsDropDownOpen = True

        End If
        CheckGroupEnabled()
    End Sub

    ''' <summary>
    ''' Shows the keyword, frequency and tag indicators for the filters in use, and tells the
    ''' DataModel resource whether the match columns should show.
    ''' </summary>
    Private Sub CheckGroupEnabled()
        Dim EnableFreqencyGroup As Boolean

        Dim hasKeyWordFilter As Boolean = txtKeywordFilter.Text.Trim.Length > 0
        If hasKeyWordFilter Then
            RectGroupKeyword.Visibility = Visibility.Visible
        Else
            RectGroupKeyword.Visibility = Visibility.Collapsed
        End If


        ' Each character is passed to kHzMhzToHz on its own. The frequency indicator shows as soon
        ' as one character converts to a value above zero.
        Dim SearchText As String = txtFrequencyFilter.Text
        Dim j As Integer = 0
        While j < SearchText.Length
            Dim Sign As String = SearchText(j)
            Dim Frequency As Single = kHzMhzToHz(Sign)
            If Frequency > 0 Then
                EnableFreqencyGroup = True
                Exit While
            End If
            j += 1
        End While

        If EnableFreqencyGroup Then
            RectGroupFrequency.Visibility = Visibility.Visible
        Else
            RectGroupFrequency.Visibility = Visibility.Collapsed
        End If


        If Not System.String.IsNullOrEmpty(SelectedTagItems) Then
            RectGroupTag.Visibility = Visibility.Visible
        Else
            RectGroupTag.Visibility = Visibility.Collapsed
        End If

        Dim DataModel As DataModel = LayoutRoot.FindResource("DataModel1")
        ' Removing the handler before adding it keeps one subscription however often this method
        ' runs, so each EditModeActive change is handled once.
        RemoveHandler DataModel.PropertyChanged, AddressOf DataModel1_PropertyChanged
        AddHandler DataModel.PropertyChanged, AddressOf DataModel1_PropertyChanged
        DataModel.FrequencyMatchVisible = txtFrequencyFilter.Text.Trim.Length > 0
    End Sub

    Private Sub txtKeywordFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        CheckGroupEnabled()
    End Sub

    Private Sub txtFrequencyFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        CheckGroupEnabled()
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so the named controls exist. The page then attaches to
    ''' the main window's NavigationService, creates the refresh timer and hides the file menu until
    ''' the service password is given.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        _Nav = MainWindow.NavigationService '//http://www.wpftutorial.net/NavigationWindows.html

        ' Add any initialization after the InitializeComponent() call.
        TmrUpdateItemsInViewPropertyCollection = New Windows.Threading.DispatcherTimer()
        TmrUpdateItemsInViewPropertyCollection.Interval = TimeSpan.FromMilliseconds(500)
        MenuFile1.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Enter in either filter box starts a search. The text is captured at that moment.
    ''' </summary>
    Private Sub txtKeywordFilter_KeyDown(sender As Object, e As KeyEventArgs) Handles txtKeywordFilter.KeyDown, txtFrequencyFilter.KeyDown
        If e.Key = Key.Enter Then
            StartSearch()
        End If
    End Sub

    ''' <summary>
    ''' Resets the start page's search mode, so the next load of this page does not reapply an
    ''' earlier search or skip the saved tags.
    ''' </summary>
    Private Sub PageDatabaseView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        PageSearchStart.SearchMode = PageSearchStart.SearchModeEnum.None
    End Sub
    ''' <summary>
    ''' The TextBlock's Tag holds a URL template. "%hash%", "%id%" and "%title%" are replaced with
    ''' the encoded values of the row, and the result opens in the default handler only if it is an
    ''' absolute http or https URI.
    ''' </summary>
    Private Sub btnManufacturer_Click(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim txt As TextBlock = CType(sender, TextBlock)
            Dim Item As SimpleDataViewModel = CType(txt.DataContext, SimpleDataViewModel)
            Dim Url As String = txt.Tag.ToString

            Url = Url.Replace("%hash%", HtmlUrlEncode(Item.UniqueHash))
            Url = Url.Replace("%id%", HtmlUrlEncode(Item.Id))
            Url = Url.Replace("%title%", HtmlUrlEncode(Item.Title))

            Dim TargetUri As Uri = Nothing
            If Uri.TryCreate(Url, UriKind.Absolute, TargetUri) AndAlso (TargetUri.Scheme = Uri.UriSchemeHttp OrElse TargetUri.Scheme = Uri.UriSchemeHttps) Then
                System.Diagnostics.Process.Start(TargetUri.AbsoluteUri)
            End If
        Catch ex As Exception
            MessageBox.Show("#Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turning edit mode off stores the two editor column widths and collapses them to zero.
    ''' Turning it on restores the stored widths, which start at 12 and 320 px.
    ''' </summary>
    Private Sub DataModel1_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If e.PropertyName = "EditModeActive" Then
                Dim DataModel As DataModel = CType(sender, DataModel)
                If DataModel.EditModeActive Then
                    EditGridColumn1.Width = _LastGridLength1
                    EditGridColumn2.Width = _LastGridLength2
                Else
                    _LastGridLength1 = EditGridColumn1.Width
                    _LastGridLength2 = EditGridColumn2.Width

                    EditGridColumn1.Width = New GridLength(0)
                    EditGridColumn2.Width = New GridLength(0)
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub


    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs) Handles btnLoad.Click
        UpdateOutputFrequencyItemsNow(True)
    End Sub

    ''' <summary>
    ''' Hands on the frequencies of the selected rows only, unlike UpdateViewItems, with the same
    ''' notes and counters. If any row had frequencies, the database is saved so the raised use
    ''' counts persist.
    ''' </summary>
    Private Sub UpdateOutputFrequencyItemsNow(IncreaseUseCount As Boolean)
        If SelectedFrequencyItems Is Nothing Then SelectedFrequencyItems = New ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Dim ObsColl As ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        ObsColl = New ResettableObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)

        Dim bHasMatch As Boolean = False
        For Each DatabaseItem As SimpleDataViewModel In (From ObjItem As Object In CType(dgv1.SelectedItems, System.Collections.IEnumerable).Cast(Of Object) Where ObjItem.GetType Is GetType(SimpleDataViewModel) Select ObjItem)
            'Database Item:
            If DatabaseItem.FrequencyItems IsNot Nothing Then
                For Each FrequencyItem As FrequencyInterfaceLibrary.FrequencySet In DatabaseItem.FrequencyItems
                    Dim NewFrequencyItem As FrequencyInterfaceLibrary.FrequencySet = FrequencyItem
                    NewFrequencyItem.MeasureValuePercent = DatabaseItem.MeasureValuePercent
                    NewFrequencyItem.IsSelected = True
                    NewFrequencyItem.IsProtected = DatabaseItem.IsProtected
                    AddToDic(NewFrequencyItem.Notes, "Title", DatabaseItem.Title)
                    AddToDic(NewFrequencyItem.Notes, "MatchDelta", DatabaseItem.MatchDelta)
                    AddToDic(NewFrequencyItem.Notes, "MatchColor", DatabaseItem.MatchColor)
                    ObsColl.Add(NewFrequencyItem)
                Next

                DatabaseItem.StatisticCountLocal += 1
                DatabaseItem.StatisticCountLocalChanged = True
                bHasMatch = True
            End If
        Next

        SelectedFrequencyItems = ObsColl

        If bHasMatch Then
            ' The XmlFactory is told to overwrite only when the file does not exist yet, and it is
            ' disposed right after the save.
            Using xf As New XmlFactory(fiDatabase, Overwrite:=Not IO.File.Exists(fiDatabase.FullName))
                SimpleDataModel1.Save(fiDatabase, True, xf)
            End Using
        End If

    End Sub
    ''' <summary>
    ''' SearchDone makes this run once per request from the start page, and only when navigation
    ''' reached this page's shared instance.
    ''' </summary>
    Private Sub _Nav_Navigated(sender As Object, e As NavigationEventArgs) Handles _Nav.Navigated
        If Not PageSearchStart.SearchDone Then
            PageSearchStart.SearchDone = True
            If e.Content IsNot Nothing AndAlso e.Content Is Application.PageDatabaseViewInstance Then
                LoadDatabase()
                SetSearchModeForStart()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the start page's text into the filter that matches its mode and starts a search.
    ''' ResetSearchFilter clears only the text boxes, so in Tag mode the tags come from the start
    ''' text, while other modes keep the current tags.
    ''' </summary>
    Private Sub SetSearchModeForStart()
        Select Case PageSearchStart.SearchMode
            Case PageSearchStart.SearchModeEnum.Text
                ResetSearchFilter()
                txtKeywordFilter.Text = PageSearchStart.SearchText
            Case PageSearchStart.SearchModeEnum.Frequency
                ResetSearchFilter()
                txtFrequencyFilter.Text = PageSearchStart.SearchText
            Case PageSearchStart.SearchModeEnum.Tag
                ResetSearchFilter()
                SelectedTagItems = PageSearchStart.SearchText
            Case PageSearchStart.SearchModeEnum.FullList
                ResetSearchFilter()
            ' With no mode set, the existing filters are kept and the search below reruns them.
            Case Else
                ''Nothing
        End Select
        StartSearch()
    End Sub

    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearch.Click
        ClearSearchResult()
    End Sub

    ''' <summary>
    ''' Re-queues itself when called off the UI thread. It clears every item's IsSelected and the
    ''' grid selection, empties the text filters, starts an unfiltered search and refreshes the tag
    ''' list.
    ''' </summary>
    Sub ClearSearchResult()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New NoArgDelegate(AddressOf ClearSearchResult))
        Else
            For Each Item In dgv1.Items
                If TypeOf Item Is SimpleDataViewModel Then
                    CType(Item, SimpleDataViewModel).IsSelected = False
                End If
            Next
            dgv1.UnselectAll()
            ResetSearchFilter()
            StartSearch()
            SimpleDataModel1.UpdateTagList()
        End If
    End Sub

    Private Sub ResetSearchFilter()
        txtKeywordFilter.Text = ""
        txtFrequencyFilter.Text = ""
    End Sub


    ''' <summary>
    ''' Stores "1" or "0", the values MainWindow_Loaded compares against.
    ''' </summary>
    Private Sub chkAutoSynchronizeStatistic_Checked(sender As Object, e As RoutedEventArgs)
        Dim sValue As String = "0"
        If chkAutoSynchronizeStatistic.IsChecked Then sValue = "1"
        AppSettings.StoreSetting("chkAutoSynchronizeStatistic", sValue)
    End Sub

    ''' <summary>
    ''' Clears the file attributes so the model can write the file. The sync time is stored as ticks
    ''' before the statistics are submitted, and a delayed download follows.
    ''' </summary>
    Private Sub btnSynchronizeStatistic_Click(sender As Object, e As RoutedEventArgs) Handles btnSynchronizeStatistic.Click

        Try
            File.SetAttributes(fiDatabase.FullName, FileAttributes.Normal)
        Catch ex As Exception

        End Try

        AppSettings.StoreSetting("LastSyncDate", DateTime.Now.Ticks.ToString)
        SimpleDataModel1.SubmitStatisticToWeb(fiDatabase)

        DownloadStatisticFromWebAsync()

    End Sub

    ''' <summary>
    ''' A background thread does not keep the process alive, so closing the app during the wait or
    ''' download does not block.
    ''' </summary>
    Private Sub DownloadStatisticFromWebAsync()
        Dim thr As New System.Threading.Thread(AddressOf DownloadStatisticThread)
        thr.IsBackground = True
        thr.Start()
    End Sub

    Private Sub DownloadStatisticThread()
        ' The fixed ten-second wait puts the download that follows a submit well after it.
        System.Threading.Thread.Sleep(10000)
        SimpleDataModel1.DownloadStatisticFromWeb(fiDatabase)

    End Sub

    ''' <summary>
    ''' The address is stored through the same flagged StoreSetting call that MainWindow_Loaded
    ''' reads back. The button stays disabled until the text changes again.
    ''' </summary>
    Private Sub btnSaveEmailAddress_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveEmailAddress.Click
        AppSettings.StoreSetting("txtEmailAddress", txtEmailAddress.Text, True)
        btnSaveEmailAddress.IsEnabled = False
    End Sub

    Private Sub txtEmailAddress_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtEmailAddress.TextChanged
        ' Saving is possible only while IsEmail accepts the text.
        btnSaveEmailAddress.IsEnabled = IsEmail(txtEmailAddress.Text)
    End Sub

    ''' <summary>
    ''' When leaving with unsaved changes through Back in edit mode, asks whether to save. The
    ''' question is asked at most once every ten seconds, counted from the page's creation or the
    ''' last prompt.
    ''' </summary>
    Private Sub _Nav_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles _Nav.Navigating
        If SimpleDataModel1.SaveNeeded Then
            If e.NavigationMode = NavigationMode.Back Then
                'Save database?
                If chkIsEditable.IsChecked Then

                    If DateTime.Now.Subtract(dtLastSaveMessage).TotalSeconds > 10 Then
                        dtLastSaveMessage = DateTime.Now
                        If MessageBox.Show("Save database?", "Database", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
                            SimpleDataModel1.Save(fiDatabase)
                        End If
                    End If
                End If
            End If
        End If

        ' Navigation other than New stores the tag selection, which MainWindow_Loaded restores
        ' outside Tag mode.
        If Not e.NavigationMode = NavigationMode.[New] Then
            AppSettings.StoreSetting("SelectedTagItems", SelectedTagItems)
        End If
    End Sub

    ''' <summary>
    ''' Any cell edit marks the model dirty, which drives btnSaveNeeded and the save prompt on Back
    ''' navigation.
    ''' </summary>
    Private Sub dgv1_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgv1.CellEditEnding
        SimpleDataModel1.SaveNeeded = True
    End Sub

    ''' <summary>
    ''' Shows or hides the editor column through EditModeActive. Clearing the selection raises
    ''' SelectionChanged, which re-evaluates whether the editor is enabled.
    ''' </summary>
    Private Sub chkIsEditable_Click(sender As Object, e As RoutedEventArgs) Handles chkIsEditable.Click
        CType(LayoutRoot.FindResource("DataModel1"), DataModel).EditModeActive = chkIsEditable.IsChecked
        dgv1.SelectedIndex = -1

    End Sub

    ''' <summary>
    ''' The unlock page presumably stores the EditorUnlockCode that CheckUnlockCode compares on the
    ''' next load.
    ''' </summary>
    Private Sub btnEditorModeUnlock_Click(sender As Object, e As RoutedEventArgs) Handles btnEditorModeUnlock.Click
        MainWindow.NavigationService.Navigate(GetNavigationUri("/PageUnlockEditor.xaml"))

    End Sub

    ''' <summary>
    ''' Trims copied rows to the readable columns. Removing from the highest index down keeps the
    ''' lower indices valid: 10 cells leave columns 0, 2, 3 and 4. Rows with another cell count are
    ''' copied unchanged.
    ''' </summary>
    Private Sub dgv1_CopyingRowClipboardContent(sender As Object, e As DataGridRowClipboardEventArgs) Handles dgv1.CopyingRowClipboardContent
        Try
            If e.ClipboardRowContent.Count = 10 Then
                e.ClipboardRowContent.RemoveAt(9)
                e.ClipboardRowContent.RemoveAt(8)
                e.ClipboardRowContent.RemoveAt(7)
                e.ClipboardRowContent.RemoveAt(6)
                e.ClipboardRowContent.RemoveAt(5)
                e.ClipboardRowContent.RemoveAt(1)
            ElseIf e.ClipboardRowContent.Count = 13 Then
                e.ClipboardRowContent.RemoveAt(12)
                e.ClipboardRowContent.RemoveAt(11)
                e.ClipboardRowContent.RemoveAt(10)
                e.ClipboardRowContent.RemoveAt(9)
                e.ClipboardRowContent.RemoveAt(8)
                e.ClipboardRowContent.RemoveAt(4)
                e.ClipboardRowContent.RemoveAt(1)
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub DataGridTemplateColumn_CopyingCellClipboardContent(sender As Object, e As DataGridCellClipboardEventArgs)

    End Sub

    ''' <summary>
    ''' Copies the match delta as text formatted by HzToKhzMhz instead of the cell's template
    ''' content.
    ''' </summary>
    Private Sub DataGridTemplateColumn_CopyingCellClipboardContent_1(sender As Object, e As DataGridCellClipboardEventArgs)
        If TypeOf e.Item Is SimpleDataViewModel Then
            Dim rowSelectedItem = CType(e.Item, SimpleDataViewModel)
            e.Content = HzToKhzMhz(CSng(rowSelectedItem.MatchDelta), False)
        End If

    End Sub
    ''' <summary>
    ''' Protected rows copy an empty cell. Other rows copy their best match string, or the frequency
    ''' range when there is none.
    ''' </summary>
    Private Sub DataGridTemplateColumn_CopyingCellClipboardContent_2(sender As Object, e As DataGridCellClipboardEventArgs)
        If TypeOf e.Item Is SimpleDataViewModel Then
            Dim rowSelectedItem = CType(e.Item, SimpleDataViewModel)

            If rowSelectedItem.IsProtected = True Then
                e.Content = ""
            Else
                If Not System.String.IsNullOrEmpty(rowSelectedItem.MatchBestFrequencyString) Then
                    e.Content = rowSelectedItem.MatchBestFrequencyString
                Else
                    e.Content = rowSelectedItem.FrequencyRangeString
                End If
            End If


        End If

    End Sub

    ''' <summary>
    ''' Only the exact password shows the file menu; any other input, including a cancelled prompt,
    ''' hides it again.
    ''' </summary>
    Private Sub btnShowMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles btnShowMenuItem.Click
        Dim sPassword As String = InputBox("Password: ", "Service mode (type '819' to show file MenuBar)")
        If sPassword = "819" Then
            MenuFile1.Visibility = Visibility.Visible
        Else
            MenuFile1.Visibility = Visibility.Collapsed
        End If


    End Sub

    ''' <summary>
    ''' Reads the range file as "title;frequency;range" lines and adds a range tag to each filtered
    ''' item that has frequencies. A range is taken from the first title contained in the item's
    ''' title. Failing that, the best fuzzy title match above 50 percent within 2000 of the item's
    ''' first frequency is used. Failing that, the first range at or above that frequency is used,
    ''' if it lies within 2000.
    ''' </summary>
    Private Sub btnDetectRanges_Click(sender As Object, e As RoutedEventArgs) Handles btnDetectRanges.Click
        Dim RangeList As New List(Of RangeItem)

        Dim RangeText As String = ""
        If _fiRangeFile IsNot Nothing Then
            _fiRangeFile.Refresh()
            If _fiRangeFile.Exists Then
                RangeText = My.Computer.FileSystem.ReadAllText(_fiRangeFile.FullName, System.Text.Encoding.UTF8)
            End If
        End If


        ' Splitting on CR and dropping LF handles both CRLF and CR line ends. A file with LF alone
        ' reads as one line.
        Dim lines() As String = RangeText.Split(vbCr)

        For jLine = 0 To lines.Length - 1
            Dim s As String = lines(jLine)
            s = s.Replace(vbLf, "")
            If Not System.String.IsNullOrEmpty(s) Then

                If s.Contains(";") Then
                    Dim freq As Double
                    ' The second field is parsed with the current culture. Lines with no positive
                    ' frequency are skipped.
                    If Double.TryParse(s.Split(";"c)(1), freq) Then
                        If freq > 0 Then
                            Dim RangeItem As New RangeItem
                            RangeItem.Title = s.Split(";"c)(0)
                            RangeItem.Title = RangeItem.Title.Replace("(", "").Replace(")", "")
                            RangeItem.Frequency = freq
                            RangeItem.Range = s.Split(";"c)(2)
                            RangeList.Add(RangeItem)
                        End If
                    End If

                End If
            End If
        Next
        ' Sorting by frequency makes the third search below find the nearest range at or above the
        ' item's frequency first.
        RangeList = (From RI As RangeItem In RangeList Order By RI.Frequency).ToList
        For Each FilteredItem As Object In SimpleDataModel1.FilteredItems
            If TypeOf FilteredItem Is SimpleDataViewModel Then
                Dim sdv As SimpleDataViewModel = CType(FilteredItem, SimpleDataViewModel)
                If sdv.FrequencyItems.Count > 0 Then
                    ' The lowercased range title must appear inside the lowercased item title.
                    ' Among several hits the lowest frequency wins because of the sort.
                    Dim item As RangeItem = (From RI As RangeItem In RangeList Where sdv.Title.ToLower.Contains(RI.Title.ToLower.Trim)).FirstOrDefault
                    If item Is Nothing Then
                        Dim Match As RangeItem = Nothing
                        For jItems = 0 To RangeList.Count - 1
                            RangeList(jItems).MatchPercent = MatchPercent(RangeList(jItems).Title, sdv.Title)
                            If Match Is Nothing OrElse Match.MatchPercent < RangeList(jItems).MatchPercent Then
                                Match = RangeList(jItems)
                            End If
                        Next
                        If Match IsNot Nothing Then
                            ' With ranges at 1000 and 5000 and a fuzzy best match of 60 percent
                            ' for the 5000 entry, an item at 4500 takes it (difference 500). An
                            ' item at 2500 does not (difference 2500).
                            If Match.MatchPercent > 50 Then
                                If Math.Abs(Match.Frequency - sdv.FrequencyItems(0).Frequency) < 2000 Then
                                    item = Match
                                End If
                            End If
                        End If
                    End If
                    If item Is Nothing Then
                        ' Stops at the first range not below the item's frequency even if it is
                        ' too far away. With ranges at 1000 and 5000, an item at 2000 reaches
                        ' 5000, which is 3000 away, and gets no tag.
                        For jItems = 0 To RangeList.Count - 1
                            If RangeList(jItems).Frequency >= sdv.FrequencyItems(0).Frequency Then
                                If Math.Abs(RangeList(jItems).Frequency - sdv.FrequencyItems(0).Frequency) < 2000 Then
                                    item = RangeList(jItems)
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    If item IsNot Nothing Then
                        Dim range As String = item.Range
                        sdv.AddTag(range)
                    End If
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds the item the tree reports, straight into the model's item list, on the handler's
    ''' thread.
    ''' </summary>
    Private Sub ucTreeView1_UnknownFrequencyToAdd(sender As Object, Item As SimpleDataViewModel) Handles ucTreeView1.UnknownFrequencyToAdd
        SimpleDataModel1.Items.Add(Item)
    End Sub

    ''' <summary>
    ''' Shows the wait message while the device processes a new export string.
    ''' </summary>
    Private WithEvents fMessageBox As New frmMessageBox


    ''' <summary>
    ''' Default texts for the dialogs, passed to cLanguage.GetWord in RefreshLanguage under keys of
    ''' the same names.
    ''' </summary>
    Dim MsgDeleteAllItemsString As String = "Delete all items?"
    Dim MsgErrorWhileImportingFile As String = "File could not be imported:?"
    Dim MsgKillDatabaseInTheDevice As String = "Delete the list in the device? This procedure will kill the database in the device."
    Dim MsgPleaseWaitForDeviceResponse As String = "Please wait for device response. Do not touch the device or software. Keep patient!"
    Dim MsgExportToDeviceQuestion1 As String = "Export items to the device?"
    Dim MsgExportToDeviceQuestion2 As String = "Selected"
    Dim MsgExportToDeviceQuestion3 As String = "items."

    Private WithEvents cLanguage As clsLanguage2011
    ''' <summary>
    ''' The value is cast to clsLanguage2011, so assigning any other ILanguage implementation throws
    ''' InvalidCastException. Nothing is accepted and clears the language.
    ''' </summary>
    Public Property LanguageItem As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            If Not CType(value, clsLanguage2011) Is cLanguage Then
                cLanguage = CType(value, clsLanguage2011)
                RefreshLanguage()
            End If
        End Set
    End Property


    Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        RefreshLanguage()
    End Sub
    ''' <summary>
    ''' Refreshing with AutoGenerate set lets every key this page uses be created when the language
    ''' object collects its keys.
    ''' </summary>
    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        RefreshLanguage(True)
    End Sub
    ''' <summary>
    ''' Applies the current language to the controls by key and loads the dialog texts. Without a
    ''' language object nothing changes, and the English defaults stay.
    ''' </summary>
    Private Sub RefreshLanguage(Optional ByVal AutoGenerateIfNotAvailable As Boolean = False)
        If cLanguage IsNot Nothing Then
            clsLanguageControlHelper.SetLanguageToControls("txtFilterText", cLanguage, txtFilterText, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtFilterFrequency", cLanguage, txtFilterFrequency, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtFilterTag", cLanguage, txtFilterTag, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("txtSearchText", cLanguage, txtSearchText, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtLoadText", cLanguage, txtLoadText, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("dgvSimpleDatabase", cLanguage, dgv1, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtTimeDatabaseText", cLanguage, txtTimeDatabaseText, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtDatabaseItemsAllText", cLanguage, txtDatabaseItemsAllText, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtFilterCountText", cLanguage, txtFilterCountText, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtSelectedCountText", cLanguage, txtSelectedCountText, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtSaveNeeded", cLanguage, txtSaveNeeded, AutoGenerateIfNotAvailable)

            ' btnClearSearch shares the "txtLoadText" key, so it shows the same text as
            ' txtLoadText.
            clsLanguageControlHelper.SetLanguageToControls("txtLoadText", cLanguage, btnClearSearch, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("MenuFile1", cLanguage, MenuFile1, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnClear", cLanguage, btnClear, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnSaveDatabase", cLanguage, btnSaveDatabase, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnLoadDatabase", cLanguage, btnLoadDatabase, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnImportFromFile", cLanguage, btnImportFromFile, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnExportToFile", cLanguage, btnExportToFile, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnPrint", cLanguage, btnPrint, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("MenuDevice1", cLanguage, MenuDevice1, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnClearDevice", cLanguage, btnClearDevice, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnExportToDevice", cLanguage, btnExportToDevice, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("MenuEdit1", cLanguage, MenuEdit1, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnCopyToClipboard", cLanguage, btnCopyToClipboard, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnCopyFromClipboard", cLanguage, btnCopyFromClipboard, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("chkIsEditable", cLanguage, chkIsEditable, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("chkDemoToolbar", cLanguage, chkDemoToolbar, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("MenuOnline1", cLanguage, MenuOnline1, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("txtEmailMenu1", cLanguage, txtEmailMenu1, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnSaveEmailAddress", cLanguage, btnSaveEmailAddress, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnSynchronizeStatistic", cLanguage, btnSynchronizeStatistic, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("chkAutoSynchronizeStatistic", cLanguage, chkAutoSynchronizeStatistic, AutoGenerateIfNotAvailable)

            clsLanguageControlHelper.SetLanguageToControls("btnShowMenuItem", cLanguage, btnShowMenuItem, AutoGenerateIfNotAvailable)

            cLanguage.GetWord("MsgDeleteAllItemsString", MsgDeleteAllItemsString, AutoGenerateIfNotAvailable)
            cLanguage.GetWord("MsgErrorWhileImportingFile", MsgErrorWhileImportingFile, AutoGenerateIfNotAvailable)
            cLanguage.GetWord("MsgKillDatabaseInTheDevice", MsgKillDatabaseInTheDevice, AutoGenerateIfNotAvailable)
            cLanguage.GetWord("MsgPleaseWaitForDeviceResponse", MsgPleaseWaitForDeviceResponse, AutoGenerateIfNotAvailable)
            cLanguage.GetWord("MsgExportToDeviceQuestion1", MsgExportToDeviceQuestion1, AutoGenerateIfNotAvailable)
            cLanguage.GetWord("MsgExportToDeviceQuestion2", MsgExportToDeviceQuestion2, AutoGenerateIfNotAvailable)
            cLanguage.GetWord("MsgExportToDeviceQuestion3", MsgExportToDeviceQuestion3, AutoGenerateIfNotAvailable)

            ' The tree's texts are always requested with AutoGenerate set, whatever this call
            ' received.
            cLanguage.GetWord("UnKnownSolratixTitle", ucTreeView1.UnKnownSolratixTitle, True)
            cLanguage.GetWord("UnKnownSolratixDescription", ucTreeView1.UnKnownSolratixDescription, True)
            clsLanguageControlHelper.SetLanguageToControls("txtSearchResultTitle", cLanguage, ucTreeView1.txtSearchResultTitle, True)
        End If

    End Sub

    ''' <summary>
    ''' Clears the loaded items after confirmation. The file on disk changes only when the list is
    ''' saved.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        If MessageBox.Show(MsgDeleteAllItemsString, "", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            SimpleDataModel1.Items.Clear()
        End If

    End Sub


    Private dlgSave As Forms.SaveFileDialog
    Private dlgLoad As Forms.OpenFileDialog

    ''' <summary>
    ''' Imports several files in one go. ".ft3" files load through the model; any other name goes
    ''' through FileImportForOld into the current item list. An error is reported per file, so one
    ''' bad file does not stop the rest.
    ''' </summary>
    Private Sub btnImportFromFile_Click(sender As Object, e As RoutedEventArgs) Handles btnImportFromFile.Click
        If dlgLoad Is Nothing Then
            dlgLoad = New Forms.OpenFileDialog
            dlgLoad.Multiselect = True
            dlgLoad.Filter = "F-SCANT 3|*.ft3|Frequency list 2000|*.txt"
            dlgLoad.FilterIndex = 1
        End If

        If dlgLoad.ShowDialog = Forms.DialogResult.OK Then
            Try
                swSearchtime.Reset()
                swSearchtime.Start()
                For Each sFile As String In dlgLoad.FileNames
                    Try
                        If sFile.ToLower.EndsWith(".ft3") Then
                            SimpleDataModel1.LoadDelayed(New FileInfo(sFile))
                        Else

                            Dim oldImport = New FileImportForOld
                            oldImport.Load(New FileInfo(sFile), SimpleDataModel1.Items)
                        End If


                    Catch ex As Exception
                        MessageBox.Show(MsgErrorWhileImportingFile & vbNewLine & ex.Message, "#Error [881]")
                    End Try
                    ' DoEvents lets the window repaint between files on this UI-thread loop.
                    Forms.Application.DoEvents()
                Next

            Catch ex As Exception
                MessageBox.Show(MsgErrorWhileImportingFile & vbNewLine & ex.Message, "#Error [882]")
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Saves all items to a chosen file. Timing, progress reset and the ms display run even when
    ''' the dialog is cancelled.
    ''' </summary>
    Private Sub btnExportToFile_Click(sender As Object, e As RoutedEventArgs) Handles btnExportToFile.Click
        If dlgSave Is Nothing Then
            dlgSave = New Forms.SaveFileDialog
            dlgSave.Filter = "F-SCANT 3|*.ft3"
            dlgSave.FilterIndex = 1
        End If
        If dlgSave.ShowDialog = Forms.DialogResult.OK Then
            Try
                swSearchtime.Reset()
                swSearchtime.Start()
                SimpleDataModel1.Save(New FileInfo(dlgSave.FileName))

            Catch ex As Exception
                MessageBox.Show("#Error while saving file: " & vbNewLine & ex.Message)
            End Try
        End If

        swSearchtime.Stop()
        SimpleDataModel1.Progress = 0
        txtTimeDatabase.Text = swSearchtime.ElapsedMilliseconds.ToString & "ms"


    End Sub

    ''' <summary>
    ''' Clearing the device means exporting a list with one item titled "EMPTY" with one default
    ''' frequency. The string is published through DatabaseStringForDevice and a fixed 20 is passed
    ''' to the wait message.
    ''' </summary>
    Private Sub btnClearDevice_Click(sender As Object, e As RoutedEventArgs) Handles btnClearDevice.Click
        If MessageBox.Show(MsgKillDatabaseInTheDevice, "", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then

            ' The F-SCANT string is built from a single "EMPTY" item.
            Dim ETF As New ExportToLorsatroDevice


            ''Render Database String:
            Dim DatabaseItems As New List(Of SimpleDataViewModel)
            Dim K As New SimpleDataViewModel
            K.Title = "EMPTY"
            K.FrequencyItems.Add(New FrequencyInterfaceLibrary.FrequencySet)
            DatabaseItems.Add(K)
            Dim s As String = ETF.GetLorsatroString(DatabaseItems)
            ' Assigning "" first forces a change notification even when the new string equals the
            ' previous export.
            DatabaseStringForDevice = ""
            DatabaseStringForDevice = s

            fMessageBox.ShowMessage(MsgPleaseWaitForDeviceResponse, 20)


        End If

    End Sub

    ''' <summary>
    ''' Exports the selected rows, or every row when at most one is selected, after confirming the
    ''' count. The wait value is the string length divided by 475, plus 10, passed to myTrim with 10
    ''' and 180. A 47,500-character string gives 110.
    ''' </summary>
    Private Sub btnExportToDevice_Click(sender As Object, e As RoutedEventArgs) Handles btnExportToDevice.Click

        If dgv1.SelectedItems.Count <= 1 Then
            dgv1.SelectAll()
        End If
        ' DoEvents lets SelectAll update the grid before SelectedItems is counted for the
        ' question.
        Forms.Application.DoEvents()
        If MessageBox.Show(MsgExportToDeviceQuestion1 & vbNewLine & MsgExportToDeviceQuestion2 & ": " & dgv1.SelectedItems.Count.ToString & " " & MsgExportToDeviceQuestion3, "", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            Dim ETF As New ExportToLorsatroDevice

            ''Render Database String:
            Dim DatabaseItems As New List(Of SimpleDataViewModel)
            For Each Item As SimpleDataViewModel In (From ObjItem As Object In CType(dgv1.SelectedItems, System.Collections.IEnumerable).Cast(Of Object) Where ObjItem.GetType Is GetType(SimpleDataViewModel) Select ObjItem)
                DatabaseItems.Add(Item)
            Next
            Dim s As String = ETF.GetLorsatroString(DatabaseItems)
            DatabaseStringForDevice = ""
            DatabaseStringForDevice = s
            fMessageBox.ShowMessage(MsgPleaseWaitForDeviceResponse, CInt(myTrim(s.Length / (600 - 125) + 10, 10, TimeSpan.FromMinutes(3).TotalSeconds)))
        End If

    End Sub

    ''' <summary>
    ''' Writes one line per selected row, "Title" or in edit mode "Title: 1.000;2.500;", using the
    ''' current culture. btnCopyFromClipboard_Click reads this format back. The button is disabled
    ''' during the copy and enabled again after a 100 ms pause.
    ''' </summary>
    Private Sub btnCopyToClipboard_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyToClipboard.Click
        btnCopyToClipboard.IsEnabled = False
        Dim withValues As Boolean = chkIsEditable.IsChecked
        Forms.Application.DoEvents()
        If SimpleDataModel1 IsNot Nothing Then

            Dim sbFullText As New StringBuilder
            Dim listOfTitels As New List(Of String)
            Try
                For Each Item As SimpleDataViewModel In (From ObjItem As Object In CType(dgv1.SelectedItems, System.Collections.IEnumerable).Cast(Of Object) Where ObjItem.GetType Is GetType(SimpleDataViewModel) Select ObjItem)
                    ' Both the grid selection and IsSelected must hold, so rows selected only in
                    ' the grid are skipped.
                    If Item.IsSelected Then
                        sbFullText.Append(Item.Title)
                        If withValues Then
                            sbFullText.Append(": ")
                            For Each Freq As FrequencyInterfaceLibrary.FrequencySet In Item.FrequencyItems
                                sbFullText.Append(Freq.Frequency.ToString("0.000") & ";")
                            Next
                        End If
                        sbFullText.AppendLine()
                    End If
                Next
            Catch ex As Exception

            End Try
            Try
                ' Clipboard access can fail while another process holds it. The error is ignored
                ' and nothing is copied.
                Clipboard.Clear()
                Clipboard.SetText(sbFullText.ToString)
            Catch ex As Exception
            End Try
        End If

        System.Threading.Thread.Sleep(100)
        btnCopyToClipboard.IsEnabled = True


    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        cPrint.PrintControl(PanelDgvAndSearchResult)
    End Sub

    ''' <summary>
    ''' Builds one new item per non-blank clipboard line. Text before the first ":" becomes the
    ''' title, and each non-blank ";" token after it becomes a frequency through kHzMhzToHz. "Alpha:
    ''' 100;200" gives "Alpha" with two frequencies.
    ''' </summary>
    Private Sub btnCopyFromClipboard_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyFromClipboard.Click

        btnCopyFromClipboard.IsEnabled = False
        Forms.Application.DoEvents()
        Try
            Dim s As String = Clipboard.GetText
            ' Replacing LF with CR makes CRLF text split into empty lines, which the blank check
            ' skips.
            s = s.Replace(vbLf, vbCr)
            For Each r As String In s.Split(vbCr)
                If Not System.String.IsNullOrEmpty(r.Trim) Then
                    Dim ViewModel As New SimpleDataViewModel
                    Dim sKeyword As String
                    Dim sFrequency As String = ""
                    If r.Contains(":") Then
                        sKeyword = r.Substring(0, r.IndexOf(":"))
                        sFrequency = r.Substring(r.IndexOf(":") + ":".Length)
                    Else
                        sKeyword = r
                    End If

                    ViewModel.Title = sKeyword

                    For Each rr As String In sFrequency.Split(";"c)

                        If Not System.String.IsNullOrEmpty(rr.Trim) Then
                            Dim f As New FrequencyInterfaceLibrary.FrequencySet
                            f.Frequency = kHzMhzToHz(rr)
                            ViewModel.FrequencyItems.Add(f)
                        End If
                    Next
                    SimpleDataModel1.Items.Add(ViewModel)
                End If
            Next

        Catch ex As Exception
        End Try
        System.Threading.Thread.Sleep(100)
        btnCopyFromClipboard.IsEnabled = True

    End Sub


    ''' <summary>
    ''' Finishes the sequence LoadDatabase started: it shows the load time and item count and clears
    ''' SaveNeeded, because the loaded data matches the file. It then applies the start page's
    ''' search mode and asks the tree to reload.
    ''' </summary>
    Private Sub SimpleDataModel_LoadFinished() Handles SimpleDataModel1.LoadFinished
        swSearchtime.Stop()
        SimpleDataModel1.Progress = 0
        txtTimeDatabase.Text = swSearchtime.ElapsedMilliseconds.ToString & "ms"
        txtDatabaseAll.Text = SimpleDataModel1.Items.Count.ToString
        SimpleDataModel1.SaveNeeded = False
        ' Selecting every row and then clearing the selection raises SelectionChanged for all of
        ' them, which resets each item's IsSelected flag.
        dgv1.SelectAll()
        dgv1.SelectedItems.Clear()
        SetSearchModeForStart()
        ucTreeView1.LoadNeeded = True
    End Sub
    ''' <summary>
    ''' Starts at page creation, so the Back-navigation save prompt is held back for the first ten
    ''' seconds.
    ''' </summary>
    Private dtLastSaveMessage As Date = Date.Now
    ''' <summary>
    ''' Deletes the database file before saving the current items to the same path.
    ''' </summary>
    Private Sub btnSaveDatabase_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveDatabase.Click
        Cursor = Cursors.Wait
        Try
            ' A failed delete does not stop the save below, and save errors are reported.
            fiDatabase.Delete()
            fiDatabase.Refresh()
        Catch ex As Exception

        End Try
        Try
            SimpleDataModel1.Save(fiDatabase)

        Catch ex As Exception
            MessageBox.Show("#Error while saving file: " & vbNewLine & ex.Message)
        End Try

        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Clearing both the loaded flag and the cached file makes LoadDatabase look up the file again,
    ''' for example after the language changed.
    ''' </summary>
    Private Sub btnLoadDatabase_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadDatabase.Click
        SimpleDataModel1.IsDataLoaded = False
        _fiDatabase = Nothing
        LoadDatabase()
    End Sub


End Class
