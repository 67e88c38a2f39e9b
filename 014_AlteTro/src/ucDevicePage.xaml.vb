' Hosts one device connection as a page that chains plugins into a pipeline and manages their
' settings files, layout and status displays. InitializePlugins fills LPlugins from Rtb2 at index
' 0 to ucCom last, and each PluginIndex equals its list position. Data to the device walks up the
' list from the sending plugin, and data from the device walks down toward Rtb2. The constructor
' sets _Init to IsInitializing and the Loaded handler sets it to Initialized, which the splitter
' and tab handlers and the off-thread path of LoadSettingsNow wait for. DispatcherTimers handle
' delayed loading, recovery saves, the traffic chart, error hiding, search debouncing and lock-key
' display.
Imports System.Collections.ObjectModel
Imports System.Net.Sockets
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports SimpleWPFChart
Imports AlteTro.clsXmlBuilder
Imports AlteTro.TB.Enumerations
Imports AlteTro.TB.FileSystem

Partial Public Class ucDevicePage
    Implements IDisposable
    ''' <summary>
    ''' Special hWndInsertAfter values for SetWindowPos: -1 topmost, -2 not topmost, 0 top of the
    ''' z-order and 1 bottom.
    ''' </summary>
    Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Shared ReadOnly HWND_NOTOPMOST As New IntPtr(-2)
    Shared ReadOnly HWND_TOP As New IntPtr(0)
    Shared ReadOnly HWND_BOTTOM As New IntPtr(1)
    ''' <summary>
    ''' Auto lets the runtime bind the Unicode or ANSI entry point of each user32 function.
    ''' </summary>
    Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Declare Auto Function SetWindowPos Lib "user32.dll" (ByVal _
      hwnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Int32, _
      ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal _
      wFlags As Int32) As Boolean
    Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' Named insert-after handles; the private constructor keeps the class from being instantiated.
    ''' </summary>
    Public NotInheritable Class HWND
        Public Shared ReadOnly NoTopMost As New IntPtr(-2)
        Public Shared ReadOnly TopMost As New IntPtr(-1)
        Public Shared ReadOnly Top As New IntPtr(0)
        Public Shared ReadOnly Bottom As New IntPtr(1)
        Private Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Bit flags for SetWindowPos, combined with Or; DRAWFRAME and FRAMECHANGED share &amp;H20, and
    ''' NOOWNERZORDER and NOREPOSITION share &amp;H200.
    ''' </summary>
    Public NotInheritable Class SWP
        Public Shared ReadOnly NOSIZE As Int32 = &H1
        Public Shared ReadOnly NOMOVE As Int32 = &H2
        Public Shared ReadOnly NOZORDER As Int32 = &H4
        Public Shared ReadOnly NOREDRAW As Int32 = &H8
        Public Shared ReadOnly NOACTIVATE As Int32 = &H10
        Public Shared ReadOnly DRAWFRAME As Int32 = &H20
        Public Shared ReadOnly FRAMECHANGED As Int32 = &H20
        Public Shared ReadOnly SHOWWINDOW As Int32 = &H40
        Public Shared ReadOnly HIDEWINDOW As Int32 = &H80
        Public Shared ReadOnly NOCOPYBITS As Int32 = &H100
        Public Shared ReadOnly NOOWNERZORDER As Int32 = &H200
        Public Shared ReadOnly NOREPOSITION As Int32 = &H200
        Public Shared ReadOnly NOSENDCHANGING As Int32 = &H400
        Public Shared ReadOnly DEFERERASE As Int32 = &H2000
        Public Shared ReadOnly ASYNCWINDOWPOS As Int32 = &H4000
        Private Sub New()
        End Sub
    End Class
#Region "Declares"

    ''' <summary>
    ''' Created on first use in LoadSettingsWithDelay rather than in the constructor.
    ''' </summary>
    Dim WithEvents TmrLoadWithDelay As DispatcherTimer
    Dim WithEvents TmrSearch As DispatcherTimer
    ''' <summary>
    ''' Stores the value on TBHApplication, not in a field of this page.
    ''' </summary>
    Public Sub SetAlloweFindingBlockingProcess(value As Boolean)
        TBHApplication.AllowFindBlockingProcess = value
    End Sub
    ''' <summary>
    ''' Runs every 50 ms once the first in or out count change starts it; its ticks sample the
    ''' counters into the chart.
    ''' </summary>
    Dim WithEvents TimerInOutCounter As New DispatcherTimer
    ''' <summary>
    ''' The constructor assigns a new timer; because the field is WithEvents, the Tick handler
    ''' follows the new instance.
    ''' </summary>
    Dim WithEvents TimerRecoverSetting As New DispatcherTimer
    Dim WithEvents TimerCapsLockChecker As New DispatcherTimer

#End Region
#Region "Events"

    Public Event ConnectionChanged(sender As ucDeviceComProperties, PortName As String, IsConnected As Boolean)
    Public Event Processing(sender As ucDeviceComProperties, Message As String, obj As Object)
    Public Event CloseRequest(sender As ucDevicePage)
    Public Event FileLoaded(sender As ucDevicePage, File As FileInfo)

