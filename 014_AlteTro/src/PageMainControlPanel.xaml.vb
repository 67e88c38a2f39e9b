' Hosts a tab control of device panels (ucDevicePage), one panel per tab, and routes the ribbon
' buttons, navigation and shutdown to them. AddDevice creates, wires and selects each tab, and
' uc_CloseRequest disposes a panel and removes its tab for both a panel's own close request and
' Dispose. After the page loads, a one-shot timer restores the LastFile recovery file into a fresh
' tab when no tab exists. Navigating away disposes every panel first and only then deletes that
' file. Settings files reach a panel from the Load button, from an autoload= navigation parameter
' or from the default file.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Threading
Imports System.IO
Imports AlteTro.TB.SystemMain
Imports AlteTro.TB.FileSystem
Imports AlteTro.TB.String
Imports AlteTro.TB.p2p
Imports AlteTro.TB.Web.WPF
Imports AlteTro.ucDevicePage
Imports AlteTro.ucDeviceComProperties


Partial Public Class PageMainControlPanel
    Implements IDisposable
    ''' <summary>
    ''' Both dialogs are created lazily on first use and then kept, so the folder and file name
    ''' chosen last stay offered for the rest of the session.
    ''' </summary>
    Private WithEvents DlgSave As Forms.SaveFileDialog
    Private WithEvents DlgOpen As Forms.OpenFileDialog
    ''' <summary>
    ''' One-shot timer: its interval is set in the constructor, it is restarted on every Loaded and
    ''' it stops itself on the first tick.
    ''' </summary>
    Private WithEvents TmrCheckRecover As New System.Windows.Threading.DispatcherTimer

#Region "MenuRibbons"

    Private Sub btnAddDevice_Click(sender As Object, e As RoutedEventArgs) Handles btnAddDevicePanel.Click
        AddDevice()
    End Sub

    ''' <summary>
    ''' Returns the index of the new tab; because the new tab also becomes the selected one, callers
    ''' may read it back through SelectedIndex as well.
    ''' </summary>
    Private Function AddDevice() As Integer
        Dim ti As New TabItem
        Dim uc As New ucDevicePage
        Dim idx As Integer = 0
        ' The program's own panels write the crash-recovery file the welcome page offers.
        uc.UseRecover = True
        ti.Content = uc
        AddHandler uc.CloseRequest, AddressOf uc_CloseRequest
        AddHandler uc.ConnectionChanged, AddressOf ucCom_ConnectionChanged

        ti.Header = " "
        idx = PanelContent.Items.Add(ti)
        PanelContent.SelectedItem = ti
        uc.chkShowSettings.IsChecked = True
        Return idx
    End Function

    ''' <summary>
    ''' Scans every tab for the one holding sender; if it appears more than once the last match is
    ''' removed, and if it is not found nothing is disposed.
    ''' </summary>
    Private Sub uc_CloseRequest(sender As ucDevicePage)
        Dim idx = -1
        ' have to dispose and terminate the thread
        For i As Integer = 0 To PanelContent.Items.Count - 1
            If TypeOf DirectCast(PanelContent.Items(i), TabItem).Content Is ucDevicePage Then
                Dim v As ucDevicePage = DirectCast(DirectCast(PanelContent.Items(i), TabItem).Content, ucDevicePage)
                If v Is sender Then
                    idx = i ' mark the current index to be removed 
                End If
            End If
        Next
        If idx > -1 Then
            ' The panel is disposed before its tab leaves the control, so its own cleanup runs
            ' while it is still hosted.
            sender.Dispose()
            PanelContent.Items.RemoveAt(idx)
        End If
    End Sub

    Private Sub ucCom_ConnectionChanged(sender As ucDeviceComProperties, PortName As String, IsConnected As Boolean)
        If IsConnected Then
            TBHApplication.Title = PortName & ", " & If(sender.DeviceTitle, "")
            TBHApplication.Log.Text = "Ready"
            Dim ni As Uri = GetNavigationUri("/Images/ConnectedTray.ico")
        Else
            TBHApplication.Title = "(" & PortName & ", " & sender.DeviceTitle & ")"
            Dim ni As Uri = GetNavigationUri("/Images/DisconnectedTray.ico")
        End If

    End Sub

    ''' <summary>
    ''' Removes the selected tab, or the last tab when none is selected; the panel is disposed here
    ''' directly rather than through uc_CloseRequest.
    ''' </summary>
    Private Sub btnRemoveDevice_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveDevicePanel.Click
        If PanelContent.Items.Count > 0 Then

            Dim ti As TabItem
            If PanelContent.SelectedIndex > -1 Then
                ti = DirectCast(PanelContent.Items(PanelContent.SelectedIndex), TabItem)
            Else
                ti = DirectCast(PanelContent.Items(PanelContent.Items.Count - 1), TabItem)
            End If
            Dim uc As ucDevicePage = DirectCast(ti.Content, ucDevicePage)
            uc.Dispose()
            PanelContent.Items.Remove(ti)
        End If
    End Sub

    Private Sub PageMainControlPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Mouse.OverrideCursor = Cursors.Wait

        ' Stopping before starting restarts the 500 ms countdown, so a repeated Loaded does not
        ' fire the recovery check early.
        TmrCheckRecover.Stop()
        TmrCheckRecover.Start()
        AddHandler Me.Dispatcher.ShutdownStarted, AddressOf Me_HasShutDownStarted
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub App_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' The handlers were attached in the constructor to the shared navigation service;
        ' detaching them keeps this page instance from reacting to later navigations.
        RemoveHandler TBHApplication.NavigationService.Navigating, AddressOf App_Navigating
        RemoveHandler TBHApplication.NavigationService.Navigated, AddressOf App_Navigated
        ' The device pages save to LastFile when disposed, so they are closed before it is deleted.
        Me.Dispose()
        ' FileInfo caches its state, so Refresh is needed before Exists reflects the file the
        ' panels may have just written; a failed delete is ignored.
        TBHApplication.LastFile.Refresh()
        If TBHApplication.LastFile.Exists Then
            Try
                TBHApplication.LastFile.Delete()
                TBHApplication.LastFile.Refresh()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub App_Navigated(sender As Object, e As System.Windows.Navigation.NavigationEventArgs)
        Dim msg As String = ""
        Dim AutoLoad As String = Uri.UnescapeDataString(e.Uri.OriginalString)
        Dim i As Integer
        ' msg receives what ExtractStringFromString pulls from the unescaped URI using the
        ' "autoload=" and "&" markers; an empty result means no file is loaded.
        msg = ExtractStringFromString(AutoLoad, i, "autoload=", "&")
        If Not String.IsNullOrEmpty(msg) Then
            Try
                Dim fi As New FileInfo(msg)
                TBHApplication.AutoLoadFile = ""
                ' The autoload path is remembered as the last loaded file, but an open dialog that
                ' already exists keeps its earlier folder because it is only set up on creation.
                My.Settings.InitFileLoadAll = fi.FullName
                My.Settings.Save()
                LoadSetting(fi)
            Catch ex As Exception
                ' Any failure, such as a path that FileInfo rejects, is shown to the user instead
                ' of ending the navigation.
                TBHApplication.fMessageBox.ShowMessage("Autoload exception: " & ex.Message)
            End Try

        End If
    End Sub

