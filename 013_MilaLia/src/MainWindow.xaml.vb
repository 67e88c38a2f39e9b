' Drives a script player and recorder window. It loads *.scr scripts from a per-user folder, or
' from a language-specific one, into the shared Application.cStatic.LScripts list, and shows them
' in the cmb1 combo box and as one toggle each in ToolbarMini. Initialization runs in two passes:
' the first Init call only starts TmrFirstLoad, and a later call from Loaded, LayoutUpdated or
' that timer's tick does the loading, binds cmb1.SelectedIndex to cStatic.SelectedScriptIndex and
' hands Frame1's NavigationService to cStatic. Playback steps through a script's SnapshotItems
' with the self-restarting TmrPlay and applies each snapshot through clsPlayRecord. Recording
' captures a START snapshot when chkRecord is checked and an END snapshot when it is unchecked,
' then saves the file. The combo box, the toolbar toggles and the paired chkPlay/chkPlay1 controls
' are kept in step, so the selected script and play state match wherever they are shown.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Inherits Window


    '#################################################################################
    Private diScripts As System.IO.DirectoryInfo
    ''' <summary>
    ''' Same object as Application.cStatic, held WithEvents so that cStatic_PropertyChanged sees its
    ''' changes; it is assigned in Init, so no events arrive before the first full initialization.
    ''' </summary>
    Private WithEvents cStatic As clsStatic
    ''' <summary>
    ''' Step timer for playback, created once in Init with a 500 ms interval. Every tick stops it
    ''' first, so one snapshot is applied per interval and playback halts unless the tick restarts
    ''' it.
    ''' </summary>
    Private WithEvents TmrPlay As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Moves settings between the live settings manager and Snapshot items: it applies a snapshot
    ''' during playback and captures the START and END snapshots while recording.
    ''' </summary>
    Private cPlayRecord As New clsPlayRecord

    ''' <summary>
    ''' Set from Application.cStatic.Language in Init; its LanguageChanged event triggers a full
    ''' reload, so the scripts folder for the new language can be picked.
    ''' </summary>
    Private WithEvents cLang As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011

    ''' <summary>
    ''' Nothing until the first Init call; that Nothing is what marks a call as the first pass, and
    ''' the timer's one-second tick completes initialization and opens the play page.
    ''' </summary>
    Private WithEvents TmrFirstLoad As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Debounce timer for the mini toolbar, created lazily by RefreshMiniToolbar.
    ''' </summary>
    Private WithEvents TmrRefreshMiniToolbar As System.Windows.Threading.DispatcherTimer

    '#################################################################################
    Private _Initialized As Boolean
    ''' <summary>
    ''' Ensures RequestForLanguageRefresh is raised at most once per window instance.
    ''' </summary>
    Private _InitLanguageRefresh As Boolean = False
    ''' <summary>
    ''' Raised once, from the first LayoutUpdated that finds TmrFirstLoad still unset.
    ''' </summary>
    Public Event RequestForLanguageRefresh()
    '#################################################################################
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    '#################################################################################
    Private Sub MainWindow_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated

        ' Layout passes happen often; this test lets through only those before the first Init,
        ' because that pass creates TmrFirstLoad.
        If TmrFirstLoad Is Nothing Then
            Init()
            If Not _InitLanguageRefresh Then
                _InitLanguageRefresh = True

                RaiseEvent RequestForLanguageRefresh()
            End If

        End If

    End Sub

    '#################################################################################
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' On first load this normally only starts TmrFirstLoad; if LayoutUpdated has already
        ' started it, this call does the full initialization.
        Init()
    End Sub

    '#################################################################################
    Private Sub RefreshMiniToolbar()
        ' The rebuild is deferred by 300 ms on a dispatcher timer; calls made while it is pending
        ' lead to a single rebuild in TmrRefreshMiniToolbar_Tick.
        If TmrRefreshMiniToolbar Is Nothing Then
            TmrRefreshMiniToolbar = New System.Windows.Threading.DispatcherTimer
            TmrRefreshMiniToolbar.Interval = TimeSpan.FromMilliseconds(300)
        End If
        TmrRefreshMiniToolbar.Start()
    End Sub

    '#################################################################################
    Private Sub RefreshMiniToolbarNow()

        ' A manual index loop is used because items are removed while iterating; only
        ' ucToolbarToggle items are removed, and any other toolbar content stays in place.
        Dim I As Integer = 0


        '____________________________________________________
        'Remove old
        While I <= ToolbarMini.Items.Count - 1
            Dim cElement As FrameworkElement = ToolbarMini.Items(I)
            If TypeOf cElement Is ucToolbarToggle Then
                Dim cToggle As ucToolbarToggle = cElement

                ' Handlers are detached before removal, so discarded toggles no longer call back
                ' into this window.
                RemoveHandler cToggle.PropertyChanged, AddressOf ucMiniToolbar_PropertyChanged
                RemoveHandler cToggle.RunRequest, AddressOf ucMiniToolbar_RunRequest

                ToolbarMini.Items.Remove(cToggle)
                I -= 1

            End If


            I += 1
        End While


        '____________________________________________
        'Update MiniToolbar
        If Application.cStatic.LScripts Is Nothing Then Exit Sub
        ' One toggle per script in list order; the toggle whose Script is the current cmb1
        ' selection starts checked.
        For Each xScript As ScriptItem In Application.cStatic.LScripts
            Dim NewToggle As ucToolbarToggle = New ucToolbarToggle
            NewToggle.Text = xScript.Title
            NewToggle.Script = xScript
            NewToggle.UpdateIcon()
            ToolTipService.SetToolTip(NewToggle, xScript.Description)
            If cmb1.SelectedItem Is xScript Then
                NewToggle.IsChecked = True
            End If
            ToolbarMini.Items.Add(NewToggle)

            ' Handlers are attached after IsChecked is set, so the initial check does not run the
            ' exclusive-selection logic.
            AddHandler NewToggle.PropertyChanged, AddressOf ucMiniToolbar_PropertyChanged
            AddHandler NewToggle.RunRequest, AddressOf ucMiniToolbar_RunRequest

        Next 'xScript  In cStatic.LScripts

    End Sub


    ''' <summary>
    ''' Makes the toggles act as a radio group tied to cmb1. Checking one selects its script in cmb1
    ''' and unchecks every other toggle. Each of those unchecks re-enters this handler, finds the
    ''' first toggle still checked, and so changes nothing. Unchecking the only checked toggle by
    ''' hand finds none checked and re-checks it, so once any toggle is selected, one stays
    ''' selected.
    ''' </summary>
    Private Sub ucMiniToolbar_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        If e.PropertyName = "IsChecked" Then
            Dim cSender As ucToolbarToggle = sender

            Dim AnyChecked As Boolean = False
            For Each cItem As FrameworkElement In ToolbarMini.Items
                If TypeOf cItem Is ucToolbarToggle Then
                    Dim cItemToggle As ucToolbarToggle = cItem

                    If cSender.IsChecked Then
                        If cItemToggle Is sender Then
                            ' Setting SelectedItem also updates cStatic.SelectedScriptIndex
                            ' through the binding made in Init.
                            cmb1.SelectedItem = cItemToggle.Script
                        Else
                            cItemToggle.IsChecked = False
                        End If
                    Else
                        If cItemToggle.IsChecked Then AnyChecked = True
                    End If

                End If
            Next 'cItem  In ToolbarMini.Items

            If cSender.IsChecked = False And AnyChecked = False Then cSender.IsChecked = True

        End If 'If e.PropertyName = "IsChecked" Then

    End Sub

    '#################################################################################
    Public Sub Init()
        ' Guard so that the repeated calls from Loaded, LayoutUpdated and the timer do the full
        ' work only once; btnRefresh_Click and language changes clear _Initialized to force a
        ' reload.
        If _Initialized Then Exit Sub
        Dispatcher.BeginInvoke(Sub()
                                   Application.cStatic.OnStatusMessage("Scripts init")
                               End Sub)
        ' First pass: it only starts the one-second timer and leaves _Initialized False, so the
        ' next Init call performs the loading.
        If TmrFirstLoad Is Nothing Then
            TmrFirstLoad = New System.Windows.Threading.DispatcherTimer
            TmrFirstLoad.Interval = TimeSpan.FromSeconds(1)
            TmrFirstLoad.Start()
            Exit Sub

        End If
        _Initialized = True

        ' Load the language class
        Try
            ' Any exception from reading the language is swallowed, and cLang stays unset.
            cLang = Application.cStatic.Language
        Catch ex As Exception
        End Try

        Dim diDocuments As New System.IO.DirectoryInfo(MAINInterface.TB.SystemMain.modSystem.DocumentPath)
        ' Per-user scripts folder. When it is missing and the all-users Scripts folder exists, the
        ' all-users folder is copied into it; copy failures are ignored.
        diScripts = New System.IO.DirectoryInfo(MAINInterface.TB.SystemMain.modSystem.DocumentPath & "Scripts\")
        If Not diScripts.Exists Then
            Dim diScriptsAllUsers As New System.IO.DirectoryInfo(MAINInterface.TB.SystemMain.modSystem.DocumentPathAllUsers & "Scripts\")
            If diScriptsAllUsers.Exists Then
                Try
                    My.Computer.FileSystem.CopyDirectory(diScriptsAllUsers.FullName, diScripts.FullName, True)
                Catch ex As Exception
                End Try
            End If
        End If

        If Not Application.cStatic.Language Is Nothing Then
            If Not Application.cStatic.Language.SelectedLanguageItem Is Nothing Then
                ' A subfolder of the documents folder whose name ends with a dash and the selected
                ' language's short indicator replaces the scripts folder. With several matches,
                ' the last one in enumeration order wins. Example: indicator "EN" picks a folder
                ' named "Scripts-EN".
                For Each cDirectory In diDocuments.GetDirectories()
                    If cDirectory.Name.EndsWith("-" & Application.cStatic.Language.SelectedLanguageItem.LanguageShortIndicator) Then
                        diScripts = cDirectory
                    End If
                Next 'cDirectory 
            End If
        End If


        cStatic = Application.cStatic


        If TmrPlay Is Nothing Then
            TmrPlay = New System.Windows.Threading.DispatcherTimer
            ' Created only once, so a reload keeps the same timer and its Tick handler.
            TmrPlay.Interval = TimeSpan.FromMilliseconds(500)
        End If

        ' The shared list is emptied and refilled in place, so cmb1 and anything else bound to it
        ' see the reload.
        Application.cStatic.LScripts.Clear()
        cmb1.ItemsSource = Application.cStatic.LScripts

        If diScripts.Exists() Then
            For Each fInfo In diScripts.GetFiles("*.scr")

                Dim cItem As New ScriptItem
                If cItem.LoadFromFile(fInfo) Then
                    Application.cStatic.LScripts.Add(cItem)
                    Dispatcher.BeginInvoke(Sub()
                                               Application.cStatic.OnStatusMessage("*Processing Script: " & fInfo.Name)
                                           End Sub)
                End If
            Next 'fInfo 
        End If

        ' Called with no sender or args so that it falls through to the UI state update: enabling
        ' chkPlay, cmb1 and btnDelete, and showing or hiding the admin controls.
        cStatic_PropertyChanged(Nothing, Nothing)



        ' SelectedIndex binds two-way by default. Picking an entry in the combo box therefore
        ' updates cStatic, and code that sets SelectedScriptIndex moves the combo box.
        Dim xBinding As New System.Windows.Data.Binding
        xBinding.Path = New PropertyPath("SelectedScriptIndex")
        xBinding.Source = Application.cStatic
        System.Windows.Data.BindingOperations.SetBinding(cmb1, ComboBox.SelectedIndexProperty, xBinding)


        ' From here on, page navigation goes through Frame1; TmrFirstLoad_Tick relies on this
        ' being set.
        Application.cStatic.NavigationService = Me.Frame1.NavigationService
        Try
            ' Restores the selection saved when a script was last played; if several scripts share
            ' that title, the last one in the list is selected.
            Dim sLastUsedScriptTitle As String = My.Settings.LastUsedScriptTitle

            For Each cScript As ScriptItem In Application.cStatic.LScripts
                If cScript.Title = sLastUsedScriptTitle Then cmb1.SelectedItem = cScript
            Next
        Catch ex As Exception
        End Try


        btnDelete.DataContext = Application.cStatic
        btnRefresh.DataContext = Application.cStatic

        RefreshMiniToolbar()

        ' A lowest-priority background thread waits and then posts the summary status, which is
        ' queued after the per-file status messages posted above.
        Dim newThread As New System.Threading.Thread(AddressOf LoadedFinished)
        newThread.IsBackground = True
        newThread.Priority = System.Threading.ThreadPriority.Lowest
        newThread.Start()

        ' With a debugger attached, the admin controls are enabled without the password prompt.
        If System.Diagnostics.Debugger.IsAttached Then
            Application.cStatic.AdminModeActive = True
        End If


    End Sub

    ''' <summary>
    ''' Runs on the background thread, so all cStatic and UI access is marshalled back with
    ''' Dispatcher.BeginInvoke; an empty message is posted when no script loaded.
    ''' </summary>
    Private Sub LoadedFinished()
        System.Threading.Thread.Sleep(550)
        Me.Dispatcher.BeginInvoke(Sub()
                                      If Application.cStatic.LScripts.Count > 0 Then
                                          Application.cStatic.OnStatusMessage("Scripts loaded: " & Application.cStatic.LScripts.Count.ToString)
                                      Else
                                          Application.cStatic.OnStatusMessage("")
                                      End If
                                  End Sub)
    End Sub

    '#################################################################################
    Private Sub ResetScriptToBeginning()
        ' Only a selected index that lies within LScripts is reset; -1 or an out-of-range index
        ' does nothing.
        If Not Application.cStatic.SelectedScriptIndex < 0 AndAlso Application.cStatic.SelectedScriptIndex <= Application.cStatic.LScripts.Count - 1 Then
            Dim cScript As ScriptItem = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            ' -1 means "before the first snapshot": TmrPlay_Tick increments before applying, so
            ' the next tick runs snapshot 0.
            cScript.SnapshotIndex = -1

            'Refresh the RunningState for all Snapshots
            For Each item As Snapshot In cScript.SnapshotItems
                item.ScriptRunningState = ScriptRunningStateEnum.Default
            Next
        End If

    End Sub

    '#################################################################################
    Private Sub chkPlay_Checked(sender As Object, e As RoutedEventArgs) Handles chkPlay.Checked
        ' Play and record exclude each other.
        If chkRecord IsNot Nothing Then chkRecord.IsChecked = False

        Try
            ' With no valid selection, LScripts(-1) throws and this whole block is skipped, but
            ' IsRunning and chkPlay1 are still updated below.
            Dim cScriptToPlay As ScriptItem = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            ' A script that played to the end is left with SnapshotIndex equal to its snapshot
            ' count, so it is rewound. Example: with 3 snapshots the index is 3 after the last
            ' tick, 3 > 2 holds, the index is reset to -1, and the direct tick below applies
            ' snapshot 0.
            If cScriptToPlay.SnapshotIndex > cScriptToPlay.SnapshotItems.Count - 1 Then

                ResetScriptToBeginning()

            End If
            ' Runs the first step immediately instead of waiting 500 ms; the tick restarts the
            ' timer itself.
            TmrPlay_Tick(Nothing, Nothing)

            'Store the last used script title
            Try
                My.Settings.LastUsedScriptTitle = cScriptToPlay.Title
                My.Settings.Save()
            Catch ex As Exception
            End Try


        Catch ex As Exception
        End Try

        Try
            Application.cStatic.IsRunning = chkPlay.IsChecked
        Catch ex As Exception

        End Try

        chkPlay1.IsChecked = chkPlay.IsChecked

    End Sub

    '#################################################################################
    Private Sub chkPlay_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkPlay.Unchecked
        ' Stopping the timer halts playback at the current snapshot; SnapshotIndex is kept, so
        ' playing again continues with the next snapshot.
        TmrPlay.Stop()
        ' Mirrors the state to chkPlay1; assigning an unchanged IsChecked raises no event, so the
        ' two controls do not bounce back and forth.
        chkPlay1.IsChecked = chkPlay.IsChecked
    End Sub

    '#################################################################################
    Private Sub chkRecord_Checked(sender As Object, e As RoutedEventArgs) Handles chkRecord.Checked
        If chkPlay IsNot Nothing Then chkPlay.IsChecked = False

        ' The new script gets a timestamped title and a START snapshot taken from the current
        ' settings. It is then added to LScripts and selected, which through the binding also
        ' selects it in cmb1.
        Dim cNewItem As New ScriptItem
        cNewItem.Title = "New record " & DateTime.Now.ToString
        cPlayRecord.AddPropertiesFromSettingsManager(cNewItem.SnapshotItems, 0)
        Try
            cNewItem.SnapshotItems(0).Title = "START"
            Application.cStatic.LScripts.Add(cNewItem)
            cNewItem.SnapshotIndex = 0
        Catch ex As Exception
        End Try

        Dim iNewIndex As Integer = Application.cStatic.LScripts.Count - 1
        Application.cStatic.SelectedScriptIndex = iNewIndex
        Application.cStatic.IsRecording = True

    End Sub

    '#################################################################################
    Private Sub chkRecord_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRecord.Unchecked
        Try
            Application.cStatic.IsRecording = False
            Dim cScriptToEdit As ScriptItem = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            ' Captures the current settings as a final snapshot appended at the end and titles it
            ' END.
            cPlayRecord.AddPropertiesFromSettingsManager(cScriptToEdit.SnapshotItems, cScriptToEdit.SnapshotItems.Count, True)
            cScriptToEdit.SnapshotItems(cScriptToEdit.SnapshotItems.Count - 1).Title = "END"
            ' File name: the title with colons replaced by dashes, plus the current tick count so
            ' that repeated saves of one title get different names, then passed through
            ' TrimToChars with a set of letters, digits, space, dash, underscore and dot.
            Dim sFilename As String = MAINInterface.TB.String.TrimToChars(cScriptToEdit.Title.Replace(":", "-") & "-" & DateTime.Now.Ticks.ToString, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ 0123456789-_.")
            Dim fInfo As New System.IO.FileInfo(System.IO.Path.Combine(diScripts.FullName, sFilename & ".scr"))
            cScriptToEdit.File = fInfo
            ' Save failures and exceptions are reported by message box; the script stays in
            ' LScripts either way.
            If Not cScriptToEdit.SaveToFile(cScriptToEdit.File) Then MessageBox.Show("#Error saving script: " & cScriptToEdit.File.FullName)

        Catch ex As Exception
            MessageBox.Show("#Error saving script: " & ex.Message)
        End Try

        ' Returns the frame to the previous page.
        If Application.cStatic.NavigationService.CanGoBack Then Application.cStatic.NavigationService.GoBack()

    End Sub

    ''' <summary>
    ''' A ScriptItem change rebuilds the toolbar (deferred) and rewinds the selected script. Every
    ''' other change, and the Nothing call from Init, refreshes control enablement and admin
    ''' visibility.
    ''' </summary>
    Private Sub cStatic_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles cStatic.PropertyChanged
        If Not e Is Nothing AndAlso e.PropertyName = "ScriptItem" Then
            RefreshMiniToolbar()
            ResetScriptToBeginning()
            Exit Sub

        End If

        ' Posted to the dispatcher, so the control updates run on the UI thread after the current
        ' work.
        Dispatcher.BeginInvoke(Sub()
                                   chkPlay.IsEnabled = cStatic.SelectedScriptIndex > -1
                                   cmb1.IsEnabled = cStatic.LScripts.Count > 0


                                   ' Admin mode shows the refresh, explorer and edit controls and
                                   ' hides the admin request button; otherwise the reverse.
                                   If cStatic.AdminModeActive Then
                                       btnRefresh.Visibility = Visibility.Visible
                                       btnExplorer.Visibility = Visibility.Visible
                                       chkEdit.Visibility = Visibility.Visible

                                       btnGetAdmin.Visibility = Visibility.Collapsed
                                   Else
                                       btnRefresh.Visibility = Visibility.Collapsed
                                       btnExplorer.Visibility = Visibility.Collapsed
                                       chkEdit.Visibility = Visibility.Collapsed

                                       btnGetAdmin.Visibility = Visibility.Visible
                                   End If


                                   btnDelete.IsEnabled = Application.cStatic.SelectedScriptIndex > -1
                               End Sub)

    End Sub

    '#################################################################################
    Private Sub TmrPlay_Tick(sender As Object, e As EventArgs) Handles TmrPlay.Tick
        Try
            ' Stopped first so that a slow snapshot load or an exception cannot trigger
            ' overlapping ticks; it is restarted only after a snapshot has been applied.
            TmrPlay.Stop()
            Dim cScript As ScriptItem = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            ' Marks the snapshot applied by the previous tick as finished; at -1 there is none
            ' yet.
            If cScript.SnapshotIndex > -1 AndAlso cScript.SnapshotItems.Count > 0 Then
                cScript.SnapshotItems(cScript.SnapshotIndex).ScriptRunningState = ScriptRunningStateEnum.Finished
            End If
            cScript.SnapshotIndex += 1
            ' Within range, the snapshot is marked Running and applied. Past the end, unchecking
            ' chkPlay runs chkPlay_Unchecked, which stops the timer and syncs chkPlay1.
            If (cScript.SnapshotItems.Count - 0) > cScript.SnapshotIndex Then
                cScript.SnapshotItems(cScript.SnapshotIndex).ScriptRunningState = ScriptRunningStateEnum.Running
                Dim IsJumpTo As Boolean
                cPlayRecord.LoadPropertiesToSettingsManager(cScript.SnapshotItems(cScript.SnapshotIndex), IsJumpTo)
                ' When the load reports a jump, the index is stepped back by one, so the next
                ' tick's increment lands on the current SnapshotIndex value again rather than on
                ' the one after it.
                If IsJumpTo Then
                    cScript.SnapshotIndex -= 1
                End If
                TmrPlay.Start()
            Else
                chkPlay.IsChecked = False
            End If

        Catch ex As Exception
            ' Any error, including the lack of a valid selection, stops the timer and shows the
            ' message.
            TmrPlay.Stop()
            MessageBox.Show("#Error in script: " & ex.Message)
        End Try

    End Sub

    '#################################################################################
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        Try
            ' The script is removed from the shared list before Delete is called on it; declining
            ' the prompt or having no selection changes nothing.
            Dim cScriptToDelete As ScriptItem = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            If MessageBox.Show("Delete this script?" & vbNewLine & cScriptToDelete.Title, "Delete", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Application.cStatic.LScripts.Remove(cScriptToDelete)
                cScriptToDelete.Delete()
            End If

        Catch ex As Exception

        End Try

    End Sub

    '#################################################################################
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click
        ' The button stays disabled until the posted reload finishes. Clearing _Initialized makes
        ' Init reload everything, because TmrFirstLoad already exists.
        btnRefresh.IsEnabled = False
        Me.Dispatcher.BeginInvoke(Sub()
                                      _Initialized = False
                                      Init()

                                      btnRefresh.IsEnabled = True
                                  End Sub)

    End Sub

    '#################################################################################
    Private Sub cLang_LanguageChanged(NewLanguage As TB_Language_Editor.TB.SystemMain.Language.clsWordItems) Handles cLang.LanguageChanged
        Try
            ' Deferred to the dispatcher, then reloads so that the folder matching the new
            ' language is used.
            Dispatcher.BeginInvoke(Sub()
                                       _Initialized = False
                                       Init()
                                   End Sub)
        Catch ex As Exception
        End Try

    End Sub

    '#################################################################################
    Private Sub TmrFirstLoad_Tick(sender As Object, e As EventArgs) Handles TmrFirstLoad.Tick
        ' One-shot: stopped on its first tick. If Init has not yet done its full pass,
        ' NavigationService is still Nothing, and Init runs here; it does the full pass because
        ' this timer now exists.
        TmrFirstLoad.Stop()
        If Application.cStatic.NavigationService Is Nothing Then Init()
        ' Opens the play page in Frame1.
        Application.cStatic.NavigationService.Navigate(MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri("/PagePlay.xaml"))
    End Sub

    '#################################################################################
    Private Sub btnExplorer_Click(sender As Object, e As RoutedEventArgs) Handles btnExplorer.Click
        Try

            ' Opens Explorer with the selected script's file highlighted. With no selection or no
            ' file, the inner catch opens the scripts folder instead; failures there are ignored.
            Try
                MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(diScripts)
                Process.Start("explorer.exe", "/e, /select,""" & Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).File.FullName & """")
            Catch ex As Exception
                Process.Start("explorer.exe", "/e, /select,""" & diScripts.FullName & """")
            End Try

        Catch ex As Exception

        End Try

    End Sub

    '#################################################################################
    Private Sub chkEdit_Checked(sender As Object, e As RoutedEventArgs) Handles chkEdit.Checked, chkEdit.Unchecked
        ' Checking navigates to the record page; unchecking asks to save any unsaved changes to
        ' the selected script, then navigates back.
        If chkEdit.IsChecked Then
            Application.cStatic.NavigationService.Navigate(MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri("/PageRecord1.xaml"))

        Else

            If Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SaveNeeded Then
                If MessageBox.Show("Not saved. Save now?", "Script " & Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).Title, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    If Not Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SaveToFile() Then MessageBox.Show("#Error saving script")
                End If
            End If


            If Application.cStatic.NavigationService.CanGoBack Then Application.cStatic.NavigationService.GoBack()
        End If

    End Sub

    '#################################################################################
    Private Sub btnGetAdmin_Click(sender As Object, e As RoutedEventArgs) Handles btnGetAdmin.Click
        Dim sMonth As String = "tbe" & DateTime.Now.Month.ToString("00")

        ' Admin mode is switched on only on an exact match with the expected value, and any other
        ' input leaves it unchanged; cStatic_PropertyChanged then reveals the admin controls.
        Dim sPassword As String = InputBox("Type service menu password: ", "Service mode")

        If sPassword = sMonth Then
            Application.cStatic.AdminModeActive = True
        End If

    End Sub

    '#################################################################################
    Private Sub chkPlay1_CheckedUnchecked(sender As Object, e As RoutedEventArgs) Handles chkPlay1.Unchecked, chkPlay1.Checked
        ' Mirror of chkPlay. Setting chkPlay runs its Checked or Unchecked handler, which sets
        ' chkPlay1 back to the same value and so raises nothing further.
        chkPlay.IsChecked = chkPlay1.IsChecked
    End Sub

    '#################################################################################
    Private Sub cmb1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmb1.SelectionChanged
        ' Checks the toggle for the newly selected script, which through
        ' ucMiniToolbar_PropertyChanged unchecks the others. It also rewinds that script to -1 so
        ' playback starts from its first snapshot; a toggle that is already checked raises nothing
        ' again.
        For Each cElement As FrameworkElement In ToolbarMini.Items
            If TypeOf cElement Is ucToolbarToggle Then
                Dim cToggle As ucToolbarToggle = cElement
                If cToggle.Script Is cmb1.SelectedItem Then
                    cToggle.IsChecked = True
                    Try
                        Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotIndex = -1
                    Catch ex As Exception
                    End Try
                End If

            End If

        Next 'cElement  In ToolbarMini.Items


    End Sub

    '#################################################################################
    Private Sub TmrRefreshMiniToolbar_Tick(sender As Object, e As EventArgs) Handles TmrRefreshMiniToolbar.Tick
        ' Stopped first, so each debounce period rebuilds the toolbar only once.
        TmrRefreshMiniToolbar.Stop()
        RefreshMiniToolbarNow()
    End Sub

    '#################################################################################
    Private Sub btnStop_Click(sender As Object, e As RoutedEventArgs) Handles btnStop.Click
        ' Unchecking chkRecord ends a recording and saves it. After that, a running playback is
        ' stopped, or an idle script is rewound to its start.
        chkRecord.IsChecked = False
        If chkPlay.IsChecked Then
            chkPlay.IsChecked = False
        Else
            ResetScriptToBeginning()
        End If
        chkPlay1.IsChecked = chkPlay.IsChecked
    End Sub

    '#################################################################################
    Private Sub btnStop1_Click(sender As Object, e As RoutedEventArgs) Handles btnStop1.Click
        ' Second stop button with the same behavior.
        btnStop_Click(sender, e)
    End Sub

    '#################################################################################
    Private Sub ucMiniToolbar_RunRequest(sender As ucToolbarToggle)
        ' A toolbar toggle's run request starts playback of whichever script is currently
        ' selected, by checking chkPlay.
        chkPlay.IsChecked = True
    End Sub

    ' end class Mainwindow.xaml.vb

End Class

' end namespace DSP