#End Region
#Region "Properties"

    ''' <summary>
    ''' When False, TimerRecoverSetting_Tick returns at once and no recovery file is written.
    ''' </summary>
    Public Property UseRecover As Boolean = False
    ''' <summary>
    ''' Read on the background thread started by the Loaded handler, 500 ms after load.
    ''' </summary>
    Public Property AutoConnectOnLoad As Boolean = True
    ''' <summary>
    ''' Plugin pipeline in AddPlugin order; a plugin's PluginIndex is its position here, which the
    ''' send and receive loops use as list indexes.
    ''' </summary>
    Private LPlugins As New List(Of ITerminalBase)
    Public Property SelectionInfo As SelectionInfo
    ''' <summary>
    ''' Both handlers pass the same DataItemsIndexPair to DataReceivedFromDevice, once in DoWork on
    ''' the worker thread and again in RunWorkerCompleted.
    ''' </summary>
    Dim WithEvents BWThreadForGui As New BackgroundWorker
    Dim WithEvents TimerHideError As DispatcherTimer
    ''' <summary>
    ''' Moves from NotInitialized to IsInitializing in the constructor and to Initialized at the end
    ''' of the Loaded handler.
    ''' </summary>
    Private _Init As InitializeEnum = InitializeEnum.NotInitialized
    Dim _AssumingCodePage As Encoding = Encoding.Unicode
    ''' <summary>
    ''' Dirty flag for the recovery save: data flow, plugin setup and connection changes set it, and
    ''' the recovery tick clears it.
    ''' </summary>
    Dim _SaveRecover As Boolean = True
    ''' <summary>
    ''' Counts automatic AutoDetectDevice attempts from ucCom_ErrorMessage; once it reaches 2, later
    ''' errors only show the banner.
    ''' </summary>
    Dim _ReconnectDeviceCounter As Integer
    ''' <summary>
    ''' Makes InitializePlugins run once, so the plugins are not added and their grids are not moved
    ''' a second time.
    ''' </summary>
    Dim IsPluginListInitialized As Boolean = False

#End Region
#Region "Load Settings"

    ''' <summary>
    ''' Debounces loads: each call stores the file and restarts a 1000 ms timer, so only the last of
    ''' several quick calls is loaded. Calls at 0 ms and 600 ms give one load of the second file at
    ''' about 1600 ms.
    ''' </summary>
    Public Sub LoadSettingsWithDelay(fi As FileInfo)
        If TmrLoadWithDelay Is Nothing Then
            TmrLoadWithDelay = New Threading.DispatcherTimer
            TmrLoadWithDelay.Interval = TimeSpan.FromMilliseconds(1000)
        End If
        TmrLoadWithDelay.Tag = fi
        _fiNextFileToLoad = fi
        ' Stop before Start resets the countdown for a timer that is already running.
        TmrLoadWithDelay.Stop()
        TmrLoadWithDelay.Start()
    End Sub
    ''' <summary>
    ''' Stopping first makes each debounced series load once.
    ''' </summary>
    Private Sub TmrLoadWithDelay_Tick(sender As Object, e As EventArgs) Handles TmrLoadWithDelay.Tick
        TmrLoadWithDelay.Stop()
        Dim fi As FileInfo = TmrLoadWithDelay.Tag
        LoadSettingsNow(fi)
    End Sub
    ''' <summary>
    ''' Remembers the last loaded file for the unchanged-file comparison; Connect = False clears it.
    ''' </summary>
    Public _fiLastFileToLoaded As FileInfo
    ''' <summary>
    ''' Newest pending request; inside LoadSettingsNow it replaces the argument and is cleared after
    ''' a successful pass.
    ''' </summary>
    Dim _fiNextFileToLoad As FileInfo
    ''' <summary>
    ''' Starts signalled; each load resets it while running and sets it again on success or failure,
    ''' so overlapping loads wait for it.
    ''' </summary>
    Private LoadSettingLocker As New System.Threading.ManualResetEvent(True)

    ''' <summary>
    ''' Takes Object so it fits FileDelegate. Off the UI thread it polls every 50 ms for up to 10
    ''' seconds for _Init = Initialized, then queues itself with BeginInvoke. The call is queued
    ''' even if initialization never completes within that time.
    ''' </summary>
    Public Sub LoadSettingsNow(obj As Object)
        If Not Me.Dispatcher.CheckAccess Then
            Dim Func As New FileDelegate(AddressOf LoadSettingsNow)
            Dim T As Date = Now
            While Date.Now.Subtract(T).TotalSeconds <= 10
                If _Init = InitializeEnum.Initialized Then Exit While
                System.Threading.Thread.Sleep(50)
            End While
            Me.Dispatcher.BeginInvoke(Func, obj)
        Else
            ' WaitOne returns after 10 seconds even if the gate was never set, and the load then
            ' continues anyway.
            LoadSettingLocker.WaitOne(10000)
            LoadSettingLocker.Reset()
            Dim fi As FileInfo = Nothing
            Try
            fi = obj
            ' Refresh updates the pending file's cached Exists, Length and LastWriteTime from
            ' disk.
            If _fiNextFileToLoad IsNot Nothing Then _fiNextFileToLoad.Refresh()
            Dim DoLoadSetting As Boolean = True
            If fi Is Nothing Then DoLoadSetting = False
            If fi IsNot Nothing AndAlso Not fi.Exists Then DoLoadSetting = False
            If DoLoadSetting Then
                If _fiLastFileToLoaded IsNot Nothing Then
                    If fi.FullName = _fiLastFileToLoaded.FullName Then
                        If fi.Length = _fiLastFileToLoaded.Length And fi.LastWriteTime = _fiLastFileToLoaded.LastWriteTime Then DoLoadSetting = False
                    End If
                End If
            End If
            ' A file that exists is loaded again even when unchanged, so loading it drops unsaved
            ' changes. Only a missing file is skipped.
            If fi IsNot Nothing AndAlso fi.Exists Then DoLoadSetting = True
            If DoLoadSetting Then
                ' The pending file wins over the argument: LoadSettingsNow(A) with B pending loads
                ' B, although the existence checks above were made on A.
                If _fiNextFileToLoad IsNot Nothing Then fi = _fiNextFileToLoad
                ' The wait cursor is cleared after the load, or in the Catch block if the load
                ' fails.
                Mouse.OverrideCursor = Cursors.Wait
                Dim xml As New clsXmlBuilder
                xml.SaveModifyFlagAfterReadSingleValue = False
                Dim Value As String = ""
                _fiLastFileToLoaded = fi
                ' Restores the stored split before the file's Splitter/Active value decides the
                ' final layout.
                btnShowPlugins_Click(Nothing, Nothing)
                If fi IsNot Nothing Then
                    If xml.ReadSingleValue(fi.FullName, "ucDevicePage", "Splitter", "Active", Value, "0") Then
                        ' "1" keeps the restored layout; "-1" sets the left column to 1 of 100
                        ' stars and saves 1 as the distance; any other value, such as the "0"
                        ' written after a hide, hides the plugin column. If ReadSingleValue
                        ' returns False, the layout is left as restored.
                        If Value = "1" Then
                        ElseIf Value = "-1" Then
                            SetSplitterDistance(1)
                        Else
                            btnHidePlugins_Click(Nothing, Nothing)
                        End If
                    Else
                    End If
                End If
                ' Setting IsChecked from code does not raise Click, so these two lines change only
                ' the check mark, not the connection.
                chkConnect.IsChecked = False
                If fi IsNot Nothing Then
                    ' Once InitializePlugins has run, LPlugins also holds Rtb2 and ucCom, so the
                    ' loop reaches them too; ucCom.LoadSetting is the last call.
                    Rtb2.LoadSetting(fi)
                    For Each Plugin As ITerminalBase In LPlugins
                        Plugin.LoadSetting(fi)
                    Next
                    ucCom.LoadSetting(fi)
                End If
                chkConnect.IsChecked = True
                Mouse.OverrideCursor = Nothing
            End If
            ' Reached only when no exception occurs; after a failure the pending file stays set
            ' for the next attempt.
            _fiNextFileToLoad = Nothing
            Catch
                ' Restores the cursor and reopens the gate before rethrowing, so the next load
                ' does not wait 10 seconds.
                Mouse.OverrideCursor = Nothing
                LoadSettingLocker.Set()
                Throw
            End Try
            LoadSettingLocker.Set()
            ' Raised whether or not anything was loaded, so fi may be Nothing or a missing file.
            RaiseEvent FileLoaded(Me, fi)
        End If
    End Sub

