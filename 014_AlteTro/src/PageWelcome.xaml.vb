' Acts as the start page: once the license allows it, it decides whether to reopen earlier work
' and then navigates to the main control panel. Loading, a LicenseChanged event, or a navigation
' carrying checkautoload=1 runs UpdateLicenseFields. That method calls CheckAutoLoad only once per
' application run, guarded by TBHApplication.CheckAutoStartFiles. CheckAutoLoad either loads at
' once or asks about recovery after an unclean close, and an OK answer leads to
' AutoLoadLastSetting. That method builds the autoload URI, navigates, and hands UI re-enabling to
' a background thread.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports AlteTro.TB.String
Imports AlteTro.TB.SystemMain
Imports AlteTro.TB.Web.WPF

Public Class PageWelcome

#Region "variables/properties"
    ''' <summary>
    ''' WithEvents lets the box's OkPressed event start recovery.
    ''' </summary>
    Private WithEvents fMessageBox As frmMessageBox
    ''' <summary>
    ''' Chooses the recover file over the last or given file in AutoLoadLastSetting; CheckAutoLoad
    ''' clears it and an OK press sets it.
    ''' </summary>
    Dim _DoRecover As Boolean = True
    ''' <summary>
    ''' When False, AutoLoadLastSetting clears AutoLoadFile and opens the control panel with no
    ''' autoload value.
    ''' </summary>
    Dim _LoadLastFile As Boolean = True
#End Region

#Region "Initialisation"
    Private Sub btnStart_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        AutoLoadLastSetting()
    End Sub
    Private Sub PageWelcome_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ucWaitBall1.Run = False
        UpdateLicenseFields()
    End Sub
    ''' <summary>
    ''' Loads only if the last start was under 30 minutes ago or a file was supplied. Example: last
    ''' start 10:00 and now 10:20 gives 20 minutes, so it loads; at 10:45 with no file, nothing
    ''' loads but the settings are still updated.
    ''' </summary>
    Private Sub CheckAutoLoad()
        Try
            ucWaitBall1.Run = False
            If Date.Now.Subtract(My.Settings.LastStart) < TimeSpan.FromMinutes(30) Or Not String.IsNullOrEmpty(TBHApplication.AutoLoadFile) Then
                ' A False flag means the previous run never marked a clean close, so the user is
                ' asked before the recover file is used.
                If My.Settings.ApplicationClosedSuccessfully = False Then
                    If fMessageBox Is Nothing Then fMessageBox = New frmMessageBox()
                    fMessageBox.ShowMessage("Application crash detected. Click 'OK' to try to recover last setting." & vbCrLf & vbCrLf & _
                                                "If application crashed because of bad file setting, close this message and create an new scene." & vbCrLf & vbCrLf & _
                                                "Recover last setting now?")
                    _DoRecover = False
                Else
                    _DoRecover = False
                    AutoLoadLastSetting()
                End If
            End If
            ' Saved as False with the start time on every call, so the next check reports a crash
            ' unless the flag is set True in between.
            My.Settings.ApplicationClosedSuccessfully = False
            My.Settings.LastStart = Date.Now
            My.Settings.Save()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub AutoLoadLastSetting()
        ' With errors ignored, a failing step is skipped and navigation is still attempted.
        On Error Resume Next
        btnStart.IsEnabled = False
        btnStart2.IsEnabled = False
        ucWaitBall1.Run = True
        Mouse.OverrideCursor = Cursors.Wait

        ' Re-reads the file state so Exists reflects the disk now, not when the object was
        ' created.
        TBHApplication.RecoverFile.Refresh()
        Dim u As String
        If _DoRecover = True AndAlso TBHApplication.RecoverFile.Exists Then
            u = "Pages/PageMainControlPanel.xaml?autoload=" & TBHApplication.RecoverFile.FullName
        Else
            If _LoadLastFile Then
                ' With no file supplied, the last file's path becomes the autoload target.
                If String.IsNullOrEmpty(TBHApplication.AutoLoadFile) Then TBHApplication.AutoLoadFile = TBHApplication.LastFile.FullName
                u = "Pages/PageMainControlPanel.xaml?autoload=" & TBHApplication.AutoLoadFile
            Else
                TBHApplication.AutoLoadFile = Nothing
                u = "Pages/PageMainControlPanel.xaml?"
            End If
        End If

        ' The trailing "&" ends the autoload value for "&"-terminated parsing, e.g.
        ' "Pages/PageMainControlPanel.xaml?autoload=C:\a.scn&"; paths are not escaped.
        Dim uri As Uri = TB.Web.WPF.modWeb.GetNavigationUri(u & "&")
        TBHApplication.NavigationService.Navigate(uri)

        ' After navigation starts, a background thread waits five seconds and then restores the
        ' cursor and buttons. IsBackground stops it from keeping the process alive.
        Dim myThreadDelegate As New System.Threading.ThreadStart(AddressOf NavigateInvoked)
        Dim myThread As New System.Threading.Thread(myThreadDelegate)
        myThread.IsBackground = True
        myThread.Priority = System.Threading.ThreadPriority.BelowNormal
        myThread.Name = "NavigateInvokedStart"
        myThread.Start()
    End Sub
    Private Sub NavigateInvoked()
        System.Threading.Thread.Sleep(5000)
        ' Controls belong to the UI thread, so the reset is queued on the page's Dispatcher.
        Me.Dispatcher.BeginInvoke(Sub()
                                      Mouse.OverrideCursor = Nothing
                                      ucWaitBall1.Run = False
                                      btnStart.IsEnabled = True
                                      btnStart2.IsEnabled = True
                                  End Sub)
    End Sub

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ucWaitBall1.Run = True
        ' Start stays blocked until UpdateLicenseFields checks the license on Loaded.
        btnStart.IsEnabled = False
        btnStart2.IsEnabled = False
        AddHandler TBHApplication.cLicense.LicenseChanged, AddressOf cLicense_LicenseChanged
        AddHandler TBHApplication.NavigationService.Navigating, AddressOf App_Navigating
        AddHandler TBHApplication.NavigationService.Navigated, AddressOf App_Navigated
    End Sub

    Private Sub cLicense_LicenseChanged(sender As Object, Success As clsLicenserOnline.LicenseEnum)
        UpdateLicenseFields()
    End Sub
    Private Sub UpdateLicenseFields()
        ' btnStart needs a valid license, while btnStart2 is always enabled.
        btnStart.IsEnabled = TBHApplication.cLicense.Licensed
        btnStart2.IsEnabled = True
        ' A "file" command-line argument allows the auto-load check without a license. The
        ' application-wide flag limits it to one run, even across new page instances.
        If TBHApplication.cLicense.Licensed Or TB.SystemMain.modSystem.GetCommandLineArgs(True, True).ContainsKey("file") Then
            If TBHApplication.CheckAutoStartFiles = False Then
                TBHApplication.CheckAutoStartFiles = True
                CheckAutoLoad()
            End If
        End If
    End Sub
    Private Sub fMessageBox_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles fMessageBox.FormClosing
    End Sub
    Private Sub fMessageBox_OkPressed(ByVal sender As Object) Handles fMessageBox.OkPressed
        ' OK chooses the recover file over the last file.
        _DoRecover = True
        AutoLoadLastSetting()
    End Sub
    Private Sub App_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        RemoveHandler TBHApplication.cLicense.LicenseChanged, AddressOf cLicense_LicenseChanged
        RemoveHandler TBHApplication.NavigationService.Navigating, AddressOf App_Navigating
        RemoveHandler TBHApplication.NavigationService.Navigated, AddressOf App_Navigated
    End Sub

    Private Sub App_Navigated(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)
        Dim res As String = ""
        ' Unescapes the URI and takes the text between "checkautoload=" and the next "&"; only "1"
        ' reruns the check.
        Dim s As String = System.Uri.UnescapeDataString(e.Uri.OriginalString)
        Dim l As Integer = 0
        res = TB.String.modString.ExtractStringFromString(s, l, "checkautoload=", "&")
        If res = "1" Then
            UpdateLicenseFields()
        End If
    End Sub

#End Region

    Private Sub btnLicense_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLicense.Click
        ' This navigation fires App_Navigating, which detaches this page's handlers.
        TBHApplication.NavigationService.Navigate(TB.Web.WPF.modWeb.GetNavigationUri("Pages/PageLicensing.xaml"))
    End Sub
End Class
