' Connects to a device through a ucDevicePage and its Scripter plugin, and shows the device state
' in a ucConnectionInfo panel. The Connect and Run setters only restart TmrStart, whose tick calls
' CheckConnectAndRunNow to create the device page on first use, connect or dispose it, and arm the
' ready check. Commands are queued by ExecuteScript into LExecuteScripts and run one per tick by
' TmrExecute, with PauseFramesEvent held by whichever of the two is touching the queue. Replies
' arrive through each script row's PropertyChanged in OnDataReveivedFromDevice, which moves the
' state counter and the startup steps and fills device name, serial and the SOLRATIX list.
' TmrStateCheck polls "GET state", TmrCheckIsReady derives IsReady and reconnects, and
' TmrProgressWaiter animates the ready indicator.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Markup
Imports System.Xaml
Imports System.Text
Imports System.IO
Imports MAINInterface.TB.Projects.PluginManager
Imports MAINInterface.TB.Projects
Imports AlteTro
Imports TB_Language_Editor.TB.SystemMain.Language
Imports SyriNor.TB.SystemMain
Imports SyriNor.TB.FileSystem
Imports SyriNor.TB.Math


Public Class clsLorsatroDeviceFS2
    Inherits clsDspTemplate

    Private WithEvents SaveBackgroundWorker As BackgroundWorker
    Private _SettingSaveActive As Boolean

    Enum WaveFormEnum
        Auto
        Sinus
        Rectangle
        Square
        Smart
        Off
    End Enum

    Enum WindowEnum
        Standby
        S123
        Sweep
        Abc
        Tools
        Solratix
    End Enum

    Private _ActiveCompositionName As String
    Public Property ActiveCompositionName As String
        Get
            Return _ActiveCompositionName
        End Get
        Set(value As String)
            ' VB string <> treats Nothing and an empty string as equal, so switching between those
            ' two neither rebuilds the setting path nor raises a notification.
            If _ActiveCompositionName <> value Then
                _ActiveCompositionName = value
                ' The setting file path is built when the name is set, e.g. folder "C:\db" and
                ' name "A" give "C:\db\composition_settings\A.xml". A later folder change does not update it.
                ActiveSettingFileName = DataBaseFolder & ActiveCompositionName & ".xml"
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Overrides Property DataBaseFolder As String
        Get
            Return MyBase.DataBaseFolder
        End Get
        Set
            ' The raw value is stored first so that the DataBaseFolder read on the next line
            ' returns it through the base property before it is normalized and stored a second
            ' time.
            MyBase.DataBaseFolder = Value
            Dim Path As String = DataBaseFolder
            If Path Is Nothing Then Path = String.Empty
            ' Example: "C:\db" becomes "C:\db\" and then "C:\db\composition_settings\". A value
            ' that already ends in "composition_settings\" passes both checks unchanged, so
            ' setting the result again is harmless. Nothing becomes "\composition_settings\".
            If Path.EndsWith("\") = False Then Path &= "\"
            If Path.EndsWith("composition_settings\") = False Then Path &= "composition_settings\"
            MyBase.DataBaseFolder = Path
        End Set
    End Property

    Private Property _ActiveSettingFileName As String
    Public Property ActiveSettingFileName As String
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
    Private Property _SettingData As String
    Public Property SettingData As String
        Get
            Return _SettingData
        End Get
        Set(value As String)
            ' IsNot compares references, so a new string with the same text still counts as a
            ' change and raises a notification.
            If _SettingData IsNot value Then
                _SettingData = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Private Property _SettingWriteByteCount As Int32
    Public Property SettingWriteByteCount As Int32
        Get
            Return _SettingWriteByteCount
        End Get
        Set(value As Int32)
            If _SettingWriteByteCount <> value Then
                _SettingWriteByteCount = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Private Sub SaveSettingToFile(fi As FileInfo, DataHex As String)

        Try

            ' The temp copy is controlled by key DeviceTempFileActive in section "Error handling"
            ' of application.ini in the application folder. When the key is missing, the default
            ' "1" keeps the copy enabled.
            Dim SettingFileByteSizeFile As New FileInfo(modSystem.AppPath() & "application.ini")
            Dim DeviceTempFileActive$ = "1"
            DeviceTempFileActive$ = modFileSystem.IniFileReadSingleValue(SettingFileByteSizeFile.FullName,
                                                                        "Error handling", "DeviceTempFileActive", DeviceTempFileActive$)
            If DeviceTempFileActive$ = "1" Then
                ' With the folder normalized by DataBaseFolder, the copy lands in e.g.
                ' "C:\db\composition_settings\com\setting_save.dat". The folder is created first,
                ' and the file is overwritten, not appended, on each save.
                Dim DiFolder As New DirectoryInfo(DataBaseFolder & "com\")
                modFileSystem.CreateDirectories(DiFolder)
                Dim FiByteSizeFile As New FileInfo(Path.Combine(DiFolder.FullName, "setting_save.dat"))
                My.Computer.FileSystem.WriteAllBytes(FiByteSizeFile.FullName, System.Text.Encoding.UTF8.GetBytes(DataHex), False)
            End If
        Catch ex As Exception
            'nothing to do
        End Try

        ' The data goes into the SETTINGS section under the entry "Device_" plus _Title, value
        ' "Data", which is the same place LoadSettingFromFile reads from.
        Dim Xml As New clsXmlBuilder
        Xml.Modify(fi.FullName, "SETTINGS", "Device_" & _Title, "Data", DataHex)

    End Sub
    ''' <summary>
    ''' Reads the "Data" value written by SaveSettingToFile for this device title. A missing or
    ''' empty value yields an empty string, never Nothing.
    ''' </summary>
    Private Function LoadSettingFromFile(fi As FileInfo) As String
        Dim Data$ = ""
        Dim xml As New clsXmlBuilder
        Dim xData$ = ""
        xml.ReadSingleValue(fi.FullName, "SETTINGS", "Device_" & _Title, "Data", xData$, "")
        If Not String.IsNullOrEmpty(xData$) Then
            Data$ = xData$
        End If
        Return Data
    End Function


    ''' <summary>
    ''' Created once in Start. Its ConnectionChanged and Processing events are handled below.
    ''' </summary>
    Private WithEvents Dev As ucDevicePage

    Private WithEvents PageScripter As PageScripter
    Private WithEvents TmrStart As New DispatcherTimer

    ''' <summary>
    ''' The initial placeholder name differs from fiKeyWords, so the first ConnectionChanged from
    ''' the device page always starts a settings load.
    ''' </summary>
    Private _LastfiSelectedDeviceSettings As New FileInfo("dummy.xml")
    Private WithEvents ucLorsatroKeywords As ucLorsatroKeywords
    Public Event DeviceManagerReceived(dev As DependencyObject)
    ''' <summary>
    ''' Default keyword file in the system folder. LoadDeviceKeylist searches the application folder
    ''' for a file with the same name when this one does not exist.
    ''' </summary>
    Private fiKeyWords As New FileInfo(MAINInterface.clsHelper.SysFolder() & "com\LORSATRO2_FW205.xml")
    Public Event DataReceivedFromDevice(sender As Object, Key As String, Value As String)

    Private WithEvents TmrCheckIsReady As DispatcherTimer
    Private WithEvents TmrGuiControlsReady As DispatcherTimer

    ''' <summary>
    ''' Start of the 30-second window in TmrCheckIsReady that limits automatic reconnects to one per
    ''' window. A change of Run to True resets it.
    ''' </summary>
    Private _LastAutoConnect As DateTime = DateTime.Now
    Private _NextSaveSettingFile As FileInfo = Nothing


    ''' <summary>
    ''' Startup step counter driven by "GET state" replies: 1, then 4, then 5, then 0 when done.
    ''' While it is above 0, OnDataReveivedFromDevice keeps IsBusy True and TmrStateCheck polls
    ''' every 1900 ms instead of 5000 ms.
    ''' </summary>
    Private _SwitchOnWhiteForStartupIndex As Integer = 0
    Private _RunStart As DateTime = DateTime.Now
    ''' <summary>
    ''' Time of the last accepted "GET state" reply. TmrStateCheck queues "Reset" when this is more
    ''' than 30 seconds old.
    ''' </summary>
    Private _LastStateReceivedDate As DateTime = DateTime.Now

    Private WithEvents _InfoPanel As ucConnectionInfo

    Private Property _EverReceivedAnyData As Boolean
    Private WithEvents cLanguage As clsLanguage2011

    Public Property Language As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            ' Only clsLanguage2011 is accepted: CType throws for any other ILanguage
            ' implementation. Assigning the WithEvents field moves the two handlers below to the
            ' new object.
            If CType(value, clsLanguage2011) IsNot cLanguage Then
                cLanguage = CType(value, clsLanguage2011)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        RefreshLanguage(Language, False)
    End Sub

    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        ' Passes True for AutoGenerateIfNotAvailable, whereas a language change passes False.
        RefreshLanguage(Language, True)
    End Sub

    Private Sub RefreshLanguage(cLanguage As ILanguage, AutoGenerateIfNotAvailable As Boolean)
        ' Nothing happens until Start has created _InfoPanel, and Start calls this again right
        ' after creating it. Each caption is overwritten only when GetWord returns True, so a
        ' missing word keeps the previous text.
        If cLanguage IsNot Nothing And _InfoPanel IsNot Nothing Then
            Dim Word As String = Nothing
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtBusyCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtBusyCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtConnectedCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtConnectedCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtDisconnectedCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtDisconnectedCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtFrequencyCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtFrequencyCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtDeviceCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtDeviceCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtIdleCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtIdleCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtNotReadyCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtNotReadyCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtReadyCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtReadyCaption.Text = Word
            If cLanguage.GetWord("clsLorsatroDevice.ucConnectionInfo.txtTimeCaption", Word, AutoGenerateIfNotAvailable) Then _InfoPanel.txtTimeCaption.Text = Word
        End If
    End Sub

    Private _ExternConnectionGUIPanel As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
    Public Overloads Property ConnectionGUIPanel As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
        Get
            Return _ConnectionGUIPanel
        End Get
        Set(value As MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
            ' A panel whose title is not "device" is also kept in _ExternConnectionGUIPanel.
            ' Nothing leaves the current panel in place but still raises the change notification.
            If value Is Nothing = False Then
                If value.Title <> "device" Then
                    _ExternConnectionGUIPanel = value
                End If
            End If
            If value Is Nothing = False Then
                _ConnectionGUIPanel = value
            End If

            ' The notification is raised on every assignment, so CheckConnectAndRunNow assigns
            ' this property to itself just to announce the panel again.
            OnPropertyChanged(Guid)
        End Set
    End Property
    Private _ConnectionGUIPanel As MAINInterface.TB.Projects.PluginManager.clsGuiInfo

    Private _StatusMessage$
    Public Property StatusMessage As String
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

    Private _GuiControlsReady As Boolean
    Public Property GuiControlsReady As Boolean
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

    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            If _IsBusy <> value Then
                _IsBusy = value
                OnPropertyChanged(Guid)
            End If

            ' The timer is started on every assignment, even an unchanged one. About 1001 ms later
            ' its tick copies Not IsBusy into GuiControlsReady.
            TmrGuiControlsReady.Start()
            If _InfoPanel IsNot Nothing Then
                ' The lambda reads _IsBusy when it runs on the panel's dispatcher, so the panel
                ' gets the latest value rather than the one at queue time.
                _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                      _InfoPanel.IsBusy = _IsBusy
                                                  End Sub)
            End If
        End Set
    End Property
    Private _IsReady As Boolean
    Public Property IsReady As Boolean
        Get
            Return _IsReady
        End Get
        Set(value As Boolean)
            If _IsReady <> value Then
                _IsReady = value
                OnPropertyChanged(Guid)
            End If
            ' The window title and the panel are refreshed on every assignment, even an unchanged
            ' one. Start relies on this when it assigns IsReady to itself.
            SetMainWindowTitle()
            If _InfoPanel IsNot Nothing Then
                _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                      _InfoPanel.IsReady = _IsReady
                                                  End Sub)
            End If
        End Set
    End Property

    Private _DeviceValues As New ObjectModel.ObservableCollection(Of ValueDescription)()
    Protected Friend Property DeviceValues As ObjectModel.ObservableCollection(Of ValueDescription)
        Get
            Return _DeviceValues
        End Get
        Set(value As ObjectModel.ObservableCollection(Of ValueDescription))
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

            ' The base value is stored at once, but the device work is deferred to TmrStart.
            ' Clearing Connect drops IsReady immediately instead of waiting for the next ready
            ' check.
            MyBase.Connect = value
            CheckConnectAndRun()
            If Connect = False Then IsReady = False
        End Set
    End Property
    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            If _Run <> value Then
                SetProcessing("Preparing Run. Run has changed to " & _Run.ToString())
            End If
            MyBase.Run = value
            ' Restarting the timestamps gives a fresh 30-second reconnect window and a fresh state
            ' timeout. TmrStateCheck does nothing for 3 seconds after this point.
            If _Run = True Then
                _LastAutoConnect = DateTime.Now
                _RunStart = DateTime.Now
                _LastStateReceivedDate = DateTime.Now
            End If
            If Run = False Then IsReady = False
            CheckConnectAndRun()
        End Set
    End Property
    Private Sub DisposeDevice()
        ' Queued scripts can only exist after Start has created both PageScripter and Dev, so Dev
        ' is set in the first branch.
        Dim HasScriptsToExecute As Boolean = LExecuteScripts.Count > 0
        If HasScriptsToExecute = True Then
            'Application is closing lets wait for all pending frames to do OFF
            StatusMessage = "All light off"

            Dim Started As DateTime = DateTime.Now
            ' Waits up to 10 seconds for the queue to drain, pumping Windows messages so that
            ' queued work can keep running. A fixed 3-second pause without pumping follows before
            ' the device is disconnected.
            Do
                If LExecuteScripts.Count = 0 Then Exit Do
                If DateTime.Now.Subtract(Started).TotalSeconds > 10 Then Exit Do
                System.Threading.Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Started = DateTime.Now
            Do
                If DateTime.Now.Subtract(Started).TotalSeconds > 3 Then Exit Do
                System.Threading.Thread.Sleep(1)
            Loop
            Dev.Connect = False
            StatusMessage = "*device disposed"
        Else
            If Dev IsNot Nothing Then
                Dev.Connect = False
            End If
            If StatusMessage = Nothing Then
                StatusMessage = ""
            End If
            ' Example: "Disposing device connection" becomes "*Disposing device connection
            ' (disposed)".
            StatusMessage = "*" & StatusMessage & " (disposed)"
        End If

    End Sub

    ''' <summary>
    ''' Restarts the 1550 ms delay, so several Connect and Run changes within that time lead to a
    ''' single CheckConnectAndRunNow call.
    ''' </summary>
    Private Sub CheckConnectAndRun()
        StatusMessage = "*Updating device connection"
        TmrStart.Stop()
        TmrStart.Start()
    End Sub

    ''' <summary>
    ''' Runs on the TmrStart tick. Order: dispose when disconnected, create or connect when
    ''' connected, then reset the busy state, frequency and ready-check timer. When Run is on, it
    ''' reloads the keywords and starts the startup step sequence at 1. Any exception ends up as the
    ''' status text.
    ''' </summary>
    Private Sub CheckConnectAndRunNow()
        SetProcessing("Connect and run. Run has changed to " & _Run.ToString())
        Try
            If _Connect = False Then
                StatusMessage = "Disposing device connection"
                DisposeDevice()
            End If

            If _Connect = True Then
                StatusMessage = "Starting device"
                Start()
            End If

            IsBusy = True
            ' When the frequency was not 0, this setter updates the item and calls
            ' ExecuteScript("Frequency"), which queues nothing while Run is off.
            FrequencyHz = 0
            ' The ready check restarts at 1000 ms. Each tick then adds 100 ms up to 10000 ms.
            TmrCheckIsReady.Interval = TimeSpan.FromMilliseconds(1000)
            TmrCheckIsReady.IsEnabled = True
            If _Run Then
                LoadDeviceKeylist()
                DeviceName = "F-SCAN2"
                SerialNumber = ""
                _SwitchOnWhiteForStartupIndex = 1
            End If

            If _Connect And _Run Then
                StatusMessage = "*Device Connected"
                SetReadyProgress(0)

                ' Self-assignment, only to raise the panel change notification again.
                ConnectionGUIPanel = ConnectionGUIPanel
            Else
                StatusMessage = "*Device Disconnected"
            End If
        Catch ex As Exception
            StatusMessage = "*Device connection error: " & ex.Message
        End Try
        SetMainWindowTitle()
        If _InfoPanel IsNot Nothing Then
            _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                  ' The panel shows connected only when both Connect
                                                  ' and Run are set.
                                                  _InfoPanel.IsConnected = (_Connect = True And _Run = True)
                                              End Sub)
        End If
    End Sub
    ''' <summary>
    ''' Example: connected, DeviceName "F-SCAN2", not ready, Run off gives "(F-SCAN2*)". When
    ''' disconnected, an empty title is sent.
    ''' </summary>
    Private Sub SetMainWindowTitle()
        If Connect Then
            Dim Title$ = DeviceName
            If String.IsNullOrEmpty(Title$) Then Title$ = "NO DEVICE"
            If IsReady = False Then
                Title$ &= "*"
            End If
            If Run = False Then
                Title$ = "(" & Title$ & ")"
            End If
            OnSendMessage(Me, "SETMAINWINDOWTITLE", Me.ClassName, Title$, Nothing)
        Else
            OnSendMessage(Me, "SETMAINWINDOWTITLE", Me.ClassName, "", Nothing)
        End If

    End Sub

    Public Sub LoadDeviceKeylist()
        fiKeyWords.Refresh()
        ' A missing file is looked up by name under the application folder and all its subfolders,
        ' and the first match replaces fiKeyWords. When nothing is found, the missing path is
        ' passed on unchanged.
        If fiKeyWords.Exists = False Then
            Dim Result As New List(Of String)
            Result.AddRange(My.Computer.FileSystem.GetFiles(modSystem.AppPath, FileIO.SearchOption.SearchAllSubDirectories, {fiKeyWords.Name}))
            If Result.Count > 0 Then
                fiKeyWords = New FileInfo(Result(0))
            End If
        End If
        LoadDeviceKeylist(fiKeyWords)
    End Sub

    ''' <summary>
    ''' ByRef: a Nothing argument is replaced with fiKeyWords in the caller's variable. The chosen
    ''' file becomes the current fiKeyWords even when loading failed. Before Start, neither control
    ''' exists and only fiKeyWords is updated.
    ''' </summary>
    Public Sub LoadDeviceKeylist(ByRef fi As FileInfo)
        StatusMessage = "Loading device keylist (1)"
        Try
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
        fiKeyWords = fi 'set as current
    End Sub

    ''' <summary>
    ''' Everything inside the Dev Is Nothing block runs once. Plugins must be initialized before
    ''' GetPlugin, and ucLorsatroKeywords must exist before LoadDeviceKeylist so that the keywords
    ''' load into it. The Dev.Connect check below runs on every call.
    ''' </summary>
    Private Sub Start()
        If Dev Is Nothing Then
            Dev = New ucDevicePage
            Dev.SetAlloweFindingBlockingProcess(False)
            Dev.UseRecover = False
            Dev.InitializePlugins(Nothing)
            Dim KeyWordsPage As PageKeywords = Dev.GetPlugin("KeyWords")
            ucLorsatroKeywords = New ucLorsatroKeywords
            ucLorsatroKeywords.DeviceValues.Clear()
            LoadDeviceKeylist()
            KeyWordsPage.AddPlugin(ucLorsatroKeywords)
            PageScripter = Dev.GetPlugin("Scripter")
            PageScripter.AllowSaveSettingsOnDispose = False

            Dim GUI As New clsGuiInfo
            _InfoPanel = New ucConnectionInfo
            ' Self-assignments push the current busy and ready states into the panel that was just
            ' created.
            IsBusy = IsBusy
            IsReady = IsReady
            GUI.FrameWorkElementSource = _InfoPanel.ChildConnectionPanel
            RefreshLanguage(Language, False)

            ' A panel titled "device" is not kept as the external panel by the ConnectionGUIPanel
            ' setter.
            GUI.Title = Me.GroupName
            If String.IsNullOrEmpty(GUI.Title) Then
                GUI.Title = "device"
            End If
            ConnectionGUIPanel = GUI
            ' Raised once, when the device page is first created.
            RaiseEvent DeviceManagerReceived(Dev) 'send dev now to all that want it
        End If
        If _Connect And _Run Then
            Dev.Connect = True
        End If

    End Sub

    Private Sub SaveDeviceKeylist()
        SaveDeviceKeylist(fiKeyWords)
    End Sub

    ''' <summary>
    ''' Start must have run first, because ucLorsatroKeywords and Dev are used without checks.
    ''' DeviceValues is copied into the keyword control before saving, then read back through
    ''' UpdateKeywordList.
    ''' </summary>
    Public Sub SaveDeviceKeylist(ByRef fi As FileInfo)
        If fi Is Nothing Then fi = fiKeyWords
        ' The keyword control is cleared and refilled so that it holds exactly the current
        ' DeviceValues items before saving.
        ucLorsatroKeywords.DeviceValues.Clear()
        For Each Itm As ValueDescription In DeviceValues
            ucLorsatroKeywords.DeviceValues.Add(Itm)
        Next

        ucLorsatroKeywords.SaveSetting(fi)
        ucLorsatroKeywords.SaveKeywords(fi)
        Dev.SaveSettings(fi)
        UpdateKeywordList()
        fiKeyWords = fi
    End Sub


    Public Sub New()
        ' TmrStart is already running after construction, so CheckConnectAndRunNow runs once about
        ' 1550 ms later even if Connect and Run are never set.
        TmrStart.Interval = TimeSpan.FromMilliseconds(1550)
        TmrStart.Start()

        TmrExecute.Interval = TimeSpan.FromMilliseconds(1)
        ' Created signaled so the first WaitOne in ExecuteScript or TmrExecute_Tick passes at
        ' once.
        PauseFramesEvent = New ManualResetEvent(True)
        TmrGuiControlsReady = New DispatcherTimer()
        TmrGuiControlsReady.Interval = TimeSpan.FromMilliseconds(1001)
        TmrStateCheck = New DispatcherTimer()
        TmrStateCheck.Interval = TimeSpan.FromMilliseconds(2001)
        TmrProgressWaiter = New DispatcherTimer()
        TmrProgressWaiter.Interval = TimeSpan.FromMilliseconds(50)

        ' TmrCheckIsReady is created but not started here. CheckConnectAndRunNow sets it to 1000
        ' ms and enables it.
        TmrCheckIsReady = New DispatcherTimer()
        TmrCheckIsReady.Interval = TimeSpan.FromMilliseconds(5000)

    End Sub

    Private Sub TmrStart_Tick(sender As Object, e As EventArgs) Handles TmrStart.Tick
        TmrStart.Stop()
        CheckConnectAndRunNow()
    End Sub

    ''' <param name="disposing">The disposing.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' DisposeDevice runs first and can block for up to about 13 seconds while queued scripts
        ' finish. Only after that are the timers stopped.
        DisposeDevice()
        If fMessageBox IsNot Nothing Then
            fMessageBox.Close()
            fMessageBox.Dispose()
            fMessageBox = Nothing
        End If
        TmrStart.Stop()
        TmrCheckIsReady.Stop()
        TmrStateCheck.Stop()
        TmrProgressWaiter.Stop()
        TmrGuiControlsReady.Stop()
        TmrExecute.Stop()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub PageScripter_SettingsLoaded(sender As Object, fi As FileInfo) Handles PageScripter.SettingsLoaded
        ' Subscribes to every loaded script row so that its replies reach
        ' OnDataReveivedFromDevice.
        For Each Itm In PageScripter.Scripts
            AddHandler Itm.PropertyChanged, AddressOf ucCommand_PropertyChanged
        Next
    End Sub

    Private Sub ucCommand_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only ReceiveValue changes are forwarded. The row Title becomes the key matched by the
        ' Case labels in OnDataReveivedFromDevice.
        If e.PropertyName = NameOf(ucCommandRow.ReceiveValue) Then
            Dim Command As ucCommandRow = sender
            OnDataReveivedFromDevice(Command.Title, Command.ReceiveValue, Command.ReceiveValueHex)
        End If
    End Sub

    Private Sub Dev_ConnectionChanged(sender As ucDeviceComProperties, PortName As String, IsConnected As Boolean) Handles Dev.ConnectionChanged

        If IsConnected = False Then
            ' A lost connection restarts the startup sequence, so the next "GET state" reply runs
            ' the init steps again.
            _SwitchOnWhiteForStartupIndex = 1
        End If
        ' The load runs on a background thread at BelowNormal priority only when the keyword file
        ' differs from the one loaded last. The FileInfo is passed as the thread argument, so a
        ' later change to fiKeyWords does not affect this load.
        If _LastfiSelectedDeviceSettings.FullName <> fiKeyWords.FullName Then
            _LastfiSelectedDeviceSettings = fiKeyWords
            Dim ThStart As New ParameterizedThreadStart(AddressOf LoadSettingsWithDelayThread)
            Dim Th As New Thread(ThStart)
            Th.IsBackground = True
            Th.Priority = ThreadPriority.BelowNormal
            Th.Start(fiKeyWords)
        End If
        ' Restarts state polling and the progress animation after each connection change.
        SetReadyProgress(0)
    End Sub

    Private Sub LoadSettingsWithDelayThread(obj As Object)
        Dim Data As FileInfo = obj
        Dev.LoadSettingsWithDelay(Data)
    End Sub
    Private Sub ucLorsatroKeywords_ValueDescriptionChanged() Handles ucLorsatroKeywords.ValueDescriptionChanged
        UpdateKeywordList()
    End Sub
    Private Delegate Sub NoArgDelegate()

    Private Sub UpdateKeywordList()
        ' Calls from other threads are sent synchronously to the keyword control's dispatcher, so
        ' the rebuild always runs on that thread.
        If ucLorsatroKeywords.Dispatcher.CheckAccess() = False Then
            Dim d As New NoArgDelegate(AddressOf UpdateKeywordList)
            ucLorsatroKeywords.Dispatcher.Invoke(d)
            Return
        End If

        Try
            ' DeviceValues keeps the same collection instance: it is cleared and refilled, so
            ' bound views receive the changes.
            DeviceValues.Clear()
            If ucLorsatroKeywords IsNot Nothing Then
                For Each Itm As ValueDescription In ucLorsatroKeywords.DeviceValues
                    DeviceValues.Add(Itm)
                Next
            End If
        Catch ex As Exception
            ' Errors are shown in a message box only while the object is not disposed. The box is
            ' created on first use.
            If disposedValue = False Then
                If fMessageBox Is Nothing Then fMessageBox = New frmMessageBox
                fMessageBox.ShowMessage("ExInfo in clsDocuboxDevice:UpdateKeywordList: " & ex.Message & vbNewLine & "DevValues available:" & (DeviceValues IsNot Nothing).ToString)
            End If
        End Try
    End Sub

    Private Sub TmrCheckIsReady_Tick(sender As Object, e As System.EventArgs) Handles TmrCheckIsReady.Tick
        ' The interval grows by 100 ms per tick up to 10000 ms. From 1000 ms the cap is reached
        ' after 90 ticks.
        Dim NewInterval As Int32 = Math.Min(10000, TmrCheckIsReady.Interval.TotalMilliseconds + 100)
        TmrCheckIsReady.Interval = TimeSpan.FromMilliseconds(NewInterval)

        ' Ready means the device page exists and is connected, and both Connect and Run are set.
        Dim _Ready As Boolean = False
        If Dev IsNot Nothing Then
            If Dev.Connect = True Then _Ready = True
        End If
        If _Connect = False Then
            _Ready = False
        End If
        If _Run = False Then
            _Ready = False
        End If


        ' Toggles the device connection at most once per 30 seconds, and only while Connect and
        ' Run are both on and the device is not ready.
        If DateTime.Now.Subtract(_LastAutoConnect).TotalSeconds > 30 Then
            If _Connect = True And _Run = True And _Ready = False Then
                _LastAutoConnect = DateTime.Now
                Dev.Connect = False
                Dev.Connect = True
            End If
        End If

        Dim StateSinceTimeout As TimeSpan = DateTime.Now.Subtract(_LastStateReceivedDate)
        IsReady = _Ready
        ' The check stops itself once everything is off and IsReady is False.
        ' CheckConnectAndRunNow re-enables it.
        If _Connect = False And _Run = False And _IsReady = False Then
            TmrCheckIsReady.Stop()
        End If
    End Sub

    Private Sub _InfoPanel_DeviceConnectionRequest(DeviceName As String) Handles _InfoPanel.DeviceConnectionRequest
        ' Only an empty device name toggles Connect and Run together. Any named request is
        ' ignored.
        If String.IsNullOrEmpty(DeviceName) = True Then
            If Connect = True Then
                Connect = False
                Run = False
            Else
                Connect = True
                Run = True
            End If
        End If
    End Sub

    Private Sub TmrIsBusyDelayed_Tick(sender As Object, e As System.EventArgs) Handles TmrGuiControlsReady.Tick
        'start was made on each _IsBusy change
        TmrGuiControlsReady.Stop()
        ' GuiControlsReady therefore turns True only after IsBusy has not been set again for the
        ' whole timer interval.
        GuiControlsReady = Not IsBusy
    End Sub
    Private Sub SetProcessing(Message As String)
        If _InfoPanel IsNot Nothing Then
            _InfoPanel.SetProcessing1(Message)
        End If
    End Sub

    Private Sub Dev_Processing(sender As ucDeviceComProperties, Message As String, obj As Object) Handles Dev.Processing
        If _InfoPanel IsNot Nothing Then
            _InfoPanel.SetProcessing2(Message)
        End If
    End Sub
#Region "State Checker"
    Private WithEvents TmrStateCheck As DispatcherTimer
    Private WithEvents TmrProgressWaiter As DispatcherTimer

    ''' <summary>
    ''' True while a reply is being handled. ExecuteScript queues nothing while it is set.
    ''' </summary>
    Private _ReceivingActive As Boolean
    ''' <summary>
    ''' Replies that arrive within 1200 ms of this time are not processed.
    ''' </summary>
    Private Property _UserPresseAKey As DateTime = DateTime.Now
    Private fMessageBox As frmMessageBox
    ''' <summary>
    ''' While True, ExecuteScript queues nothing. A "GetDeviceType" reply clears it.
    ''' </summary>
    Private _BlockExecuteScript As Boolean
    Private _ScreenshotDataHex As String
    Private _LastReceivedStateIndex As Integer
    Private _GetStateIndex As Integer = 1
    Private cLog As clsLog

    Public Property GetStateIndex As Integer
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
    ''' Wraps from 99 to 1, e.g. 99 becomes 100 and is then reset to 1, shown as "001". It writes
    ''' the field directly, so no property notification is raised.
    ''' </summary>
    Private Sub IncreaseStateIndex()
        _GetStateIndex += 1
        If _GetStateIndex > 99 Then
            _GetStateIndex = 1
        End If
        If _InfoPanel IsNot Nothing Then
            _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                  _InfoPanel.txtStateCounter1.Text = _GetStateIndex.ToString("000")
                                              End Sub)

        End If
    End Sub


    Private Sub OnDataReveivedFromDevice(Key$, Value$, ValueHex$)
        ' This is set and the busy state is updated at the end even when the reply falls inside
        ' the 1200 ms key window and is otherwise ignored.
        _EverReceivedAnyData = True
        If DateTime.Now.Subtract(_UserPresseAKey).TotalMilliseconds > 1200 Then
            'Leave time for User to press a key lile mnu> UP on osd
            _ReceivingActive = True
            ' The event fires before parsing, and also for empty values.
            RaiseEvent DataReceivedFromDevice(Me, Key, Value)
            ' A non-empty reply moves the indicator to 100, which stops the progress animation. An
            ' empty reply sets it to 50.
            If String.IsNullOrEmpty(Value) = False Then

                Select Case Key

                    Case "GetDeviceType"
                        _BlockExecuteScript = False
                        StatusMessage = "*Device type "

                    Case "GET state"
                        ' The index that was sent is kept, compared, and then advanced.
                        ' GetStateIndex counts 1 to 99 and then wraps to 1.
                        _LastReceivedStateIndex = GetStateIndex
                        If _InfoPanel IsNot Nothing Then
                            _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                                  _InfoPanel.txtStateCounter2.Text = _LastReceivedStateIndex.ToString("000")
                                                              End Sub)
                        End If
                        If _LastReceivedStateIndex = GetStateIndex Then
                            _LastStateReceivedDate = DateTime.Now
                            StatusMessage = ""
                        End If
                        IncreaseStateIndex()
                    ' A SOLRATIX reply replaces the whole list. Each line longer than 8 characters is
                    ' trimmed and split on spaces into frequency and percent, e.g. "1000.5 42"
                    ' gives 1000.5 Hz at 42 %. Lines that fail to parse, or whose frequency is 0
                    ' or below, are skipped.
                    Case "SOLRATIX"
                        Value = Value
                        SolratixFrequencyItems.Clear()

                        For Each txt As String In Value.Split(vbNewLine)
                            If txt.Length > 8 Then
                                Try
                                    txt = txt.Trim()
                                    Dim f As New FrequencyInterfaceLibrary.FrequencySet
                                    f.Frequency = modMath.myVal(txt.Split(" "c)(0), True)
                                    f.MeasureValuePercent = modMath.myVal(txt.Split(" "c)(1), True)
                                    If f.Frequency > 0 Then
                                        SolratixFrequencyItems.Add(f)
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                    ' A "Frequency" reply is not parsed. It only moves the ready indicator.
                    Case "Frequency"
                    Case "GET version"
                        ' Values of 15 characters or more are ignored. A short value containing
                        ' "F3," gets the prefix, e.g. "F3,1" becomes "F-SCAN2 F3,1".
                        If Value.Length < 15 Then
                            If Value.Contains("F3,") Then
                                Value = "F-SCAN2 " & Value
                            End If
                            DeviceName = Value
                        End If
                    Case "GET serial"
                        If Value.Length < 15 Then
                            SerialNumber = Value.Trim
                        End If
                End Select

                SetReadyProgress(100)
            Else
                SetReadyProgress(50)
            End If
            ' The flag is cleared before the startup steps below so that the ExecuteScript call in
            ' step 4 is not blocked by it.
            _ReceivingActive = False
            If Key = "GET state" Then
                ' Each "GET state" reply advances one step: 1 to 4, then 4 to 5 while queuing "Get
                ' Version", then 5 to 0. ExecuteScript matches titles without regard to case, so a
                ' script titled "GET version" would match.
                If _SwitchOnWhiteForStartupIndex = 1 Then
                    SetProcessing("Init startup - SOLRATIX=OFF, RUN=OFF")
                    StatusMessage = "Init device state"
                    _SwitchOnWhiteForStartupIndex = 4
                ElseIf _SwitchOnWhiteForStartupIndex = 4 Then
                    SetProcessing("Init startup - Version,FMin,FMax,FDelta")
                    _SwitchOnWhiteForStartupIndex = 5
                    ExecuteScript("Get Version")
                    StatusMessage = "Reading device list items"
                ElseIf _SwitchOnWhiteForStartupIndex = 5 Then
                    SetProcessing("Init startup - OK")
                    _SwitchOnWhiteForStartupIndex = 0
                    StatusMessage = "Init device = OK"
                End If
            End If
        End If
        Dim ShowBusy As Boolean = False
        ' IsBusy stays True until the startup sequence reaches step 0.
        If _SwitchOnWhiteForStartupIndex > 0 Then
            ShowBusy = True
        End If
        IsBusy = ShowBusy
    End Sub

    Private Sub SetReadyProgress(value As Double)
        ' 0 restarts the state poll timer and starts the animation. Above 99.9 the animation
        ' stops. The value itself always goes to ReadyIndicatorValuePercent, which may ignore it.
        If value = 0 Then
            TmrStateCheck.Stop()
            TmrStateCheck.Start()
            TmrProgressWaiter.Start()
        End If

        If value > 99.9 Then
            TmrProgressWaiter.Stop()
        End If

        ReadyIndicatorValuePercent = value
    End Sub

    ''' <summary>
    ''' Sets the frequency item for the device interface
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateItems()
        If _Connect = True AndAlso _Run = True Then
            ' FindItem returns a new unattached item when no "frequency" key exists, so this
            ' assignment then changes nothing in DeviceValues.
            FindItem("frequency").Value = FrequencyHz
        End If
    End Sub


    Private Function Bool2Int(value As Boolean) As Integer
        If value = True Then Return 1 Else Return 0
    End Function

    ''' <summary>
    ''' Keys are compared case-insensitively and the first match wins. It never returns Nothing:
    ''' with no match, a new ValueDescription that is not in the list is returned.
    ''' </summary>
    Private Function FindItem(Key As String) As ValueDescription
        Dim Result As ValueDescription = Nothing
        For Each Itm As ValueDescription In DeviceValues
            If Itm.Key.ToLower = Key.ToLower Then
                Result = Itm
                Exit For
            End If
        Next
        If Result Is Nothing Then
            Result = New ValueDescription
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Queues at most one pending instance of the script.
    ''' </summary>
    Private Sub ExecuteScript(Key As String)
        ExecuteScript(Key, False)
    End Sub

    Private Sub ExecuteScript(Key As String, AllowMultipleInstances As Boolean)
        ' IsBusy is set before the guards, so the device shows busy even when nothing gets queued.
        IsBusy = True
        Dim LastSendCommand As String = ""
        If _Run = False Then Exit Sub
        If _ReceivingActive = True Then Exit Sub
        If _BlockExecuteScript = True Then Exit Sub

        ' Every call restarts the state poll timer and advances the state counter before queuing.
        SetReadyProgress(0)
        IncreaseStateIndex()

        If PageScripter IsNot Nothing Then
            For Each Itm In PageScripter.Scripts
                ' Takes the queue lock. The WaitOne result is not checked, so after 3 seconds it
                ' goes on even if the event is still reset.
                PauseFramesEvent.WaitOne(3000)
                PauseFramesEvent.Reset()
                ' Script titles match the key case-insensitively, but the duplicate check below
                ' compares the stored key exactly.
                If Itm.Title.ToLower = Key.ToLower Then
                    Dim FoundInInstance As Boolean = False
                    If AllowMultipleInstances = False Then
                        'search for already deployed command
                        For Each i In LExecuteScripts
                            If i.Key = Key Then
                                FoundInInstance = True
                                Exit For
                            End If
                        Next
                    End If
                    If FoundInInstance = False Then
                        Dim d As New KeyValuePair(Of String, ucCommandRow)(Key, Itm)
                        LastSendCommand = d.Value.SendCommand
                        LExecuteScripts.Add(d)

                    End If
                End If
                PauseFramesEvent.Set()
                ' With multiple instances allowed, the whole queue is drained here by calling the
                ' timer handler directly until it is empty.
                If AllowMultipleInstances Then
                    'we wait until command is over...
                    Do
                        If LExecuteScripts.Count = 0 Then Exit Do
                        LastSendCommand = LExecuteScripts(0).Value.SendCommand
                        TmrExecute_Tick(Nothing, Nothing)
                    Loop
                End If
            Next
            ' Starts the queue runner, which handles one script per tick.
            TmrExecute.Start()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' FIFO queue of script key and row. ExecuteScript appends and TmrExecute_Tick removes from the
    ''' front.
    ''' </summary>
    Private LExecuteScripts As New List(Of KeyValuePair(Of String, ucCommandRow))
    Private WithEvents TmrExecute As New DispatcherTimer
    ''' <summary>
    ''' Manual-reset event used as a lock around the queue: Reset takes it and Set releases it.
    ''' </summary>
    Private PauseFramesEvent As ManualResetEvent

    Private Sub TmrExecute_Tick(sender As Object, e As EventArgs) Handles TmrExecute.Tick
        ' The timer stops itself and is restarted only while items remain, so each tick runs
        ' exactly one script.
        TmrExecute.Stop()
        PauseFramesEvent.WaitOne(3000)
        PauseFramesEvent.Reset()
        If LExecuteScripts.Count > 0 Then
            Dim Ctrl = LExecuteScripts(0).Value
            LExecuteScripts.RemoveAt(0)
            Ctrl.ExecuteIf()
            ' With more than 10 pending, the message shows 1 divided by the count as a percentage,
            ' e.g. 20 pending shows "5"%. Otherwise the waiting box is hidden.
            If LExecuteScripts.Count > 10 Then
                fWaiting.ShowMessage("device processing: " & (1 / LExecuteScripts.Count * 100).ToString & "%")
            Else
                fWaiting.Visible = False
            End If
        End If
        PauseFramesEvent.Set()

        If LExecuteScripts.Count > 0 Then
            TmrExecute.Start()
        End If
    End Sub

    Private WithEvents fWaiting As New frmMessageBox

    Private _ReadyIndicatorValuePercent As Double
    Public Property ReadyIndicatorValuePercent As Double
        Get
            Return _ReadyIndicatorValuePercent
        End Get
        Set(value As Double)
            ' A new value is stored only when it is exactly 0 or 100 or differs by at least 1 from
            ' the stored value. Example: stored 50, then 50.4 is dropped and 51 is stored.
            Dim _Notify As Boolean = False
            If _ReadyIndicatorValuePercent <> value Then
                If value = 0 Then _Notify = True
                If value = 100 Then _Notify = True
                If Math.Abs(_ReadyIndicatorValuePercent - value) >= 1 Then _Notify = True
            End If
            If _Notify = True Then
                _ReadyIndicatorValuePercent = value
                OnPropertyChanged(Guid)
            End If

        End Set
    End Property

    Private Sub TmrStateCheck_Tick(sender As Object, e As System.EventArgs) Handles TmrStateCheck.Tick
        Dim t As TimeSpan = DateTime.Now.Subtract(_RunStart)
        ' No polling in the first 3 seconds after Run turned on. When Run is off, the timer stops
        ' itself.
        If t.TotalSeconds < 3 Then Exit Sub
        If Run = False Then
            TmrStateCheck.Stop()
            Exit Sub
        End If
        ' Polls every 1900 ms during the startup steps and every 5000 ms afterwards. The new
        ' interval takes effect when ExecuteScript restarts the timer.
        If _SwitchOnWhiteForStartupIndex = 0 Then
            TmrStateCheck.Interval = TimeSpan.FromMilliseconds(5000)
        Else
            TmrStateCheck.Interval = TimeSpan.FromMilliseconds(1900)
        End If


        If Dev IsNot Nothing AndAlso Dev.Connect = True Then
            ' The progress animation steps every 100 ms while connected and every 40 ms otherwise.
            TmrProgressWaiter.Interval = TimeSpan.FromMilliseconds(100)
        Else
            TmrProgressWaiter.Interval = TimeSpan.FromMilliseconds(40)
        End If

        Dim readyState As Boolean = True
        If readyState = True Then
            Dim Tspan = DateTime.Now.Subtract(_LastStateReceivedDate).TotalSeconds
            ' With no accepted state reply for over 30 seconds, a "Reset" script is queued and the
            ' 30-second window restarts, so this repeats at most every 30 seconds.
            If Tspan > 30 Then
                _LastStateReceivedDate = DateTime.Now
                ExecuteScript("Reset")
            End If
            UpdateItems()
            ExecuteScript("GET state")
        End If
    End Sub

    Private Sub TmrProgressWaiter_Tick(sender As Object, e As System.EventArgs) Handles TmrProgressWaiter.Tick
        If Run = False Then
            TmrProgressWaiter.Stop()
            Exit Sub
        End If
        ' Steps by 1 while connected and by 5 otherwise, and wraps to 0 at 99. Example:
        ' disconnected at 95 gives 100, which resets to 0. Connected, one loop takes 99 ticks of
        ' 100 ms, about 9.9 seconds.
        Dim _Newvalue As Integer = ReadyIndicatorValuePercent
        If Dev IsNot Nothing AndAlso Dev.Connect = True Then
            _Newvalue += 1
        Else
            _Newvalue += 5
        End If


        If _Newvalue >= 99 Then
            _Newvalue = 0
        End If
        ReadyIndicatorValuePercent = _Newvalue
    End Sub

    Private Sub SetUpserPressedAKey(NewActiveLight As String)
        Dim t As DateTime = DateTime.Now
        ' Only the latest time is kept, so an earlier clock reading cannot move the 1200 ms reply
        ' window back.
        If t > _UserPresseAKey Then
            _UserPresseAKey = t
        End If
    End Sub
    ''' <summary>
    ''' Starts at 1000 Hz, but CheckConnectAndRunNow sets it to 0 on every connection check.
    ''' </summary>
    Private _FrequencyHz As Double = 1000

    Public Property FrequencyHz As Double
        Get
            Return _FrequencyHz
        End Get
        Set(value As Double)
            ' Only a real change updates the item and queues the "Frequency" script. The panel is
            ' refreshed on every assignment.
            If _FrequencyHz <> value Then
                _FrequencyHz = value
                UpdateItems()
                ExecuteScript("Frequency")
                OnPropertyChanged(Guid)

            End If
            If _InfoPanel IsNot Nothing Then
                _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                      Dim Freq As Double = _FrequencyHz
                                                      ' The lambda reads the current values when it runs
                                                      ' on the panel's dispatcher. The panel shows 0
                                                      ' unless both Connect and Run are set.
                                                      If _Connect = False Or _Run = False Then Freq = 0
                                                      _InfoPanel.SetFrequency(Freq)
                                                  End Sub)
            End If

        End Set
    End Property

    Private Property _CurrentProgrammFrequencyItems As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)

    ''' <summary>
    ''' Creates the collection on first read. Assigning Nothing through the public property stores
    ''' Nothing, and the next read returns a new empty collection.
    ''' </summary>
    Private ReadOnly Property CurrentProgrammItemInstance As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _CurrentProgrammFrequencyItems Is Nothing Then
                _CurrentProgrammFrequencyItems = New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
            End If
            Return _CurrentProgrammFrequencyItems
        End Get
    End Property

    Public Property CurrentProgrammFrequencyItems As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return CurrentProgrammItemInstance
        End Get
        Set(value As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If CurrentProgrammItemInstance IsNot value Then
                _CurrentProgrammFrequencyItems = value
                UpdateItems()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' SOLRATIX replies clear and refill this collection in place, so bound views see the updates
    ''' without a property notification.
    ''' </summary>
    Private Property _SolratixFrequencyItems As New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)

    Private ReadOnly Property SolratixFrequencyItemInstance As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _SolratixFrequencyItems Is Nothing Then
                _SolratixFrequencyItems = New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
            End If
            Return _SolratixFrequencyItems
        End Get
    End Property

    Public Property SolratixFrequencyItems As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return SolratixFrequencyItemInstance
        End Get
        Set(value As ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If SolratixFrequencyItemInstance IsNot value Then
                _SolratixFrequencyItems = value
                UpdateItems()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _SerialNumber As String

    Public Property SerialNumber As String
        Get
            Return _SerialNumber
        End Get
        Set(value As String)
            If _SerialNumber <> value Then
                _SerialNumber = value
                ' A serial containing "FFFF" opens a modal message box before the rest of the
                ' setter runs.
                If _SerialNumber.Contains("FFFF") Then
                    System.Windows.MessageBox.Show("#This device is not able to run with this software. Please update your firmware. Ask your manifacturer for update")
                End If
                UpdateItems()
                If _InfoPanel IsNot Nothing Then
                    _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                          _InfoPanel.DeviceSerial = "SERIAL: " & _SerialNumber
                                                      End Sub)
                End If
                OnPropertyChanged(Guid)
            End If

        End Set
    End Property

    Private _DeviceName As String

    Public Property DeviceName As String
        Get
            Return _DeviceName
        End Get
        Set(value As String)
            If _DeviceName <> value Then
                _DeviceName = value
                ' The panel gets the name through its dispatcher when the lambda runs, and the
                ' window title picks it up at the next SetMainWindowTitle.
                If _InfoPanel IsNot Nothing Then
                    _InfoPanel.Dispatcher.BeginInvoke(Sub()
                                                          _InfoPanel.DeviceName = _DeviceName
                                                      End Sub)
                End If
                UpdateItems()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
End Class