#End Region
#Region "Save Settings"

    ''' <summary>
    ''' fi must not be Nothing, because its FullName is read at once. Writes the splitter flag, then
    ''' ucCom, every plugin in list order and Rtb2, all to the same file.
    ''' </summary>
    Public Sub SaveSettings(fi As FileInfo)

        Mouse.OverrideCursor = Cursors.Wait
        Dim xml As New clsXmlBuilder
        ' Writes "1" whenever the plugin column has any width, and "0" after a hide, which leaves
        ' it at 0. It never writes "-1".
        xml.Modify(fi.FullName, "ucDevicePage", "Splitter", "Active", If(SplitterWidthPercent2.Width.Value > 0, "1", "0"))
        xml.TimeForModificationSeconds = 100
        ucCom.SaveSetting(fi)
        For Each Terminal As ITerminalBase In LPlugins
            Terminal.SaveSetting(fi)
        Next
        Rtb2.SaveSetting(fi)
        Mouse.OverrideCursor = Nothing
    End Sub
    ''' <summary>
    ''' The getter reports False while ucCom is Nothing. The setter connects or disconnects ucCom,
    ''' and it hides the error banner through BeginInvoke, so the banner is hidden only after the
    ''' setter has returned.
    ''' </summary>
    Public Property Connect As Boolean
        Get
            If ucCom Is Nothing Then Return False
            Return ucCom.IsConnected
        End Get
        Set(value As Boolean)
            If ucCom IsNot Nothing Then


                If value Then
                    ucCom.Connect()
                End If
                If Not value Then
                    ucCom.Disconnect()
                    ' Forgetting the last file means the next load of that file is not treated as
                    ' unchanged.
                    _fiLastFileToLoaded = Nothing
                End If
                Me.Dispatcher.BeginInvoke(Sub()
                                              GridError.Visibility = Visibility.Hidden
                                          End Sub)
            End If
        End Set
    End Property
#End Region
#Region "Dispose"

    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Matches names without regard to case in both directions, so "Audio Page" finds a plugin
    ''' titled "audio" and "aud" does too. The loop keeps going after a match, so the last match in
    ''' list order wins. An empty name matches every title, which returns the last plugin. With no
    ''' match the result is Nothing.
    ''' </summary>
    Public Function GetPlugin(PluginName As String) As ITerminalBase
        GetPlugin = Nothing
        For Each pl As ITerminalBase In LPlugins
            If pl.PluginTitle.ToLower.Contains(PluginName.ToLower) Or PluginName.ToLower.Contains(pl.PluginTitle.ToLower) Then GetPlugin = pl
        Next
    End Function
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue is set on every call, so a second Dispose does nothing. A first call with
        ' disposing True creates the last-file directory, saves all settings there and then
        ' releases ucCom.
        If Not Me.disposedValue Then
            If disposing Then
                modFileSystem.CreateDirectories(TBHApplication.LastFile.Directory)
                SaveSettings(TBHApplication.LastFile)
                ucCom.Dispose()
                ucCom.Disconnect()
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic afin d'implémenter correctement le modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Insérez le code de nettoyage ci-dessus, dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#Region "Connection Components"

    Private Sub chkConnect_Click(sender As Object, e As RoutedEventArgs) Handles chkConnect.Click

        ' Setting Connect to True calls ucCom.Connect through the property setter.
        Connect = True

    End Sub
    Private Sub chkDisconnect_Click(sender As Object, e As RoutedEventArgs) Handles chkDisconnect.Click

        Connect = False

    End Sub
    ''' <summary>
    ''' Uses the synchronous Invoke, so ucCom waits until the page has updated. The handler copies
    ''' ucCom's encoding to Rtb2 and every DSP plugin, swaps the status icons, retitles the parent
    ''' tab and re-raises the event.
    ''' </summary>
    Private Sub ucCom_ConnectionChanged(sender As ucDeviceComProperties, PortName As String, IsConnected As Boolean) Handles ucCom.ConnectionChanged
        If Not Me.Dispatcher.CheckAccess Then
            Dim Func As New ConnectionChangedDelegate(AddressOf ucCom_ConnectionChanged)
            Me.Dispatcher.Invoke(Func, sender, PortName, IsConnected)
        Else
            Rtb2.Encoding = ucCom.Encoding
            For Each Plugin As ITerminalBase In LPlugins
                If TypeOf Plugin Is ITerminalDsp Then
                    Dim PluginDsp As ITerminalDsp = Plugin
                    PluginDsp.Encoding = ucCom.Encoding
                End If
            Next
            If IsConnected Then
                imgConnectActive.Visibility = Visibility.Visible
                imgDisconnectActive.Visibility = Visibility.Hidden
            Else
                imgConnectActive.Visibility = Visibility.Hidden
                imgDisconnectActive.Visibility = Visibility.Visible
            End If
            Try
                If TypeOf Me.Parent Is TabItem Then
                    Dim ti As TabItem = Me.Parent
                    Dim ss As String = sender.DeviceTitle
                    ' Titles longer than 20 characters keep 17 and get "..." appended, which gives
                    ' 20 in total; a disconnected port shows in parentheses, as in "(COM3 -
                    ' Sensor)".
                    If ss.Length > 20 Then ss = ss.Substring(0, 17) & "..."
                    If IsConnected Then
                        ti.Header = PortName & " - " & ss
                    Else
                        ti.Header = "(" & PortName & " - " & ss & ")"
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Marks the state dirty and shortens the recovery interval back to one minute, so the
            ' next recovery save comes soon after a connection change.
            _SaveRecover = True
            TimerRecoverSetting.Interval = TimeSpan.FromMinutes(1)
            RaiseEvent ConnectionChanged(sender, PortName, IsConnected)
        End If
    End Sub
    Private Sub BWThreadForGui_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWThreadForGui.DoWork
        Dim obj As DataItemsIndexPair = e.Argument
        DataReceivedFromDevice(obj.Datas, obj.PluginIndex)
        e.Result = obj
    End Sub
    Private Sub BWThreadForGui_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWThreadForGui.RunWorkerCompleted
        Dim obj As DataItemsIndexPair = e.Result
        DataReceivedFromDevice(obj.Datas, obj.PluginIndex)
    End Sub
    ''' <summary>
    ''' Only FromDevice items are copied into a new collection that keeps the Notes. The copy goes
    ''' down the list from PluginIndex - 1 to 0, and non-DSP plugins are skipped without stopping
    ''' the walk. With ucCom at index 9, plugins 8 through 0 receive it, ending at Rtb2; with
    ''' PluginIndex 0 nothing is delivered.
    ''' </summary>
    Private Sub DataReceivedFromDevice(DataItems As clsQueueItems, PluginIndex As Integer)
        Dim Data As List(Of clsQueueItem) = DataItems.GetAllItems(InOutEnum.FromDevice, True)
        If Data.Count > 0 Then
            Dim DataAll As New clsQueueItems
            DataAll.Notes = DataItems.Notes
            DataAll.AddRange(Data.ToArray)
            For i As Integer = PluginIndex - 1 To 0 Step -1
                Dim pl As ITerminalBase = LPlugins(i)
                If TypeOf pl Is ITerminalDsp Then
                    Dim pl2 As ITerminalDsp = pl
                    pl2.OnDataReceivedFromDevice(Me, DataAll)
                End If
            Next
        End If
        _SaveRecover = True
    End Sub
    ''' <summary>
    ''' Saves ucCom's settings before connecting, so the connection uses what was just confirmed.
    ''' </summary>
    Private Sub ucCom_OkPressed() Handles ucCom.OkPressed
        ucCom.SaveSettings()
        ucCom.Connect()
    End Sub
    ''' <summary>
    ''' Only ToDevice items are copied, and the copy goes up the list from the sender's index + 1 to
    ''' the last plugin. With PageScripter at index 2, plugins 3 through 9 receive it. Rtb2 echoes
    ''' the data just before the DSP at ucCom's index receives it. The count is checked before each
    ''' plugin because all of them get the same collection, so once it is empty the rest are
    ''' skipped.
    ''' </summary>
    Private Sub DataSendToDevice(CurrentPlugin As ITerminalBase, DataItems As clsQueueItems)
        Dim PluginIndex As Integer = CurrentPlugin.PluginIndex
        Dim DataToSend As List(Of clsQueueItem) = DataItems.GetAllItems(InOutEnum.ToDevice, True)
        If DataToSend.Count > 0 Then
            Dim DataAll As New clsQueueItems
            DataAll.Notes = DataItems.Notes
            DataAll.AddRange(DataToSend.ToArray)
            For i As Integer = PluginIndex + 1 To LPlugins.Count - 1
                Dim pl As ITerminalBase = LPlugins(i)
                If TypeOf pl Is ITerminalDsp Then
                    Dim pl2 As ITerminalDsp = pl
                    If DataAll.Count > 0 Then
                        If i = ucCom.PluginIndex Then
                            Rtb2.AppendData(DataAll)
                        End If
                        pl2.OnDataReceivedFromUser(Me, DataAll)
                    End If
                End If
            Next
        End If
        _SaveRecover = True
    End Sub
    Private Sub txtDeviceTitle_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDeviceTitle.KeyDown
        ' In WPF, Key.Return and Key.Enter are the same value, so either test matches.
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ucCom.DeviceTitle = txtDeviceTitle.Text.Trim
            ucCom.SaveSettings()
            e.Handled = True
            ' Re-raised so listeners pick up the new device title without a real connection
            ' change.
            RaiseEvent ConnectionChanged(ucCom, ucCom.PortName, ucCom.IsConnected)
        End If
    End Sub
    Private Sub ucCom_SettingsSaved(sender As ucDeviceComProperties, fi As FileInfo) Handles ucCom.SettingsSaved
        ' Stop and then Begin restart the fade from its start, even if a previous fade is still
        ' running.
        Dim s As Storyboard = GridSaved.FindResource("storyboardSaveBlendOut")
        s.Stop()
        s.Begin()
    End Sub
    Private Sub ucCom_SettingsLoaded(sender As ucDeviceComProperties, fi As FileInfo) Handles ucCom.SettingsLoaded
        Dim s As Storyboard = GridLoaded.FindResource("storyboardLoadBlendOut")
        s.Stop()
        s.Begin()
    End Sub
