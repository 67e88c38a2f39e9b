' Drives an external device through a scripted device page and turns its replies into bindable
' properties. Connect and Run changes are debounced by TmrStart into CheckConnectAndRunNow, which
' builds the page with its keyword and scripter plugins on first use and starts the readiness and
' polling timers. TmrStateCheck asks for "GET state" every few seconds. ExecuteScript queues
' matching script rows in LExecuteScripts, and TmrExecute runs them one per tick. Replies come
' back through each row's ReceiveValue change into OnDataReveivedFromDevice, which updates name,
' serial, program and frequency values and walks the startup sequence. TmrCheckIsReady combines
' connection, fresh state replies, loaded settings and received data into IsReady, and frequency
' programs are parsed from memo replies and sent as semicolon strings.
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports AlteTro
Imports FrequencyInterfaceLibrary
Imports MAINInterface.TB.Projects.PluginManager
Imports SyriNor.TB.SystemMain
Imports SyriNor.TB.Math

Public Class clsLorsatroDeviceCompact20
    Inherits clsDspTemplate
    ''' <summary>
    ''' Created once in Start and kept afterwards; DisposeDevice only sets its Connect to False. Its
    ''' ConnectionChanged and FileLoaded events drive the settings reload and the _SettingsFileRead
    ''' readiness flag.
    ''' </summary>
    Private WithEvents Dev As AlteTro.ucDevicePage

    Dim WithEvents PageScripter As PageScripter
    ''' <summary>
    ''' Debounce timer: CheckConnectAndRun restarts it on every Connect or Run change, so several
    ''' changes within 1550 ms lead to a single CheckConnectAndRunNow call. The constructor also
    ''' starts it, so that call runs once about 1.55 s after construction.
    ''' </summary>
    Dim WithEvents TmrStart As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(1550)}
    ''' <summary>
    ''' Remembers which keyword file was last handed to the background reload in
    ''' Dev_ConnectionChanged; the placeholder name differs from the real keyword file, so the first
    ''' connection change always reloads.
    ''' </summary>
    Dim _LastfiSelectedDeviceSettings As New FileInfo("dummy.xml")
    Dim WithEvents ucLorsatroKeywords As ucLorsatroKeywords
    Public Event DeviceManagerReceived(dev As DependencyObject)
    ''' <summary>
    ''' Keyword and settings file shared by the keyword control and the device page;
    ''' LoadDeviceKeylist may replace it with a copy found under AppPath, and the ByRef overloads
    ''' store the file they used back here.
    ''' </summary>
    Dim fiKeyWords As New FileInfo(MAINInterface.clsHelper.SysFolder() & "com\COMPACT_FW2.xml")
    Public Event DataReceivedFromDevice(sender As Object, Key As String, Value As String)
    Dim WithEvents TmrCheckIsReady As System.Windows.Threading.DispatcherTimer
    Dim WithEvents TmrGuiControlsReady As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Time of the last forced reconnect; TmrCheckIsReady toggles Dev.Connect at most once per 30 s
    ''' measured from this stamp.
    ''' </summary>
    Dim _LastAutoConnect As DateTime = DateTime.Now
    Dim _NextSaveSettingFile As FileInfo = Nothing
    ''' <summary>
    ''' Startup sequence step: 1 starts it, each dispatched state reply advances it through 2, 3 and
    ''' 4 to 0, meaning finished. TmrStateCheck polls every 2 s while it is not 0 and every 5 s
    ''' afterwards.
    ''' </summary>
    Dim _SwitchOnWhiteForStartupIndex As Integer = 0
    Dim _RunStart As DateTime = DateTime.Now
    ''' <summary>
    ''' Time of the last state reply whose index matched GetStateIndex; after 30 s without one
    ''' TmrStateCheck queues a Reset, after 60 s IsReady turns false.
    ''' </summary>
    Dim _LastStateReceivedDate As DateTime = DateTime.Now
    Dim WithEvents _InfoPanel As ucConnectionInfo
    ''' <summary>
    ''' Both flags are cleared when a run starts and both must be True before TmrCheckIsReady
    ''' reports ready; Dev_FileLoaded sets the first, any reply sets the second.
    ''' </summary>
    Dim _SettingsFileRead As Boolean
    Dim _EverReceivedAnyData As Boolean
    ''' <summary>
    ''' Keeps the last panel assigned to ConnectionGUIPanel whose title is not "device", the default
    ''' title Start gives its own panel.
    ''' </summary>
    Dim _ExternConnectionGUIPanel As clsGuiInfo
    Dim _ConnectionGUIPanel As clsGuiInfo
    Dim _StatusMessage As String
    Dim _GuiControlsReady As Boolean
    Dim _IsBusy As Boolean
    Dim _IsReady As Boolean
    Dim _DeviceValues As New ObservableCollection(Of ValueDescription)

    Property ConnectionGUIPanel As clsGuiInfo
        Get
            Return _ConnectionGUIPanel
        End Get
        Set(value As clsGuiInfo)
            ' Nothing is ignored and the previous panel stays, but the change notification is
            ' raised on every assignment, which is what CheckConnectAndRunNow relies on when it
            ' assigns the property to itself.
            If value IsNot Nothing AndAlso value.Title <> "device" Then
                _ExternConnectionGUIPanel = value
            End If

            If value IsNot Nothing Then
                _ConnectionGUIPanel = value
            End If
            OnPropertyChanged(Guid)
        End Set
    End Property

    Property StatusMessage As String
        Get
            Return _StatusMessage
        End Get
        Set(value As String)
            If _StatusMessage <> value Then
                _StatusMessage = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Property GuiControlsReady As Boolean
        Get
            Return _GuiControlsReady
        End Get
        Set(value As Boolean)
            If _GuiControlsReady <> value Then
                _GuiControlsReady = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            If _IsBusy <> value Then
                _IsBusy = value
                OnPropertyChanged(Guid)
                ' Each change starts the 1001 ms timer; its tick sets GuiControlsReady to the
                ' inverse of IsBusy, so GUI readiness follows the busy state with about a
                ' one-second delay.
                TmrGuiControlsReady.Start()

            End If
            ' The panel is updated even without a change, so assigning IsBusy to itself, as Start
            ' does, copies the current state into a newly created panel; BeginInvoke runs the
            ' update on the panel's dispatcher.
            If _InfoPanel IsNot Nothing Then
                _InfoPanel.Dispatcher.BeginInvoke(Sub() _InfoPanel.IsBusy = _IsBusy)
            End If

        End Set
    End Property

    Property IsReady As Boolean
        Get
            Return _IsReady
        End Get
        Set(value As Boolean)
            If _IsReady <> value Then
                _IsReady = value
                OnPropertyChanged(Guid)
            End If
            ' Title and panel are refreshed on every assignment, not only on change, so each
            ' TmrCheckIsReady tick keeps them current.
            SetMainWindowTitle()
            If _InfoPanel IsNot Nothing Then
                _InfoPanel.Dispatcher.BeginInvoke(Sub() _InfoPanel.IsReady = _IsReady)
            End If
        End Set
    End Property

    Protected Friend Property DeviceValues As ObservableCollection(Of ValueDescription)
        Get
            Return _DeviceValues
        End Get
        Set(value As ObservableCollection(Of ValueDescription))
            If _DeviceValues IsNot value Then
                _DeviceValues = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            ' The base stores the flag in _Connect; the actual start or disconnect waits for the
            ' debounced TmrStart tick, while IsReady drops at once on disconnect.
            MyBase.Connect = value
            CheckConnectAndRun()
            If Connect = False Then
                IsReady = False
            End If
        End Set
    End Property

    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            If _Run <> value Then
            End If
            MyBase.Run = value
            ' Starting a run restamps the three timing fields, so the 30 s reconnect, the 3 s
            ' state-check grace period and the 60 s state freshness all count from now.
            If _Run Then
                _LastAutoConnect = Date.Now
                _RunStart = DateTime.Now
                _LastStateReceivedDate = Date.Now
            End If
            If Run = False Then
                IsReady = False
            End If
            CheckConnectAndRun()
        End Set
    End Property

    Private Sub DisposeDevice()
        Dim UseThread As Boolean = False
        ' With scripts still queued the status is replaced; otherwise " (disposed)" is appended,
        ' e.g. "Disposing device connection" becomes "*Disposing device connection (disposed)". In
        ' both branches _SettingsFileRead is cleared, so readiness needs a new settings load.
        If LExecuteScripts.Count > 0 Then
            UseThread = True
        End If
        _SettingsFileRead = False
        If UseThread Then
            Dev.Connect = False
            StatusMessage = "*device disposed"
        Else
            If Not Dev Is Nothing Then Dev.Connect = False
            If StatusMessage = Nothing Then StatusMessage = ""
            StatusMessage = "*" & StatusMessage & " (disposed)"
        End If
    End Sub

    Private Sub CheckConnectAndRun()
        StatusMessage = "*Updating device connection"

        ' Stop followed by Start restarts the countdown, so only the last of several quick changes
        ' is acted on.
        TmrStart.Stop()
        TmrStart.Start()
    End Sub


    Private Sub CheckConnectAndRunNow()

        Try

            ' Disconnect and start are checked in that order; with Connect false the page stays
            ' but is disconnected, with Connect true Start creates it on first use and connects it
            ' only when Run is also true.
            If _Connect = False Then
                StatusMessage = "Disposing device connection"
                DisposeDevice()
            End If

            If _Connect Then
                StatusMessage = "Starting device"
                Start()
            End If
            IsBusy = True

            ' A new run clears every per-run flag: settings must be read again, no reply counts as
            ' received, script blocking is lifted and a pending upload is cancelled.
            If _Run Then
                IsWobbleAllowed = True
                _SettingsFileRead = False
                _RecordSolratixActive = False
                UploadProgramToDevice = False
                _EverReceivedAnyData = False
                _BlockExecuteScript = False
            End If
            ' The readiness check restarts at 1 s; each tick then lengthens it by 100 ms up to 10
            ' s.
            TmrCheckIsReady.Interval = TimeSpan.FromMilliseconds(1000)
            TmrCheckIsReady.IsEnabled = True
            If _Run Then
                ' Reloading the keyword list starts the page's delayed settings load, whose
                ' FileLoaded event later sets _SettingsFileRead. The name falls back to the bare
                ' model until a GET version reply adds the version, and step 1 restarts the
                ' startup sequence.
                LoadDeviceKeylist()
                DeviceName = "COMPACT"
                SerialNumber = ""
                _SwitchOnWhiteForStartupIndex = 1
            End If
            If Connect And Run Then
                StatusMessage = "*Device Connected"
                ' Progress 0 restarts state polling and the progress sweep; the self-assignment of
                ' ConnectionGUIPanel only re-raises its notification.
                SetReadyProgress(0)
                ConnectionGUIPanel = ConnectionGUIPanel
            Else
                StatusMessage = "*Device Disconnected"
            End If

        Catch ex As Exception
            StatusMessage = "*Device connection error: " & ex.Message
        End Try

        SetMainWindowTitle()

        If _InfoPanel IsNot Nothing Then
            ' Shown as connected only when both Connect and Run hold.
            _InfoPanel.Dispatcher.BeginInvoke(Sub() _InfoPanel.IsConnected = _Connect And _Run)
        End If

    End Sub

    Private Sub SetMainWindowTitle()

        ' "*" marks not ready and parentheses mark not running, so a connected, stopped, not ready
        ' device named COMPACT shows "(COMPACT*)"; an empty name shows as "NO DEVICE", and with
        ' Connect false an empty title is sent.
        If Connect Then
            Dim DevName As String = DeviceName
            If String.IsNullOrEmpty(DevName) Then DevName = "NO DEVICE"
            If IsReady = False Then
                DevName &= "*"
            End If
            If Run = False Then DevName = "(" & DevName & ")"
            OnSendMessage(Me, "SETMAINWINDOWTITLE", ClassName, DevName, Nothing)
        Else
            OnSendMessage(Me, "SETMAINWINDOWTITLE", ClassName, "", Nothing)
        End If
    End Sub

    Sub LoadDeviceKeylist()
        ' The file is first looked for in the system folder's com subfolder; if missing, AppPath
        ' is searched recursively for the same name and the first hit is used. Without a hit the
        ' missing file is still passed on.
        fiKeyWords.Refresh()
        If fiKeyWords.Exists = False Then
            Dim L As New List(Of String)
            L.AddRange(My.Computer.FileSystem.GetFiles(AppPath(), FileIO.SearchOption.SearchAllSubDirectories, fiKeyWords.Name))
            If L.Count > 0 Then fiKeyWords = New FileInfo(L(0))
        End If

        LoadDeviceKeylist(fiKeyWords)
    End Sub
    Sub LoadDeviceKeylist(ByRef fi As FileInfo)

        StatusMessage = "Loading device keylist (1)"
        Try
            ' Nothing falls back to the stored file. Keywords and setting go to the keyword
            ' control and the same file to the device page; exceptions only change StatusMessage.
            If fi Is Nothing Then fi = fiKeyWords
            If fi IsNot Nothing Then fi.Refresh()

            If ucLorsatroKeywords IsNot Nothing Then
                ucLorsatroKeywords.LoadKeywords(fi)
                ucLorsatroKeywords.LoadSetting(fi)
            End If

            If Dev IsNot Nothing Then
                StatusMessage = "Loading device keylist (2)"
                Dev.LoadSettingsWithDelay(fi)
            End If
        Catch ex As Exception
            StatusMessage = "Loading device keylist failed (#2) " & ex.Message
        End Try

        ' The file is stored even when loading failed.
        fiKeyWords = fi
    End Sub

    Private Sub SaveDeviceKeylist()
        SaveDeviceKeylist(fiKeyWords)
    End Sub
    Sub SaveDeviceKeylist(ByRef fi As FileInfo)
        If fi Is Nothing Then fi = fiKeyWords
        ' Copies this object's DeviceValues into the keyword control before saving, the reverse of
        ' UpdateKeywordList, which afterwards copies the control's list back. The keyword control
        ' and device page are used without checks, so Start must have run.
        Me.ucLorsatroKeywords.DeviceValues.Clear()
        For Each V In DeviceValues
            Me.ucLorsatroKeywords.DeviceValues.Add(V)
        Next
        Me.ucLorsatroKeywords.SaveSetting(fi)
        Me.ucLorsatroKeywords.SaveKeywords(fi)
        Me.Dev.SaveSettings(fi)
        UpdateKeywordList()

        fiKeyWords = fi
    End Sub
    Private Sub Start()
        ' The page and its plugins are built only once; later calls only reconnect. The keyword
        ' control exists before LoadDeviceKeylist runs and is then added to the page's KeyWords
        ' plugin.
        If Dev Is Nothing Then
            Dev = New ucDevicePage
            Dev.SetAlloweFindingBlockingProcess(False)
            Dev.UseRecover = False
            Dev.InitializePlugins(Nothing)

            Dim PageWithKeyword As PageKeywords = Dev.GetPlugin("KeyWords")

            ucLorsatroKeywords = New ucLorsatroKeywords
            ucLorsatroKeywords.DeviceValues.Clear()

            Dim DefaultKeys As String = "KEYWORDS=MENU[0],BEEP[0],LASTERROR[0],WHITE[%],LUMI[%],RETRO[0],EPI_L[%],EPI_R[%],DIA_UV[0],UV365[0],UV313[0],UV254[0],POLARISAFE[0],RING_ACTIVE[0],RING_VALUE[0],RING_PATTERN[0000000000000000],ANTISTOKES_ACTIVE[0],ANTISTOKES_PROGRESS[%],EXCITATION[0],CONDENSOR[0],EMISSION[0],FOCUS_INCREASE[0],FOCUS_DECREASE[0],IRIS[0],ZOOM[%],;"
            ' This must run after ucLorsatroKeywords exists, or the keywords are not loaded into it.
            LoadDeviceKeylist()
            PageWithKeyword.AddPlugin(ucLorsatroKeywords)
            PageScripter = Dev.GetPlugin("Scripter")
            ' The scripter does not write its settings on dispose; its SettingsLoaded event hooks
            ' every script row so replies reach OnDataReveivedFromDevice.
            PageScripter.AllowSaveSettingsOnDispose = False
            Dim GuiInfo As New clsGuiInfo
            _InfoPanel = New ucConnectionInfo
            ' Self-assignment pushes the current busy and ready values into the new info panel,
            ' because those setters update the panel even without a change.
            IsBusy = IsBusy
            IsReady = IsReady

            GuiInfo.FrameWorkElementSource = _InfoPanel.ChildConnectionPanel
            GuiInfo.Title = GroupName
            ' A panel without a group name gets the title "device", which the ConnectionGUIPanel
            ' setter does not record as external.
            If String.IsNullOrEmpty(GuiInfo.Title) Then GuiInfo.Title = "device"
            ConnectionGUIPanel = GuiInfo

            RaiseEvent DeviceManagerReceived(Dev)
        End If
        If _Connect Then
            If _Run Then Dev.Connect = True
        End If
    End Sub

    Public Sub New()

        ' PauseFramesEvent starts signalled so the first ExecuteScript does not wait its 3 s
        ' timeout. TmrCheckIsReady's 5 s interval is replaced by 1 s once CheckConnectAndRunNow
        ' runs.
        TmrStart.Start()
        PauseFramesEvent = New ManualResetEvent(True)
        TmrGuiControlsReady = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(1001)}
        TmrStateCheck = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(2001)}
        TmrProgressWaiter = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(50)}
        TmrCheckIsReady = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(5000)}
    End Sub
    Private Sub TmrStart_Tick(sender As Object, e As EventArgs) Handles TmrStart.Tick
        TmrStart.Stop()
        CheckConnectAndRunNow()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The device is disconnected first, then all six timers are stopped before the base class
        ' disposes.
        DisposeDevice()
        TmrStart.Stop()
        TmrCheckIsReady.Stop()
        TmrStateCheck.Stop()
        TmrProgressWaiter.Stop()
        TmrGuiControlsReady.Stop()
        TmrExecute.Stop()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub PageScripter_SettingsLoaded(sender As Object, fi As FileInfo) Handles PageScripter.SettingsLoaded
        ' Each row's ReceiveValue change is routed to the reply handler; handlers are added again
        ' on every SettingsLoaded event.
        For Each ucCommand In PageScripter.Scripts
            AddHandler ucCommand.PropertyChanged, AddressOf ucCommand_PropertyChanged
        Next
    End Sub

    Private Sub ucCommand_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "ReceiveValue" Then
            Dim cr As ucCommandRow = sender
            ' The row title is the dispatch key, e.g. a row titled "GET serial" delivers the
            ' serial number.
            OnDataReveivedFromDevice(cr.Title, cr.ReceiveValue, cr.ReceiveValueHex)

        End If
    End Sub

    Private Sub Dev_ConnectionChanged(sender As ucDeviceComProperties, PortName As String, IsConnected As Boolean) Handles Dev.ConnectionChanged


        ' A lost connection restarts the startup sequence at step 1, so the init scripts run again
        ' after reconnecting.
        If IsConnected = False Then
            _SwitchOnWhiteForStartupIndex = 1
        End If
        ' The reload runs on a low-priority background thread and only when the keyword file
        ' differs from the last one reloaded here, so repeated connect and disconnect events with
        ' the same file do not reload it.
        If _LastfiSelectedDeviceSettings.FullName <> fiKeyWords.FullName Then
            _LastfiSelectedDeviceSettings = fiKeyWords

            Dim ths As ParameterizedThreadStart
            ths = New ParameterizedThreadStart(AddressOf LoadSettingsWithDelayThread)
            Dim th As New Thread(ths)
            th.IsBackground = True
            th.Priority = ThreadPriority.BelowNormal
            th.Start(fiKeyWords)
        End If
        SetReadyProgress(0)
    End Sub

    Private Sub LoadSettingsWithDelayThread(obj As Object)
        Dim fi As FileInfo = obj
        Dev.LoadSettingsWithDelay(fi)
    End Sub
    Private Sub ucLorsatroKeywords_ValueDescriptionChanged() Handles ucLorsatroKeywords.ValueDescriptionChanged
        UpdateKeywordList()
    End Sub

    Private Sub UpdateKeywordList()
        ' A call from another thread is re-run synchronously on the keyword control's dispatcher
        ' and then returns, so the copy below only runs on that thread.
        If Me.ucLorsatroKeywords.Dispatcher.CheckAccess = False Then
            Dim del As New NoArgDelegate(AddressOf UpdateKeywordList)
            Me.ucLorsatroKeywords.Dispatcher.Invoke(del, New Object() {})
            Exit Sub
        End If

        Try
            ' Clearing and re-adding keeps the same collection instance, so bindings see the item
            ' changes. Errors show a message box unless the object is already disposed.
            DeviceValues.Clear()
            If ucLorsatroKeywords IsNot Nothing Then
                For Each V In ucLorsatroKeywords.DeviceValues
                    DeviceValues.Add(V)
                Next
            End If

        Catch ex As Exception
            If Not disposedValue Then
                If fMessageBox Is Nothing Then fMessageBox = New frmMessageBox
                fMessageBox.ShowMessage("ExInfo in clsDocuboxDevice:UpdateKeywordList: " & ex.Message & vbNewLine &
                                                          "DevValues available:" & Not DeviceValues Is Nothing)

            End If
        End Try
    End Sub
    Private Sub TmrCheckIsReady_Tick(sender As Object, e As EventArgs) Handles TmrCheckIsReady.Tick
        ' Interval grows by 100 ms per tick up to 10 s: after a restart at 1000 ms the ticks come
        ' 1.1 s, 1.2 s apart and so on, reaching the cap after 90 ticks.
        Dim NewInterval As Integer = Math.Min(10000, TmrCheckIsReady.Interval.TotalMilliseconds + 100)
        TmrCheckIsReady.Interval = TimeSpan.FromMilliseconds(NewInterval)
        ' This local shadows the IsReady property; it gathers all conditions and is assigned to
        ' Me.IsReady once at the end.
        Dim IsReady As Boolean = False
        If Not Dev Is Nothing Then
            If Dev.Connect Then
                IsReady = True
            End If
        End If
        If _Connect = False Then IsReady = False
        If _Run = False Then IsReady = False
        Dim AutoConnectTimeSpan As TimeSpan = DateTime.Now.Subtract(_LastAutoConnect)
        ' The reconnect sees only the page's own connection and the two flags, before the
        ' conditions below are applied, so a connected page that merely lacks replies is not
        ' toggled.
        If AutoConnectTimeSpan.TotalSeconds > 30 Then
            If _Connect And _Run And IsReady = False Then
                _LastAutoConnect = Date.Now
                Dev.Connect = False
                Dev.Connect = True
            End If
        End If

        ' Ready further requires a matched state reply within 60 s, a scripter, a loaded settings
        ' file and at least one reply since the run started.
        If DateTime.Now.Subtract(_LastStateReceivedDate).TotalSeconds > 60 Then
            IsReady = False
        End If
        If PageScripter Is Nothing Then IsReady = False
        If _SettingsFileRead = False Then IsReady = False
        If _EverReceivedAnyData = False Then IsReady = False


        Me.IsReady = IsReady
        ' The timer stops itself only after everything is off and IsReady has dropped;
        ' CheckConnectAndRunNow enables it again.
        If _Connect = False AndAlso _Run = False AndAlso _IsReady = False Then
            TmrCheckIsReady.Stop()
        End If
    End Sub


    Public Overrides Function SaveSetting(ByRef fi As System.IO.FileInfo, ByRef OptionalMessage As String) As Integer

        _NextSaveSettingFile = fi

        ' When ready, a helper thread is started and this method waits for it in 1 ms steps with
        ' DoEvents, whose exceptions are ignored. Waiting ends when the thread stops, Connect or
        ' Run turns false, or after 30 s, which shows a timeout message.
        If [IsReady] Then
            Dim ErrorMsg As String = ""
            Dim ths As New ThreadStart(AddressOf StartSaveSettingsAsync)
            Dim th As New Thread(ths)

            th.Priority = ThreadPriority.AboveNormal
            th.Start()
            Dim StartWaiting As Date = Date.Now
            Do

                If _Connect = False Then Exit Do
                If _Run = False Then Exit Do

                If Date.Now.Subtract(StartWaiting).TotalSeconds > 30 Then
                    ErrorMsg = "#Timeout in [clsLorsatroDevice:SaveSetting] " & fi.FullName
                    Exit Do
                End If

                If th.ThreadState = System.Threading.ThreadState.Stopped Then Exit Do
                Sleep(1)
                Try
                    System.Windows.Forms.Application.DoEvents()
                Catch ex As Exception

                End Try

            Loop
            If String.IsNullOrEmpty(ErrorMsg) = False Then
                System.Windows.MessageBox.Show(ErrorMsg)
            End If


        End If
        ' The write happens whether or not the device was ready, using whatever SettingData holds,
        ' e.g. the value LoadSetting last read.
        SaveSettingToFile(fi, SettingData)
        StatusMessage = "*Device setting saved (9)"

        Return MyBase.SaveSetting(fi, OptionalMessage)
    End Function
    Private Sub StartSaveSettingsAsync()
        ' Only updates the status text; SaveSetting's waiting loop ends as soon as this thread
        ' stops.
        StatusMessage = "Saving device setting (8)"

    End Sub

    Public Overrides Function LoadSetting(ByRef fi As System.IO.FileInfo, ByRef OptionalMessage As String) As Integer
        StatusMessage = "*Loading setting (3)"

        ' The stored string replaces SettingData even when empty. A non-empty value is also copied
        ' as UTF-8 to setting_load.dat in the com folder under DataBaseFolder unless
        ' application.ini sets DocuboxTempFileActive in "Error handling" to something other than
        ' "1"; backup errors are ignored.
        Dim LoadedData As String = LoadSettingFromFile(fi)
        SettingData = LoadedData
        If String.IsNullOrEmpty(SettingData) = False Then

            Try
                Dim iniFileForApplication As New FileInfo(AppPath() & "application.ini")
                Dim DocuboxTempFileActive As String = "1"
                DocuboxTempFileActive = MAINInterface.TB.FileSystem.modFileSystem.IniFileReadSingleValue(iniFileForApplication.FullName, "Error handling", "DocuboxTempFileActive", DocuboxTempFileActive)

                If DocuboxTempFileActive = "1" Then
                    Dim DocuboxBackupFolder As New DirectoryInfo(DataBaseFolder & "com\")
                    MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(DocuboxBackupFolder)
                    Dim saveBackupFile As New FileInfo(Path.Combine(DocuboxBackupFolder.FullName, "setting_load.dat"))
                    My.Computer.FileSystem.WriteAllBytes(saveBackupFile.FullName, System.Text.Encoding.UTF8.GetBytes(LoadedData), False)
                End If
            Catch ex As Exception

            End Try

        End If

        ' Only the status text depends on readiness; nothing is sent to the device here.
        If Me.Connect And Me.Run And Me.IsReady Then
            StatusMessage = "Uploading device setting (4)"

        Else
            StatusMessage = "Device LoadSetting - Device not ready (-4)"
        End If

        Return MyBase.LoadSetting(fi, OptionalMessage)
    End Function

    Private Sub Dev_FileLoaded(sender As Object, fi As FileInfo) Handles Dev.FileLoaded
        StatusMessage = "*Loading device file (5)"
        UpdateKeywordList()

        ' The keyword values are copied before the flag is set, so DeviceValues is already filled
        ' when TmrCheckIsReady can first report ready.
        _SettingsFileRead = True
        StatusMessage = "*Device file loaded (6)"
    End Sub


    Private Sub _InfoPanel_DeviceConnectionRequest(DeviceName As String) Handles _InfoPanel.DeviceConnectionRequest
        ' Only a request without a device name acts: it sets Connect and Run together to the
        ' opposite of Connect, and both changes fall into one TmrStart debounce.
        If String.IsNullOrEmpty(DeviceName) Then
            If Connect Then
                Connect = False
                Run = False
            Else
                Connect = True
                Run = True
            End If
        End If
    End Sub

    Private Sub TmrIsBusyDelayed_Tick(sender As Object, e As EventArgs) Handles TmrGuiControlsReady.Tick
        TmrGuiControlsReady.Stop()
        ' Parsed as GuiControlsReady = (IsBusy = False), so controls count as ready only when not
        ' busy.
        GuiControlsReady = IsBusy = False
    End Sub

#Region "Save Setting"

    Dim WithEvents SaveBackgroundWorker As BackgroundWorker
    Dim _ActiveCompositionName As String
    Dim _ActiveSettingFileName As String
    Property ActiveCompositionName As String
        Get
            Return _ActiveCompositionName
        End Get
        Set(value As String)
            If _ActiveCompositionName <> value Then
                _ActiveCompositionName = value
                ' The setting file follows the composition name, e.g. name "A" gives
                ' DataBaseFolder & "A.xml".
                ActiveSettingFileName = DataBaseFolder & ActiveCompositionName & ".xml"
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Overrides Property DataBaseFolder As String
        Get
            Return MyBase.DataBaseFolder
        End Get
        Set(value As String)
            MyBase.DataBaseFolder = value
            ' The folder always ends in a backslash and a composition_settings subfolder: "data"
            ' becomes "data\composition_settings\", "data\composition_settings" only gains the
            ' backslash, and Nothing becomes "\composition_settings\".
            Dim st As String = DataBaseFolder
            If st Is Nothing Then st = String.Empty
            If st.EndsWith("\") = False Then st &= "\"
            If st.EndsWith("composition_settings\") = False Then st &= "composition_settings\"
            MyBase.DataBaseFolder = st


        End Set
    End Property
    Property ActiveSettingFileName As String
        Get
            Return _ActiveSettingFileName
        End Get
        Set(value As String)
            If _ActiveSettingFileName <> value Then
                _ActiveSettingFileName = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Dim _SettingData As String
    Dim _SettingSaveActive As Boolean
    Property SettingData As String
        Get
            Return _SettingData
        End Get
        Set(value As String)
            ' IsNot compares string references, so an equal string from another instance still
            ' raises the notification.
            If _SettingData IsNot value Then
                _SettingData = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Dim _SettingWriteByteCount As Integer
    Property SettingWriteByteCount As Integer
        Get
            Return _SettingWriteByteCount
        End Get
        Set(value As Integer)
            If _SettingWriteByteCount <> value Then
                _SettingWriteByteCount = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Enum WindowEnum
        Standby = 0
        S123 = 1
        Sweep = 2
        Abc = 3
        Tools = 4
        Solratix = 5
    End Enum

    ''' <summary>
    ''' The backup copy to setting_save.dat is switched by DeviceTempFileActive, a different ini key
    ''' from the one LoadSetting reads; backup errors are ignored. The data itself goes under
    ''' SETTINGS, node "Device_" plus the title, value Data.
    ''' </summary>
    Private Sub SaveSettingToFile(fi As FileInfo, DataHex As String)
        Try
            Dim iniFileForApplication As New FileInfo(AppPath() & "application.ini")
            Dim DocuboxTempFileActive As String = "1"
            DocuboxTempFileActive = MAINInterface.TB.FileSystem.modFileSystem.IniFileReadSingleValue(iniFileForApplication.FullName, "Error handling", "DeviceTempFileActive", DocuboxTempFileActive)

            If DocuboxTempFileActive = "1" Then
                Dim DocuboxBackupFolder As New DirectoryInfo(DataBaseFolder & "com\")
                MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(DocuboxBackupFolder)
                Dim saveBackupFile As New FileInfo(Path.Combine(DocuboxBackupFolder.FullName, "setting_save.dat"))
                My.Computer.FileSystem.WriteAllBytes(saveBackupFile.FullName, System.Text.Encoding.UTF8.GetBytes(DataHex), False)
            End If
        Catch ex As Exception

        End Try


        Dim xml As New clsXmlBuilder
        xml.Modify(fi.FullName, "SETTINGS", "Device_" & _Title, "Data", DataHex)
    End Sub
    Private Function LoadSettingFromFile(fi As FileInfo) As String
        Dim Result As String = ""
        Dim xml As New clsXmlBuilder
        Dim Hex As String = ""
        ' Reads the node SaveSettingToFile writes; an empty value gives an empty string.
        xml.ReadSingleValue(fi.FullName, "SETTINGS", "Device_" & _Title, "Data", Hex, "")
        If String.IsNullOrEmpty(Hex) = False Then Result = Hex
        Return Result
    End Function


#End Region

#Region "Check State"
    Private Delegate Sub NoArgDelegate()
    Private WithEvents TmrStateCheck As System.Windows.Threading.DispatcherTimer
    Private WithEvents TmrProgressWaiter As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' True while a reply is dispatched; ExecuteScript queues nothing and TmrStateCheck skips
    ''' polling while it is set.
    ''' </summary>
    Dim _ReceivingActive As Boolean

    ''' <summary>
    ''' Replies are dispatched only when more than 1200 ms have passed since this stamp; an upload
    ''' moves it 5 s into the future, giving a hold-off of about 6.2 s.
    ''' </summary>
    Dim _UserPresseAKey As DateTime = DateTime.Now
    Dim fMessageBox As frmMessageBox
    ''' <summary>
    ''' When True ExecuteScript queues nothing; cleared at each run start and by a GetDeviceType
    ''' reply.
    ''' </summary>
    Dim _BlockExecuteScript As Boolean

    ''' <summary>
    ''' The numbers are what GetXmit sends for WaveForm, e.g. Rectangle is sent as 2; memo parsing
    ''' maps SIN and REC and treats any other text as Square.
    ''' </summary>
    Enum WaveFormEnum
        Auto = 0
        Sinus = 1
        Rectangle = 2
        Square = 3
        Smart = 4
        Off = 5
    End Enum

    Dim _ScreenshotDataHex As String
    Dim _LastReceivedStateIndex As Integer
    Dim _GetStateIndex As Integer = 1 'index of already executed GET state

#End Region

    ''' <summary>
    ''' Outside assignments notify, while the reply handler and IncreaseStateIndex change the field
    ''' directly without notification.
    ''' </summary>
    Property GetStateIndex As Integer
        Get
            Return _GetStateIndex
        End Get
        Set(value As Integer)
            If _GetStateIndex <> value Then
                _GetStateIndex = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wraps from 99 back to 1, so the index cycles through 1 to 99 and never becomes 0.
    ''' </summary>
    Private Sub IncreaseStateIndex()
        _GetStateIndex += 1
        If _GetStateIndex > 99 Then _GetStateIndex = 1
    End Sub

    Private Sub OnDataReveivedFromDevice(Key As String, Value As String, ValueHex As String)
        ' Every reply, even one ignored below, counts as received data for readiness.
        _EverReceivedAnyData = True
        ' Inside the hold-off there is no event, value update or startup step; only the upload end
        ' and busy update at the bottom still run.
        If DateTime.Now.Subtract(_UserPresseAKey).TotalMilliseconds > 1200 Then

            ' While this is True ExecuteScript calls from setters here queue nothing, e.g. a new
            ' index from "GET program run" does not queue "SET program run".
            _ReceivingActive = True
            RaiseEvent DataReceivedFromDevice(Me, Key, Value)
            If String.IsNullOrEmpty(Value) = False Then
                Select Case Key
                    Case "GetDeviceType"
                        _BlockExecuteScript = False

                        StatusMessage = "*Device type "
                    Case "GET state"
                        ' A state reply only counts as fresh when its index equals GetStateIndex.
                        ' Any other index leaves _LastStateReceivedDate unchanged, but the expected
                        ' index is taken from the reply, so the next reply counts again.
                        _LastReceivedStateIndex = Math.Abs(myVal(Value))

                        ' E.g. expecting 5 and receiving 5 stamps the time and then expects 6;
                        ' receiving 8 instead stamps nothing and then expects 9.
                        If _LastReceivedStateIndex = GetStateIndex Then
                            _LastStateReceivedDate = DateTime.Now
                            StatusMessage = ""
                        Else
                            _GetStateIndex = _LastReceivedStateIndex
                        End If
                        ' The next state reply must carry the next index.
                        IncreaseStateIndex()

                    Case "GET program run"
                        ProgramIndex = myVal(Value)

                    Case "Get Frequency"
                        FrequencyHz = myVal(Value)

                    Case "BatteryVolts"
                        BatteryPercent = myVal(Value)

                    Case "Get Duty"

                    Case "Get TimeSeconds"

                    Case "Get Memo"
                        SetCurrentFrequencies(Value)
                        ' Clearing only resets the flag; the setter requests a memo only when set
                        ' to True.
                        GetMemoActive = False

                    Case "Get Amplitude Rect"

                    Case "GET version"
                        ' Line breaks are removed before the name is built; the DeviceName setter
                        ' then decides IsWobbleAllowed from this text.
                        DeviceName = "COMPACT " & "V" & Value.Trim.Replace(vbCr, "").Replace(vbLf, "")


                    Case "GET serial"
                        Dim newValue As String = Value.Trim
                        ' After trimming only the text before the first CR is kept.
                        If newValue.Contains(vbCr) = True Then newValue = newValue.Substring(0, newValue.IndexOf(ControlChars.Cr))

                        SerialNumber = newValue


                End Select

                ' The ready indicator jumps to 100 for a non-empty reply and to 50 for an empty
                ' one.
                SetReadyProgress(100)
            Else
                SetReadyProgress(50)
            End If
            _ReceivingActive = False
            ' Each dispatched state reply advances one step: step 1 runs "Terminate On Error",
            ' step 2 "GET version", step 3 waits one more reply and step 4 ends with status OK.
            ' _ReceivingActive is already cleared, so these requests are queued.
            If Key = "GET state" Then
                If _UploadProgramToDevice = True Then UploadProgramToDevice = False

                If _SwitchOnWhiteForStartupIndex = 1 Then
                    StatusMessage = "Init device state"
                    _SwitchOnWhiteForStartupIndex = 2

                    ExecuteScript("Terminate On Error")

                ElseIf _SwitchOnWhiteForStartupIndex = 2 Then
                    StatusMessage = "Init Lorsatro state"
                    _SwitchOnWhiteForStartupIndex = 3
                    ExecuteScript("GET version")
                ElseIf _SwitchOnWhiteForStartupIndex = 3 Then
                    StatusMessage = "Init Lorsatro state"
                    _SwitchOnWhiteForStartupIndex = 4

                ElseIf _SwitchOnWhiteForStartupIndex = 4 Then
                    _SwitchOnWhiteForStartupIndex = 0
                    StatusMessage = "Init device = OK"
                End If

            End If
        End If
        ' A memo or state reply ends an upload even when it arrives inside the hold-off window.
        If (Key = "Get Memo" Or Key = "GET state") And _UploadProgramToDevice = True Then
            UploadProgramToDevice = False
        End If

        ' Busy now mirrors the upload flag, so it stays set until a memo or state reply ends the
        ' upload.
        Dim DispatcherBusy As Boolean = True
        If UploadProgramToDevice Then DispatcherBusy = True Else DispatcherBusy = False
        IsBusy = DispatcherBusy
    End Sub

    ''' <summary>
    ''' Starts one day in the past so the first memo reply replaces the whole list.
    ''' </summary>
    Dim _dtLastSetFrequencies As DateTime = DateTime.Now.Subtract(TimeSpan.FromDays(1))
    Dim cLog As clsLog
    ''' <summary>
    ''' LF is turned into CR and each line with a fixed column layout becomes one FrequencySet.
    ''' Minutes and seconds pass through CInt, so a non-numeric field raises an exception out of
    ''' this method.
    ''' </summary>
    Private Sub SetCurrentFrequencies(value As String)


        Dim NewCurrentProgrammItemList As New ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)

        value = value.Replace(vbLf, vbCr)
        Dim SplittedValues() As String = value.Split(vbCr)
        For Each SingleValue In SplittedValues
            If String.IsNullOrEmpty(SingleValue) Then Continue For
            ' Lines of 36 to 43 characters use the short untrimmed layout with zero-based columns:
            ' frequency 9-19, waveform 25-27, minutes 31-32, seconds 34-35, wobble 0. Shorter
            ' lines are skipped.
            If SingleValue.Length < 44 Then
                If SingleValue.Length < 36 Then
                    Continue For
                End If
                Dim sf As String = SingleValue.Substring(9, 11)
                Dim sw As String = SingleValue.Substring(25, 3)
                Dim sm As String = SingleValue.Substring(31, 2)
                Dim ss As String = SingleValue.Substring(34, 2)
                Dim ShortItem As New FrequencySet
                ShortItem.Frequency = myVal(sf)
                ShortItem.WaveForm = WaveFormEnum.Auto
                If sw = "SIN" Then
                    ShortItem.WaveForm = WaveFormEnum.Sinus
                ElseIf sw = "REC" Then
                    ShortItem.WaveForm = WaveFormEnum.Rectangle
                Else
                    ShortItem.WaveForm = WaveFormEnum.Square
                End If
                ShortItem.WobblePercent = 0
                ShortItem.Time = New TimeSpan(0, CInt(sm), CInt(ss)).Ticks

                NewCurrentProgrammItemList.Add(ShortItem)
                Continue For
            End If

            ' Longer lines are trimmed and need 43 characters: frequency 3-16, waveform 22-24,
            ' wobble 32-34, minutes 38-39 and seconds 41-42, so "05" and "30" give 5 min 30 s
            ' stored as ticks.
            SingleValue = SingleValue.Trim
            If SingleValue.Length < 43 Then Continue For
            Dim s1 As String = SingleValue.Substring(3, 14)
            Dim s2 As String = SingleValue.Substring(22, 3)
            Dim s3 As String = SingleValue.Substring(32, 3)
            Dim s4 As String = SingleValue.Substring(38, 2)
            Dim s5 As String = SingleValue.Substring(41, 2)
            Dim NewItem As New FrequencySet
            NewItem.Frequency = myVal(s1)
            If s2 = "SIN" Then
                NewItem.WaveForm = WaveFormEnum.Sinus
            ElseIf s2 = "REC" Then
                NewItem.WaveForm = WaveFormEnum.Rectangle
            Else
                NewItem.WaveForm = WaveFormEnum.Square
            End If
            NewItem.WobblePercent = myVal(s3)
            NewItem.Time = New TimeSpan(0, CInt(s4), CInt(s5)).Ticks

            NewCurrentProgrammItemList.Add(NewItem)

        Next

        ' At most every 30 s the parsed list replaces the collection through the setter, which
        ' also refreshes the transmit items; in between the existing collection is edited in place
        ' without calling the setter.
        If DateTime.Now.Subtract(_dtLastSetFrequencies).TotalSeconds >= 30 Then

            CurrentProgrammFrequencyItems = NewCurrentProgrammItemList


            _dtLastSetFrequencies = DateTime.Now
            Exit Sub
        End If


        Dim idx As Integer = 0


        'loop table items and remove not existing items from new items
        While idx <= CurrentProgrammFrequencyItems.Count - 1

            Dim HasFrequency As Boolean = False
            For Each FreqSet As FrequencyInterfaceLibrary.FrequencySet In NewCurrentProgrammItemList

                If FreqSet.Frequency = CurrentProgrammFrequencyItems(idx).Frequency Then
                    HasFrequency = True
                    Exit For
                End If
            Next
            ' RemoveAt shifts later items down, so idx is stepped back to examine the same
            ' position on the next pass.
            If HasFrequency = False Then
                CurrentProgrammFrequencyItems.RemoveAt(idx)
                idx -= 1
            End If
            idx += 1
        End While


        'now loop new items and add these items (if necessary)


        idx = 0
        ' Items match by Frequency alone, so in-place edits never change waveform, time or wobble
        ' of a frequency already present: current 100 and 200 with a reply of 200 and 300 become
        ' 200 and 300, and 200 keeps its old values.
        While idx <= NewCurrentProgrammItemList.Count - 1
            Dim HasFrequency As Boolean = False
            For Each fSet As FrequencyInterfaceLibrary.FrequencySet In CurrentProgrammFrequencyItems
                If fSet.Frequency = NewCurrentProgrammItemList(idx).Frequency Then HasFrequency = True : Exit For
            Next
            If HasFrequency = False Then
                CurrentProgrammFrequencyItems.Add(NewCurrentProgrammItemList(idx))
            End If
            idx += 1
        End While
    End Sub

    Private Sub SetReadyProgress(value As Double)
        ' Zero restarts the state-check timer, pushing the next state request a full interval out,
        ' and starts the progress sweep; above 99.9 the sweep stops.
        If value = 0 Then
            TmrStateCheck.Stop()
            TmrStateCheck.Start()
            TmrProgressWaiter.Start()
        End If
        If value > 99.9 Then TmrProgressWaiter.Stop()
        ReadyIndicatorValuePercent = value

    End Sub

    ''' <summary>
    ''' Builds one semicolon-terminated field per transfer item for the property named by Key;
    ''' property names match ignoring case, and errors per property are skipped.
    ''' </summary>
    Private Function GetXmit(Key As String) As String

        Dim Result As String = ""
        Dim SegmentMax As Integer = 50
        Dim SegmentIndex As Integer = 0

        For Each Freq In TransferProgrammFrequencyItems
            ' An item with zero time is given 150 s, written into the item itself.
            If Freq.Time = Nothing Then Freq.Time = TimeSpan.FromSeconds(150).Ticks
            For Each p In Freq.GetType.GetProperties

                Try


                    If p.Name.ToLower = Key.ToLower Then
                        Select Case Key
                            Case NameOf(Freq.Time)
                                Dim ts As New TimeSpan(p.GetValue(Freq))
                                Result &= ts.TotalMinutes.ToString("0")
                            Case NameOf(Freq.WaveForm)
                                Dim value As WaveFormEnum = p.GetValue(Freq)
                                Result &= value
                            Case NameOf(Freq.WobblePercent)
                                Dim value As Double = p.GetValue(Freq)

                                ' Wobble percent is scaled to hertz, e.g. 25 % is sent as "2500".
                                Result &= (WobblePercentToHerz(value).ToString("0"))
                            Case NameOf(Freq.EnvelopeActive)
                                Dim value As Boolean = p.GetValue(Freq)
                                If value Then Result &= "1" Else Result &= "0"
                            Case NameOf(Freq.PowerPercent)
                                Dim value As Double = p.GetValue(Freq)
                                Result &= value.ToString("0")
                            Case NameOf(Freq.Frequency)
                                Dim value As Double = p.GetValue(Freq)
                                ' A culture's decimal comma becomes a dot, e.g. 1234.5 is sent as
                                ' "1234.50".
                                Result &= value.ToString("0.00").Replace(",", ".")
                                Result = Result.TrimEnd(".")
                            Case Else
                                Result &= p.GetValue(Freq).ToString
                        End Select
                        Result &= ";"
                    End If
                Catch ex As Exception

                End Try

            Next
            SegmentIndex += 1
            ' Stops after 51 items, since SegmentIndex passes 50 only after the item with index
            ' 50.
            If SegmentIndex > SegmentMax Then Exit For
        Next
        If Key = NameOf(FrequencySet.Time) Then
            'The remote control takes the first number
            If Result.Length > 0 Then
                ' Only the first two characters are parsed and the result is clamped: below 1
                ' gives 3, above 9 gives 9, an empty list gives "3"; a first item read as 12
                ' minutes is sent as "9".
                Dim FirstNr As Double = myVal(Result.Substring(0, 1))
                If Result.Length > 1 Then FirstNr = myVal(Result.Substring(0, 2))
                If FirstNr < 1 Then FirstNr = 3

                If FirstNr > 9 Then FirstNr = 9
                Result = FirstNr.ToString("0")

            Else
                Result = "3"
            End If
        End If

        Return Result
    End Function


    Private Function WobblePercentToHerz(value As Double) As Double
        Dim MaxWobbleFrequencyHz As Double = 10000


        ' Linear scaling: 0 % is 0 Hz, 100 % is 10000 Hz; values outside 0 to 100 are not limited.
        Dim Result As Double = (value / 100.0) * MaxWobbleFrequencyHz
        Return Result
    End Function

    Private Sub UpdateItems()
        ' Only when connected, running and with keyword values loaded are the four transmit
        ' strings and the program index written into the keyword items xmitf, xmitt, xmito, xmitw
        ' and PROG.
        If _Connect AndAlso _Run AndAlso Not DeviceValues Is Nothing AndAlso DeviceValues.Count > 0 Then

            Dim strFrequency As String = GetXmit("Frequency")
            FindItem("xmitf").ValueAsString = strFrequency
            Dim strTime As String = GetXmit("Time")
            FindItem("xmitt").ValueAsString = strTime
            Dim strWaveform As String = GetXmit("WaveForm")
            FindItem("xmito").ValueAsString = strWaveform
            Dim strWobblePercent As String = GetXmit("WobblePercent")
            FindItem("xmitw").ValueAsString = strWobblePercent
            FindItem("PROG").Value = ProgramIndex

        End If
    End Sub

    Private Function Bool2Int(value As Boolean) As Integer

        If value Then Return 1 Else Return 0
    End Function

    ''' <summary>
    ''' Search ignores case; a missing key returns a new ValueDescription outside DeviceValues, so
    ''' writes to it are discarded without error.
    ''' </summary>
    Private Function FindItem(Key As String) As ValueDescription
        Dim Result As ValueDescription = Nothing
        For Each V In DeviceValues
            If V.Key.ToLower = Key.ToLower Then
                Result = V
                Exit For
            End If
        Next
        If Result Is Nothing Then Result = New ValueDescription
        Return Result
    End Function


    Private Sub ExecuteScript(Key As String)
        ExecuteScript(Key, False)
    End Sub

    ''' <summary>
    ''' First-in, first-out queue of script rows keyed by the Key passed to ExecuteScript;
    ''' TmrExecute runs the front entry each tick.
    ''' </summary>
    Dim LExecuteScripts As New List(Of KeyValuePair(Of String, ucCommandRow))

    Dim WithEvents TmrExecute As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(1)}
    ''' <summary>
    ''' Each user waits up to 3 s for it, resets it while changing the queue and sets it afterwards;
    ''' after 3 s the wait gives up and continues anyway.
    ''' </summary>
    Dim PauseFramesEvent As ManualResetEvent
    Dim fWaiting As New frmMessageBox

    ''' <summary>
    ''' Queues each row whose title equals Key ignoring case. Unless multiple instances are allowed,
    ''' a Key already queued, compared case-sensitively, is not added again, so one call adds only
    ''' the first matching row. Nothing is queued while a reply is dispatched or scripts are
    ''' blocked, but IsBusy is still set.
    ''' </summary>
    Private Sub ExecuteScript(Key As String, AllowMultipleInstances As Boolean)
        PauseFramesEvent.WaitOne(3000)
        PauseFramesEvent.Reset()

        IsBusy = True
        If _ReceivingActive = False And _BlockExecuteScript = False Then
            ' Each accepted request restarts the state-check timer and the progress sweep.
            SetReadyProgress(0)
            If PageScripter IsNot Nothing Then
                For Each uc In PageScripter.Scripts
                    If uc.Title.ToLower = Key.ToLower Then

                        Dim HasScript As Boolean = False
                        If AllowMultipleInstances = False Then
                            For Each scr In LExecuteScripts
                                If scr.Key = Key Then
                                    HasScript = True
                                    Exit For
                                End If
                            Next
                        End If
                        If HasScript = False Then
                            LExecuteScripts.Add(New KeyValuePair(Of String, ucCommandRow)(Key, uc))
                        End If
                    End If
                Next

                TmrExecute.Start()
            End If
        End If
        PauseFramesEvent.Set()
    End Sub
    Private Sub TmrExecute_Tick(sender As Object, e As EventArgs) Handles TmrExecute.Tick
        TmrExecute.Stop()
        PauseFramesEvent.WaitOne(3000)
        PauseFramesEvent.Reset()
        If LExecuteScripts.Count > 0 Then
            ' One script per tick, oldest first; the timer restarts while entries remain.
            Dim sp As ucCommandRow = LExecuteScripts(0).Value
            LExecuteScripts.RemoveAt(0)
            sp.ExecuteIf()
            ' With more than 10 left the message shows 100 divided by the remaining count, e.g. 20
            ' left shows 5%; at 10 or fewer it is hidden.
            If LExecuteScripts.Count > 10 Then
                fWaiting.ShowMessage("device processing: " & (1 / LExecuteScripts.Count * 100).ToString & "%")
            Else
                fWaiting.Visible = False
            End If
        End If
        PauseFramesEvent.Set()
        If LExecuteScripts.Count > 0 Then TmrExecute.Start()


    End Sub
    Dim _RecordSolratixActive As Boolean


    Private Sub TmrStateCheck_Tick(sender As Object, e As EventArgs) Handles TmrStateCheck.Tick

        ' No polling during the first 3 s of a run; when Run is off the timer stops until
        ' SetReadyProgress(0) starts it again.
        If DateTime.Now.Subtract(_RunStart).TotalSeconds < 3 Then Exit Sub
        If Run = False Then

            TmrStateCheck.Stop()
            Exit Sub
        End If

        ' Polls every 2 s during the startup sequence and every 5 s after it; the sweep steps
        ' every 100 ms when connected and every 40 ms when not.
        If _SwitchOnWhiteForStartupIndex = 0 Then
            TmrStateCheck.Interval = TimeSpan.FromMilliseconds(5000)
        Else
            TmrStateCheck.Interval = TimeSpan.FromMilliseconds(2000)
        End If

        If Not Dev Is Nothing AndAlso Dev.Connect Then
            TmrProgressWaiter.Interval = TimeSpan.FromMilliseconds(100)
        Else
            TmrProgressWaiter.Interval = TimeSpan.FromMilliseconds(40)
        End If
        Dim DoExecuteScript As Boolean = True
        If _ReceivingActive Then DoExecuteScript = False

        If _UploadProgramToDevice Then DoExecuteScript = False

        If DoExecuteScript Then
            ' After 30 s without a matched state reply a Reset is queued before the state request;
            ' the stamp is renewed so the next Reset comes no sooner than 30 s later.
            If DateTime.Now.Subtract(_LastStateReceivedDate).TotalSeconds > 30 Then
                _LastStateReceivedDate = Date.Now
                ExecuteScript("Reset")
            End If

            ExecuteScript("GET state")
        End If

    End Sub
    Private Sub TmrProgressWaiter_Tick(sender As Object, e As EventArgs) Handles TmrProgressWaiter.Tick
        If Run = False Then

            TmrProgressWaiter.Stop()
            Exit Sub
        End If

        ' Sweeps the indicator: +1 per tick when connected, +5 when not, back to 0 at 99;
        ' connected, a lap of 99 ticks at 100 ms takes about 10 s.
        Dim NewSweepIndex As Integer = ReadyIndicatorValuePercent
        If Not Dev Is Nothing AndAlso Dev.Connect Then
            NewSweepIndex += 1
        Else
            NewSweepIndex += 5
        End If
        If NewSweepIndex >= 99 Then NewSweepIndex = 0
        ReadyIndicatorValuePercent = NewSweepIndex
    End Sub


    Private Sub SetUpserPressedAKey(NewActiveLight As String)
        Dim dtNow As DateTime = DateTime.Now
        ' The stamp only moves forward, so an upload's hold-off 5 s ahead is not shortened.
        If dtNow > _UserPresseAKey Then
            _UserPresseAKey = dtNow
        End If
    End Sub

    Property SerialNumber As String
        Get
            Return _SerialNumber
        End Get
        Set(value As String)
            ' A changed serial refreshes the transmit items and the panel shows it after "SERIAL:
            ' ".
            If _SerialNumber <> value Then
                _SerialNumber = value
                UpdateItems()
                If _InfoPanel IsNot Nothing Then
                    _InfoPanel.Dispatcher.BeginInvoke(Sub() _InfoPanel.DeviceSerial = "SERIAL: " & _SerialNumber)
                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Dim _SerialNumber As String

    Dim _DeviceName As String
    Property DeviceName As String
        Get
            Return _DeviceName
        End Get
        Set(value As String)
            If _DeviceName <> value Then
                _DeviceName = value
                ' Wobble is disallowed for names containing "V8.18S8"; CheckConnectAndRunNow
                ' allows it again at each run start before a version reply arrives.
                IsWobbleAllowed = _DeviceName.Contains("V8.18S8") = False


                If _InfoPanel IsNot Nothing Then
                    _InfoPanel.Dispatcher.BeginInvoke(Sub() _InfoPanel.DeviceName = _DeviceName)
                End If
                UpdateItems()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Dim _ReadyIndicatorValuePercent As Double
    Property ReadyIndicatorValuePercent As Double
        Get
            Return _ReadyIndicatorValuePercent
        End Get
        Set(value As Double)
            ' Changes smaller than 1 are dropped unless the new value is exactly 0 or 100, and a
            ' dropped value is not stored: from 40, setting 40.5 keeps 40, while 41 is stored and
            ' notified.
            Dim DoNotify As Boolean = False
            If _ReadyIndicatorValuePercent <> value Then
                If value = 0 Then DoNotify = True
                If value = 100 Then DoNotify = True
                If Math.Abs(_ReadyIndicatorValuePercent - value) >= 1 Then DoNotify = True
            End If
            If DoNotify Then
                _ReadyIndicatorValuePercent = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Dim _CurrentProgrammFrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    Private ReadOnly Property CurrentProgrammItemInstance As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            ' Created on first access, so the getter never returns Nothing.
            If _CurrentProgrammFrequencyItems Is Nothing Then _CurrentProgrammFrequencyItems = New ObservableCollection(Of FrequencySet)
            Return _CurrentProgrammFrequencyItems
        End Get
    End Property


    Property CurrentProgrammFrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return CurrentProgrammItemInstance

        End Get
        Set(value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            ' The same instance does nothing; a new one refreshes the transmit items before
            ' notifying.
            If CurrentProgrammItemInstance Is value Then Exit Property
            _CurrentProgrammFrequencyItems = value
            UpdateItems()
            OnPropertyChanged(Guid)
        End Set
    End Property


    Dim _TransferProgrammFrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    Private ReadOnly Property TransferProgrammItemInstance As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _TransferProgrammFrequencyItems Is Nothing Then _TransferProgrammFrequencyItems = New ObservableCollection(Of FrequencySet)
            Return _TransferProgrammFrequencyItems
        End Get
    End Property
    Property TransferProgrammFrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return TransferProgrammItemInstance

        End Get
        Set(value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            ' A new transfer list rebuilds the transmit strings from it.
            If TransferProgrammItemInstance Is value Then Exit Property
            _TransferProgrammFrequencyItems = value
            UpdateItems()
            OnPropertyChanged(Guid)
        End Set
    End Property

    Dim _BatteryPercent As Double = 0
    Property BatteryPercent As Double
        Get
            Return _BatteryPercent
        End Get
        Set(value As Double)
            If _BatteryPercent <> value Then
                _BatteryPercent = value
                OnPropertyChanged(Guid)

            End If
        End Set
    End Property

    Dim _FrequencyHz As Double = 1000
    Property FrequencyHz As Double
        Get
            Return _FrequencyHz
        End Get
        Set(value As Double)
            If _FrequencyHz <> value Then
                _FrequencyHz = value
                OnPropertyChanged(Guid)

            End If
        End Set
    End Property

    Dim _IsWobbleAllowed As Boolean = True
    Property IsWobbleAllowed As Boolean
        Get
            Return _IsWobbleAllowed
        End Get
        Set(value As Boolean)
            If _IsWobbleAllowed <> value Then
                _IsWobbleAllowed = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Dim _ProgramIndex As Integer = 0
    Property ProgramIndex As Integer
        Get
            Return _ProgramIndex
        End Get
        Set(value As Integer)
            ' A changed index refreshes PROG and requests "SET program run".
            If _ProgramIndex <> value Then
                _ProgramIndex = value
                UpdateItems()

                ExecuteScript("SET program run")
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Dim _GetMemoActive As Boolean = False
    Property GetMemoActive As Boolean
        Get
            Return _GetMemoActive
        End Get
        Set(value As Boolean)
            If _GetMemoActive <> value Then
                _GetMemoActive = value
                ' _ReceivingActive is cleared around the call so the memo request is queued even
                ' during dispatch, then restored.
                If _GetMemoActive Then
                    Dim _oldReceivingActive As Boolean = _ReceivingActive
                    _ReceivingActive = False
                    ExecuteScript("Get Memo")
                    _ReceivingActive = _oldReceivingActive

                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    Dim _UploadProgramToDevice As Boolean = False
    Property UploadProgramToDevice As Boolean
        Get
            Return _UploadProgramToDevice
        End Get
        Set(value As Boolean)
            If _UploadProgramToDevice <> value Then
                _UploadProgramToDevice = value
                UpdateItems()
                ' Transmit items are refreshed before queueing frequency, timer, optional wobble,
                ' program and state requests in that order; "Get State" reaches the same row as
                ' "GET state" but the duplicate check sees a different Key. The upload ends with
                ' the next memo or state reply.
                If _UploadProgramToDevice Then
                    If _ReceivingActive = False Then
                        _UserPresseAKey = DateTime.Now.Add(TimeSpan.FromSeconds(5))
                    End If
                    ExecuteScript("Xmit Freq Procedure", False)

                    ExecuteScript("Xmit Timer", False)
                    If IsWobbleAllowed Then
                        ExecuteScript("Xmit Wobble", False)
                    End If
                    ExecuteScript("GET program run")

                    ExecuteScript("Get State")
                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

End Class