#End Region


    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        If MessageBox.Show("Exit application and close?", "EXIT ALTETRO", MessageBoxButton.YesNo) = MessageBoxResult.No Then
            Return
        End If
        Application.Current.MainWindow.Close()
    End Sub
#Region "Settings"

    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs) Handles btnLoad.Click

        If DlgOpen Is Nothing Then
            DlgOpen = New Forms.OpenFileDialog
            DlgOpen.Filter = "AlteTro (*.trm)|*.trm| XML (*.xml)|*.xml"
            DlgOpen.FilterIndex = 1
            Dim str As String = My.Settings.InitFileLoadAll
            If Not String.IsNullOrEmpty(str) Then
                Dim fi As New FileInfo(str)
                DlgOpen.InitialDirectory = fi.Directory.FullName
                DlgOpen.FileName = fi.FullName
            End If
        End If
        If DlgOpen.ShowDialog = Forms.DialogResult.OK Then
            Dim fi As New FileInfo(DlgOpen.FileName)
            My.Settings.InitFileLoadAll = fi.FullName
            My.Settings.Save()
            LoadSetting(fi)
        End If

    End Sub

    ''' <summary>
    ''' The background thread does no file work itself: LoadSettingAsync immediately hands the call
    ''' back to the UI thread, so the load is queued on the dispatcher instead of running inside the
    ''' caller.
    ''' </summary>
    Private Sub LoadSetting(fi As FileInfo)
        Dim tsk As New ParameterizedThreadStart(AddressOf LoadSettingAsync)
        Dim t As New Thread(tsk)
        t.IsBackground = True
        t.Priority = ThreadPriority.Normal
        t.Name = "LoadSetting_"
        t.Start(fi)
    End Sub

    Private Delegate Sub FileDelegate(fi As Object)
    Private Sub LoadSettingAsync(obj As Object)
        ' Off the UI thread the method re-queues itself with the same argument through BeginInvoke
        ' and returns; the second call finds access granted and continues below.
        If Me.Dispatcher.CheckAccess = False Then
            Thread.Sleep(1)
            Dim del As New FileDelegate(AddressOf LoadSettingAsync)
            Me.Dispatcher.BeginInvoke(del, New Object() {obj})
            Return
        End If
        Dim fi As FileInfo = DirectCast(obj, FileInfo)
        Dim ItemIndex As Integer = 0
        Dim ti As TabItem = Nothing
        ' Exactly one tab is reused; with zero tabs, or with two or more, a new tab is added, e.g.
        ' two open tabs lead to a third that receives the file.
        If PanelContent.Items.Count = 1 Then
            ti = DirectCast(PanelContent.Items(0), TabItem)
        Else
            ti = DirectCast(PanelContent.Items(AddDevice), TabItem)
        End If
        Dim uc As ucDevicePage = DirectCast(ti.Content, ucDevicePage)
        uc.LoadSettingsNow(fi)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        If DlgSave Is Nothing Then
            DlgSave = New Forms.SaveFileDialog
            DlgSave.Filter = "AlteTro (*.trm)|*.trm| XML (*.xml)|*.xml"
            DlgSave.FilterIndex = 1
            Dim str As String = My.Settings.InitFileSaveAll
            If Not String.IsNullOrEmpty(str) Then
                Dim fi As New FileInfo(str)
                DlgSave.InitialDirectory = fi.Directory.FullName
                DlgSave.FileName = fi.FullName
            End If
        End If

        ' Only the selected panel is saved, so a dialog is not even shown when no tab is selected.
        If PanelContent.Items.Count > 0 AndAlso PanelContent.SelectedIndex > -1 Then
            Dim ti As TabItem = DirectCast(PanelContent.Items(PanelContent.SelectedIndex), TabItem)
            Dim uc As ucDevicePage = DirectCast(ti.Content, ucDevicePage)
            If DlgSave.ShowDialog = Forms.DialogResult.OK Then
                Dim fi As New FileInfo(DlgSave.FileName)
                My.Settings.InitFileSaveAll = fi.FullName
                My.Settings.Save()
                Dim bl As New clsXmlBuilder
                uc.SaveSettings(fi)
                Try
                    ' Failure to register the .trm association is ignored; the file itself has
                    ' already been saved.
                    FileAssociationRegister(".trm")
                Catch ex As Exception

                End Try
            End If
        Else
            TBHApplication.fMessageBox.ShowMessage("No selected device panels available")
        End If
    End Sub
#End Region

    Private Sub btnLoadDefault_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadDefault.Click
        ' AppPath() is concatenated directly with the name, so it has to end with a separator.
        Dim fi As New FileInfo(AppPath() & "Default.trm")
        Dim ItemIndex As Integer = 0
        Dim ti As TabItem = Nothing
        ' The default file loads into the selected tab, or the last tab when none is selected
        ' (a new one when there is no tab).
        If PanelContent.Items.Count = 0 Then AddDevice()
        If PanelContent.SelectedIndex > -1 Then
            ti = DirectCast(PanelContent.Items(PanelContent.SelectedIndex), TabItem)
        Else
            ti = DirectCast(PanelContent.Items(PanelContent.Items.Count - 1), TabItem)
        End If
        Dim uc As ucDevicePage = DirectCast(ti.Content, ucDevicePage)
        uc.LoadSettingsNow(fi)
    End Sub


#Region "Dispose"

    Public Sub New()
        InitializeComponent()
        ' These handlers stay attached until App_Navigating removes them.
        AddHandler TBHApplication.NavigationService.Navigated, AddressOf App_Navigated
        AddHandler TBHApplication.NavigationService.Navigating, AddressOf App_Navigating
        TmrCheckRecover.Interval = TimeSpan.FromMilliseconds(500)
    End Sub

    Private Sub Me_HasShutDownStarted(sender As Object, e As EventArgs)
        ' Shutdown and an earlier navigation may both reach Dispose; the flag makes the second
        ' call do nothing.
        If Me.disposedValue Then Return
        Me.Dispose()
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose managed state (managed objects).
                Do Until PanelContent.Items.Count = 0
                    Dim v As ucDevicePage = DirectCast(DirectCast(PanelContent.Items(0), TabItem).Content, ucDevicePage)
                    uc_CloseRequest(v)
                Loop
            End If
        End If
        ' Set even when disposing is False, so a later call with True no longer closes the panels.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Private Sub btnAbout_Click(sender As Object, e As RoutedEventArgs) Handles btnAbout.Click
        TBHApplication.NavigationService.Navigate(GetNavigationUri("Pages/PageGlobalAbout.xaml"))
    End Sub

    Private Sub btnWelcome_Click(sender As Object, e As RoutedEventArgs) Handles btnWelcome.Click
        TBHApplication.NavigationService.Navigate(GetNavigationUri("Pages/PageWelcome.xaml"))
    End Sub

    Private Sub TmrCheckRecover_Tick(sender As Object, e As EventArgs) Handles TmrCheckRecover.Tick
        TmrCheckRecover.Stop()
        Mouse.OverrideCursor = Cursors.Wait
        ' Recovery only applies when no panel exists yet, so tabs already opened, for example by
        ' an autoload, are left untouched.
        If PanelContent.Items.Count = 0 Then
            Dim idx As Integer = AddDevice()
            Dim tiTemp As TabItem = DirectCast(PanelContent.Items(PanelContent.SelectedIndex), TabItem)
            Dim ucNew As ucDevicePage = DirectCast(tiTemp.Content, ucDevicePage)
            ' LoadSettingsWithDelay receives the recovery file that panels created with UseRecover
            ' write and that App_Navigating deletes.
            ucNew.LoadSettingsWithDelay(TBHApplication.LastFile)
        End If
        Mouse.OverrideCursor = Nothing
    End Sub


End Class