#End Region

#Region "Init"
    ''' <summary>
    ''' Timers are set up here, but only TimerRecoverSetting starts here; TimerCapsLockChecker
    ''' starts in Loaded and TimerInOutCounter on the first count change.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        _Init = InitializeEnum.IsInitializing

        TimerHideError = New DispatcherTimer
        TimerHideError.Interval = TimeSpan.FromSeconds(1)
        TmrSearch = New DispatcherTimer()
        TmrSearch.Interval = TimeSpan.FromMilliseconds(800)
        TimerCapsLockChecker.Interval = TimeSpan.FromSeconds(1)
        txtCapslock.Visibility = Visibility.Hidden
        txtNumLock.Visibility = Visibility.Hidden

        TimerRecoverSetting = New DispatcherTimer
        TimerRecoverSetting.Interval = TimeSpan.FromMinutes(1)
        TimerRecoverSetting.Start()

        GridSaved.Opacity = 0
        GridLoaded.Opacity = 0
        GridError.Visibility = Visibility.Hidden

        Dim RequestData As New ObservableCollection(Of ChartRequestInfo)()
        ' 0 To 50 adds 51 zeros per series. Each chart tick adds one and removes one, so the
        ' series stay at 51 points.
        For i As Integer = 0 To 50
            _InDataCounter.Add(0)
            _OutDataCounter.Add(0)
        Next
        Dim ReqIn As ChartRequestInfo = New ChartRequestInfo(System.Windows.Media.Brushes.Blue, _InDataCounter, ChartLineType.Lines, "IN")
        Dim ReqOut As ChartRequestInfo = New ChartRequestInfo(System.Windows.Media.Brushes.Black, _OutDataCounter, ChartLineType.Lines, "OUT")
        RequestData.Add(ReqIn)
        RequestData.Add(ReqOut)
        ucGraphInOut.RequestData = RequestData
        TimerInOutCounter.Interval = TimeSpan.FromMilliseconds(50)
    End Sub
#End Region
#Region "Plugins"

    ''' <summary>
    ''' Call before the plugin is used in the pipeline, because PluginIndex is its list position.
    ''' </summary>
    Public Sub AddPlugin(plugin As ITerminalBase)
        LPlugins.Add(plugin)
        plugin.PluginIndex = LPlugins.Count - 1
    End Sub
    ''' <summary>
    ''' The argument is not used. The order below fixes the pipeline, from Rtb2 at index 0 at the
    ''' user end to ucCom at index 9 at the device end.
    ''' </summary>
    Public Sub InitializePlugins(Dummy As String)
        If IsPluginListInitialized Then Exit Sub
        IsPluginListInitialized = True
        AddPlugin(Rtb2)
        AddPlugin(New PageFileReader)
        AddPlugin(New PageScripter)
        ' The S-record wizard sends records with keyword markers ([PAUSE], [WAITLOOP]): it sits
        ' before the keyword processors.
        AddPlugin(New PageMotorola)
        AddPlugin(New PageKeywords)
        AddPlugin(New PageBinaryView)
        AddPlugin(New PageFileWriter)
        AddPlugin(New PageAudio)
        AddPlugin(New DirectReader)
        ' ucCom goes last, so it is the final stop for data sent to the device and the start for
        ' data received from it.
        AddPlugin(ucCom)

        ' A single SelectionInfo instance goes to every DSP plugin, and its changes update
        ' txtSelection.
        SelectionInfo = New SelectionInfo
        AddHandler SelectionInfo.SelectionChanged, New SelectionInfo.SelectionChangedEventHandler(AddressOf SelectionChanged)
        For Each t As ITerminalBase In LPlugins
            Dim ti As New TabItem
            If t.Grid IsNot Nothing Then
                Dim pa As Object = t.Grid.Parent
                t.Grid.DataContext = t
                ' A plugin's Grid is taken from its own parent (a panel, or the Page itself) and
                ' moved into a new tab, because a WPF element can have only one parent.
                If TypeOf pa Is Page Then DirectCast(pa, Page).Content = Nothing Else DirectCast(pa, Panel).Children.Remove(t.Grid)
            End If
            ' Assumes the toolbar's parent is a TabControl. The toolbar tab moves into
            ' TabControl1, and its old container is hidden once it is empty.
            If t.PublicToolbar IsNot Nothing Then
                Dim ti1 As TabItem = t.PublicToolbar
                ti1.DataContext = t
                Dim tc As TabControl = ti1.Parent
                tc.Items.Remove(ti1)
                If tc.Items.Count = 0 Then
                    tc.Visibility = Visibility.Hidden
                End If
                TabControl1.Items.Add(ti1)
            End If
            ' The tab header is a 36-pixel icon with HighQuality scaling, followed by the plugin
            ' title.
            ti.Content = t.Grid
            Dim sp As New StackPanel
            sp.Orientation = Orientation.Horizontal
            Dim img As New Image
            img.Width = 36
            img.Source = t.Icon
            sp.Children.Add(img)
            RenderOptions.SetBitmapScalingMode(img, System.Windows.Media.BitmapScalingMode.HighQuality)
            Dim txt As New TextBlock
            txt.Text = t.PluginTitle
            sp.Children.Add(txt)
            ti.Header = sp
            If TypeOf t Is ITerminalDsp Then
                Dim dsp As ITerminalDsp = t
                dsp.SelectionInfo = SelectionInfo
                ' These handlers connect the plugin to the pipeline, in both directions.
                AddHandler dsp.SendToDevice, AddressOf Plugin_SendToDevice
                AddHandler dsp.SendToUser, AddressOf Plugin_SendToUser
            End If
            ' Only plugins with a Grid get a tab, so tab and plugin indexes differ
            ' (SettingsTabIndex finds ucCom's tab).
            If ti.Content IsNot Nothing Then
                TabControlPlugins.Items.Add(ti)
            End If
        Next
        ' Marks the state dirty for the next recovery save.
        _SaveRecover = True

    End Sub

#End Region

    Private Sub SelectionChanged(sender As Object, StartIndex As Integer, EndIndex As Integer)
        ' BeginInvoke queues the update, so the handler does not wait for the UI thread.
        Me.Dispatcher.BeginInvoke(Sub() txtSelection.Text = SelectionInfo.ToString)
    End Sub

    Private Sub Plugin_SendToDevice(sender As ITerminalBase, datas As clsQueueItems)
        Dim ite As ITerminalBase = sender
        DataSendToDevice(ite, datas)
    End Sub
    Private Sub Plugin_SendToUser(sender As ITerminalBase, datas As clsQueueItems)
        ' Data a plugin sends toward the user goes down the list from that plugin's index, like
        ' device data.
        DataReceivedFromDevice(datas, sender.PluginIndex)
    End Sub
#Region "In And Out Counter Chart"

    Dim _InDataCounter As New ObservableCollection(Of Double)
    Dim _OutDataCounter As New ObservableCollection(Of Double)
    ''' <summary>
    ''' Peak counts seen since the last sampled tick; the tick plots them and then resets them to 0.
    ''' </summary>
    Dim _InMaxCounter As Double
    Dim _OutMaxCounter As Double
    Private Sub ucCom_InCountChanged(sender As ucDeviceComProperties, value As Integer) Handles ucCom.InCountChanged
        ' Only the peak matters: counts of 3, 7 and 5 between ticks plot as 7, unless ucCom
        ' reports more at the tick.
        _InMaxCounter = Math.Max(_InMaxCounter, value)
        If TimerInOutCounter.IsEnabled = False Then TimerInOutCounter.Start()


    End Sub
    Private Sub ucCom_OutCountChanged(sender As ucDeviceComProperties, value As Integer) Handles ucCom.OutCountChanged
        _OutMaxCounter = Math.Max(_OutMaxCounter, value)
        If TimerInOutCounter.IsEnabled = False Then TimerInOutCounter.Start()
    End Sub
    ''' <summary>
    ''' Sampling and the reset happen only while the chart box is checked. While unchecked, the
    ''' peaks keep growing, so the first point after re-checking shows the peak of the whole
    ''' unchecked period.
    ''' </summary>
    Private Sub TimerInOut_Tick(sender As Object, e As EventArgs) Handles TimerInOutCounter.Tick
        If chkShowChart.IsChecked Then
            _InMaxCounter = Math.Max(_InMaxCounter, ucCom.InCount)
            _OutMaxCounter = Math.Max(_OutMaxCounter, ucCom.OutCount)
            _InDataCounter.Add(_InMaxCounter)
            If _InDataCounter.Count > 50 Then _InDataCounter.RemoveAt(0)
            _OutDataCounter.Add(_OutMaxCounter)
            If _OutDataCounter.Count > 50 Then _OutDataCounter.RemoveAt(0)
            _OutMaxCounter = 0
            _InMaxCounter = 0

            ucGraphInOut.RefreshAll()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Logs the message, then shows the banner on the UI thread with the inner exception's message
    ''' on a second line. The wording depends on whether the telnet option is set. The banner hides
    ''' after a 20-step countdown.
    ''' </summary>
    Private Sub ucCom_ErrorMessage(sender As ucDeviceComProperties, ex As Exception) Handles ucCom.ErrorMessage
        TBHApplication.Log.Text = ex.Message
        Me.Dispatcher.Invoke(Sub()
                                 Dim StrError As String = ex.Message
                                 If ex.InnerException IsNot Nothing Then StrError &= vbCrLf & ex.InnerException.Message


                                 If Not sender.chkTelnet.IsChecked Then
                                     txtError.Text = "#ERROR in " & sender.PortName & vbCrLf & StrError
                                 Else
                                     txtError.Text = "#ERROR while using Socket connection " & vbCrLf & StrError
                                 End If

                                 Me.GridError.Visibility = Visibility.Visible
                                 ' Tag holds the seconds left; each TimerHideError tick decrements
                                 ' it.
                                 TimerHideError.Tag = 20
                                 TimerHideError.Start()

                             End Sub)
        ' Limited to two automatic detections by _ReconnectDeviceCounter.
        If _ReconnectDeviceCounter < 2 Then
            _ReconnectDeviceCounter += 1
            ucCom.AutoDetectDevice()
        End If
    End Sub
    Private Sub GridError_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        GridError.Visibility = Visibility.Hidden
        ' Tag 0 makes a running countdown reach -1 on its next tick and stop.
        TimerHideError.Tag = 0
    End Sub
    Private Sub bntClear_Click(sender As Object, e As RoutedEventArgs) Handles bntClear.Click
        ' Clears every DSP plugin, then ucCom and Rtb2 explicitly.
        For Each t As ITerminalBase In LPlugins
            If TypeOf t Is ITerminalDsp Then
                Dim dsp As ITerminalDsp = t
                dsp.Clear()
            End If
        Next
        ucCom.Clear()
        Rtb2.Clear()
    End Sub
#Region "Launch Programs"

    Private _LastDeviceManagerProcess As System.Diagnostics.Process
    Private _CalcProcess As System.Diagnostics.Process
    ''' <summary>
    ''' With no running or known Device Manager, one is started with the runas verb, which asks for
    ''' elevation. Otherwise its window is moved to the top of the z-order, since IntPtr.Zero is
    ''' HWND_TOP and NOMOVE | NOSIZE keep its place and size. If that call throws, a new instance is
    ''' started. All errors are ignored, including a declined elevation prompt.
    ''' </summary>
    Private Sub btnDeviceManager_Click(sender As Object, e As RoutedEventArgs) Handles btnDeviceManager.Click
        Try
            If _LastDeviceManagerProcess Is Nothing OrElse _LastDeviceManagerProcess.HasExited Then
                Dim psi As ProcessStartInfo = New ProcessStartInfo("devmgmt.msc", "")
                psi.Verb = "runas"
                _LastDeviceManagerProcess = Process.Start(psi)
            Else
                Try
                    SetWindowPos(_LastDeviceManagerProcess.MainWindowHandle, IntPtr.Zero, 0, 0, 0, 0, SWP.NOMOVE Or SWP.NOSIZE)

                Catch ex As Exception
                    Dim psi As ProcessStartInfo = New ProcessStartInfo("devmgmt.msc", "")
                    psi.Verb = "runas"
                    _LastDeviceManagerProcess = Process.Start(psi)

                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Lists each detail as key=value, with one line per element for array values. A key whose
    ''' value fails to convert, such as an array that is not String(), is left out. The box is shown
    ''' even when the text is empty.
    ''' </summary>
    Private Sub btnPortDetails_Click(sender As Object, e As RoutedEventArgs) Handles btnPortDetails.Click
        Dim Details As Dictionary(Of String, Object) = ucCom.ExtendedDetails()
        Dim MessageShow As New StringBuilder
        If Details Is Nothing = False Then
            For Each Key As String In Details.Keys
                Try
                    If TypeOf Details(Key) Is Array Then
                        Dim arr As String() = Details(Key)
                        For Each Val As String In arr
                            MessageShow.AppendLine(Key & "=" & Val)
                        Next
                    Else
                        MessageShow.AppendLine(Key & "=" & Details(Key).ToString)
                    End If

                Catch ex As Exception

                End Try
            Next
        End If
        MessageBox.Show(MessageShow.ToString, "Port details for " & ucCom.PortName, MessageBoxButton.OK, MessageBoxImage.Information)

    End Sub

#End Region
#Region "ChekShowSettings"

    ''' <summary>
    ''' The tab that was selected before the settings view opened, restored when it closes.
    ''' </summary>
    Dim _LastTabIndexForSettings As Integer
    ''' <summary>
    ''' Checking shows a 50:50 split without saving it and selects the settings tab. If
    ''' SettingsTabIndex returns -1, no tab is selected. Unchecking restores the earlier tab and the
    ''' stored split.
    ''' </summary>
    Private Sub chkShowSettings_Click(sender As Object, e As RoutedEventArgs)
        If chkShowSettings.IsChecked Then
            SetSplitterDistance(50, False)
            _LastTabIndexForSettings = TabControlPlugins.SelectedIndex
            TabControlPlugins.SelectedIndex = SettingsTabIndex
        Else
            TabControlPlugins.SelectedIndex = _LastTabIndexForSettings
            RestoreSplitterDistance()
        End If

    End Sub

#End Region
#Region "Control Init"

    ''' <summary>
    ''' Order matters: plugins and tabs exist before the layout is set and the saved tab is
    ''' selected. The tab change made here is not saved back, because _Init is still not
    ''' Initialized. The auto-connect thread sleeps 500 ms, so _Init is normally set before it
    ''' connects.
    ''' </summary>
    Private Sub ucDevicePage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        InitializePlugins(Nothing)
        RestoreSplitterDistance()
        btnHidePlugins_Click(Nothing, Nothing)
        If My.Settings.PluginTab > -1 Then TabControlPlugins.SelectedIndex = My.Settings.PluginTab
        Dim Init As New System.Threading.ThreadStart(AddressOf AutoConnectOnStart)
        Dim th As New System.Threading.Thread(Init)
        th.IsBackground = True
        th.Priority = System.Threading.ThreadPriority.Lowest
        th.Name = "ucDevicePageFirstStart"
        th.Start()
        _Init = InitializeEnum.Initialized
        TimerCapsLockChecker.Start()

    End Sub
    ''' <summary>
    ''' Runs on the background thread at the lowest priority.
    ''' </summary>
    Private Sub AutoConnectOnStart()
        System.Threading.Thread.Sleep(500)
        If AutoConnectOnLoad Then ucCom.Connect()
        Rtb2.FocusControl()
    End Sub

#End Region
#Region "Splitter"

    ''' <summary>
    ''' Stored values below 2, including the 1 saved by a "-1" setting, fall back to 30, which gives
    ''' 30 and 70 stars. A stored 40 gives 40 and 60.
    ''' </summary>
    Private Sub RestoreSplitterDistance()
        Dim Value As Double = My.Settings.DistanceForSplitter
        If Value < 2 Then Value = 30
        If Value > 1 Then
            SplitterWidthPercent1.Width = New GridLength(Value, GridUnitType.Star)
            SplitterWidthPercent2.Width = New GridLength(100 - Value, GridUnitType.Star)
        End If
    End Sub
    ''' <summary>
    ''' Converts the current star widths to a left-column percentage, which is saved because it is
    ''' positive. Widths of 3* and 1* give 75.
    ''' </summary>
    Private Sub SetSplitterDistance()
        SetSplitterDistance(SplitterWidthPercent1.Width.Value / (SplitterWidthPercent1.Width.Value + SplitterWidthPercent2.Width.Value) * 100)
    End Sub
    Private Sub SetSplitterDistance(ValuePercent As Double)
        SetSplitterDistance(ValuePercent, ValuePercent > 0)
    End Sub
    ''' <summary>
    ''' Uses the magnitude, so -100 gives 100:0 and hides the plugin column; the single-argument
    ''' overload saves only positive values. Magnitudes below 1 leave the layout unchanged but may
    ''' still be saved.
    ''' </summary>
    Private Sub SetSplitterDistance(ValuePercent As Double, Save As Boolean)

        Dim vAb As Double = Math.Abs(ValuePercent)
        If vAb >= 1 Then 'Show The Terminal
            SplitterWidthPercent1.Width = New GridLength(vAb, GridUnitType.Star)
            SplitterWidthPercent2.Width = New GridLength(100 - vAb, GridUnitType.Star)
        End If
        If Save Then
            My.Settings.DistanceForSplitter = vAb
            My.Settings.Save()
        End If

    End Sub
    Private Sub GridSplitter1_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles GridSplitter1.DragCompleted
        ' Drags before initialization neither move nor save the split.
        If _Init <> InitializeEnum.Initialized Then Exit Sub
        SetSplitterDistance()
    End Sub
    Private Sub TabControlPlugins_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabControlPlugins.SelectionChanged
        If _Init <> InitializeEnum.Initialized Then Exit Sub

        ' Persists the selected tab and keeps the settings check box in step with whether the
        ' settings tab is shown.
        My.Settings.PluginTab = TabControlPlugins.SelectedIndex
        My.Settings.Save()
        chkShowSettings.IsChecked = TabControlPlugins.SelectedIndex = SettingsTabIndex
    End Sub
    ''' <summary>The index of the tab that holds the port settings (ucCom's grid).</summary>
    Private ReadOnly Property SettingsTabIndex As Integer
        Get
            For i As Integer = 0 To TabControlPlugins.Items.Count - 1
                Dim ti As TabItem = TryCast(TabControlPlugins.Items(i), TabItem)
                If ti IsNot Nothing AndAlso ti.Content Is ucCom.Grid Then Return i
            Next
            Return -1
        End Get
    End Property
    Private Sub btnShowPlugins_Click(sender As Object, e As RoutedEventArgs)
        ' Shows the stored split and hides the show button until the column is hidden again.
        RestoreSplitterDistance()
        btnShowPlugins.Visibility = Visibility.Hidden


    End Sub
    Private Sub btnHidePlugins_Click(sender As Object, e As RoutedEventArgs)

        ' Hides the plugin column without saving, so the stored split survives for the next show.
        SetSplitterDistance(-100)
        btnShowPlugins.Visibility = Visibility.Visible
    End Sub

#End Region

    Private Sub txtErrorMessageHides_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtErrorMessageHides.MouseLeftButtonDown
        ' Stopping the countdown leaves the banner up until it is clicked.
        TimerHideError.Stop()
        txtErrorMessageHides.Visibility = Visibility.Hidden
    End Sub
    Private Sub TimerHideError_Tick(sender As Object, e As EventArgs) Handles TimerHideError.Tick
        ' Starting from 20, the text counts 19 down to 0, and the 21st tick reaches -1 and hides
        ' the banner, about 21 seconds in all.
        Dim ii As Integer = CInt(TimerHideError.Tag)
        ii -= 1
        TimerHideError.Tag = ii
        If ii < 0 Then
            TimerHideError.Stop()
            GridError_MouseLeftButtonDown(Nothing, Nothing)
            txtErrorMessageHides.Visibility = Visibility.Hidden
        Else
            txtErrorMessageHides.Text = "Message hides in " & ii.ToString & " sec"
            txtErrorMessageHides.Visibility = Visibility.Visible
        End If
    End Sub
#Region "Recover Setting"

    ''' <summary>
    ''' Saves only when recovery is enabled and something changed. The flag is cleared before the
    ''' save, and On Error Resume Next ignores save errors, so a failed save is not retried until
    ''' the next change. Later saves run every five minutes unless a connection change resets the
    ''' interval.
    ''' </summary>
    Private Sub TimerRecoverSetting_Tick(sender As Object, e As EventArgs) Handles TimerRecoverSetting.Tick
        If UseRecover = False Then Exit Sub
        If _SaveRecover = False Then Exit Sub
        On Error Resume Next
        _SaveRecover = False
        TimerRecoverSetting.Interval = TimeSpan.FromMinutes(5)
        SaveSettings(TBHApplication.RecoverFile)
    End Sub

#End Region
#Region "Search "

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' TmrSearch waits 800 ms and then applies the search.
        TmrSearch.Start()
    End Sub
    ''' <summary>
    ''' Stopping makes each burst of typing apply once: all three boxes are set, then SetSearch()
    ''' with no arguments.
    ''' </summary>
    Private Sub TmrSearch_Tick(sender As Object, e As EventArgs) Handles TmrSearch.Tick
        TmrSearch.Stop()
        Rtb2.SetSearch(Me.txtSearch1.Text, 1)
        Rtb2.SetSearch(Me.txtSearch2.Text, 2)
        Rtb2.SetSearch(Me.txtSearch3.Text, 3)
        Rtb2.SetSearch()
    End Sub

#End Region
#Region "ComboBoxBaud"


    Private Sub btnStartCalculator_Click(sender As Object, e As RoutedEventArgs) Handles btnStartCalculator.Click
        Try

            ' If the key is missing, OpenSubKey returns Nothing, and the resulting exception is
            ' ignored.
            Using sk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Calc", True)
                sk.SetValue("layout", 2)
            End Using

        Catch ex As Exception

        End Try
        Try
            ' Reading another process's MainModule can throw, so each process is checked in its
            ' own Try and skipped on failure. A running calculator is brought to the foreground;
            ' otherwise a new one is started.
            Dim AllProcess() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
            For Each prc As Process In AllProcess
                Try
                    If prc.MainModule.FileName.EndsWith("\calc.exe") Then
                        _CalcProcess = prc
                        SetForegroundWindow(_CalcProcess.MainWindowHandle)
                        Exit Sub
                    End If
                Catch ex As Exception

                End Try
            Next
            _CalcProcess = System.Diagnostics.Process.Start("calc.exe")
        Catch ex As Exception

        End Try

    End Sub

#End Region
#Region "Capslock"

    ''' <summary>
    ''' Polled every second through Console.CapsLock and Console.NumberLock.
    ''' </summary>
    Private Sub TimerCapsLock_Tick(sender As Object, e As EventArgs) Handles TimerCapsLockChecker.Tick
        If Console.CapsLock Then
            txtCapslock.Visibility = Visibility.Visible
        Else
            txtCapslock.Visibility = Visibility.Hidden
        End If
        If Console.NumberLock Then
            txtNumLock.Visibility = Visibility.Visible
        Else
            txtNumLock.Visibility = Visibility.Hidden
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Forwards ucCom's progress messages to listeners on this page.
    ''' </summary>
    Private Sub ucCom_Processing(sender As ucDeviceComProperties, Message As String, obj As Object) Handles ucCom.Processing
        RaiseEvent Processing(sender, Message, obj)
    End Sub

End Class
