' Runs a step-by-step setup or uninstall wizard. A timer first finds the install.ini to use,
' asking the user when several are found. Settings are then loaded from that file, command-line
' switches choose which of the eleven steps are enabled, and each step page is loaded into
' FrameMain by its name. A page starts its work when reached going forward and reports back
' through its Finished event, which is queued to the UI thread to update the progress list, the
' result icon and the Next button. Moving past the last step launches the installed application
' (unless uninstalling), closes the window and ends the process, while a BackgroundWorker loop
' shows a busy bar every two seconds as needed.
Imports System.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.ComponentModel
Imports RenroLia.Install
Imports System.Text
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Partial Public Class MainWindow
    Private ns As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' Current wizard step: 0 to 10 are the pages named in NavigateFrame, and 11 means leave the
    ''' wizard.
    ''' </summary>
    Private PageIndex As Integer = 0

    Private Delegate Sub FinishedArgDelegate(ByVal sender As Object, ByVal Successfully As SELREREX.Enumerations.ProcessEnum)
    ''' <summary>
    ''' Reused by PageFinished so that Dispatcher.BeginInvoke can call PageFinishedSub with both
    ''' arguments on the UI thread.
    ''' </summary>
    Private AsyncFinished As New FinishedArgDelegate(AddressOf PageFinishedSub)
    ''' <summary>
    ''' Index of the page most recently navigated to; it starts at -1 so the first navigation, to
    ''' page 0, counts as a forward step that starts the page.
    ''' </summary>
    Private _LastIndex As Integer = -1
    ''' <summary>
    ''' Moment the last page reported completion; ucPrevNext1_IsProcessingRequest keeps reporting
    ''' busy for a short time after it.
    ''' </summary>
    Private _LastOkTime As Date

    ''' <summary>
    ''' Created in Startup and restarted from its own completion handler, which gives a two-second
    ''' polling loop.
    ''' </summary>
    Private WithEvents TimerIsProcessing As BackgroundWorker
    ''' <summary>
    ''' Started in Window_Loaded and ticks every 1.8 seconds until the ini search is done and
    ''' Startup has run.
    ''' </summary>
    Private WithEvents TmrStart As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Set by the autostart or autorun switch; used once, when page 0 finishes, to tick the
    ''' auto-install box.
    ''' </summary>
    Private _DoAutoStart As Boolean
    ''' <summary>
    ''' 0 means the search has not started, 1 means the search thread is running or waiting on the
    ''' user's choice, and 2 means IniFile is chosen and Startup may run.
    ''' </summary>
    Private _LoadingIniDirectory As Integer = 0

    ''' <summary>
    ''' Created only when more than one install.ini is found; its ItemSelected event completes the
    ''' search.
    ''' </summary>
    Private WithEvents WindowInstallFile As WindowInstallFile

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The first tick comes 1.8 seconds later and starts the ini search; all further setup
        ' waits on TmrStart_Tick.
        TmrStart.Start()
    End Sub

    Private Sub btnOnlineService_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnlineService.Click
        StartRemoteProcess.StartOnlineRemoteService(btnOnlineService)
    End Sub

    ''' <summary>
    ''' Shows the page for PageIndex after clamping it to 0..ItemCount. With ItemCount 11 the value
    ''' 11 survives the clamp and selects the exit branch instead of a page.
    ''' </summary>
    Private Sub NavigateFrame()
        PageIndex = Math.Min(ucProgress1.ItemCount - 1 + 1, PageIndex)
        PageIndex = Math.Max(0, PageIndex)
        Dim Keyword As String = ""
        Application.Log("MainWindow:NavigateFrame", "")
        Select Case PageIndex
            Case 0
                Keyword = "Welcome"
            Case 1
                Keyword = "Computer permission"
            Case 2
                Keyword = "Computer requirements"
            Case 3
                Keyword = "Computer restart"
            Case 4
                Keyword = "DotNetFramework"
            Case 5
                Keyword = "Batcher before"
            Case 6
                Keyword = "Copy User"
            Case 7
                Keyword = "Copy Application"
            Case 8
                Keyword = "Uninstall"
            Case 9
                Keyword = "Batcher after"
            Case 10
                Keyword = "Finish"
            ' Past the Finish page: when installing, the main application is started with the
            ' runas verb, which asks Windows to run it elevated, and then this window closes.
            Case 11
                PageIndex = 999
                Try
                    If Application.IsUninstaller = 0 Then
                        Dim p As New ProcessStartInfo(Application.MainApplicationExe.FullName, "")
                        p.WorkingDirectory = Application.MainApplicationExe.Directory.FullName
                        p.Verb = "runas"
                        Process.Start(p)
                    End If
                    Close()
                    Try
                        ' DoEvents lets the close be processed before the process is ended below;
                        ' any failure in these steps is ignored.
                        System.Windows.Forms.Application.DoEvents()
                    Catch ex2 As Exception
                    End Try
                Catch ex As Exception
                End Try
                Try
                    ' Kill runs whether or not the launch or close succeeded.
                    Process.GetCurrentProcess.Kill()
                Catch Exception As Exception
                End Try
                Exit Sub
            Case Else
        End Select

        Try
            ' The old page's Finished handler is detached before the page is cancelled, so a late
            ' completion from it cannot update the progress shown for the new page.
            Dim oldPage As Install.IPage = CType(FrameMain.Content, Install.IPage)
            If oldPage IsNot Nothing Then
                RemoveHandler oldPage.Finished, AddressOf PageFinished
                oldPage.Cancel()
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then Debugger.Break()
        End Try


        ' Only a forward or repeated step shows the busy state: the running animation, the wait
        ' cursor and RectangleLock. A backward step just displays the page, matching
        ' Frame1_Navigated, which starts pages only in this case.
        If _LastIndex <= PageIndex Then
            Me.Cursor = Cursors.Wait
            Dim sb As Storyboard = CType(lblRunning.Resources("storyboardRunning"), Storyboard)
            sb.Begin()
            RectangleLock.Visibility = Windows.Visibility.Visible

            ' Stops the result icon animation left from the previous page; PageFinishedSub starts
            ' it again.
            sb = CType(imgOk.Resources("storyboardAnimateOk"), Storyboard)
            sb.Stop()
        End If

        ucTitleMenu1.txtNavigation.Text = Keyword

        ' The keyword doubles as the XAML file name, spaces included, so page 5 loads
        ' Pages/Batcher before.xaml. The new page is hooked up in Frame1_Navigated once loading
        ' finishes.
        Dim pageUri As System.Uri = New System.Uri("Pages/" & Keyword & ".xaml", UriKind.Relative)
        txtSelectedProcessTitle.Text = Keyword
        FrameMain.Source = pageUri
        ' Next is enabled only if ucProgress1 reports the current step ready, and btnEnableNext is
        ' shown exactly when Next is disabled.
        ucPrevNext1.btnNext.IsEnabled = ucProgress1.IsFullReady(PageIndex - 0)
        ucPrevNext1.btnEnableNext.Visibility = Bol2Vis(Not ucPrevNext1.btnNext.IsEnabled)
        ucPrevNext1.btnPrevious.IsEnabled = PageIndex > 0

        Application.Log("MainWindow:Frame1.Source", FrameMain.Source.ToString)
    End Sub

    ''' <summary>
    ''' False maps to Collapsed rather than Hidden, so the element also gives up its layout space.
    ''' </summary>
    Private Function Bol2Vis(ByVal value As Boolean) As Windows.Visibility
        If value = True Then
            Return Windows.Visibility.Visible
        Else
            Return Windows.Visibility.Collapsed
        End If
    End Function

    Private Sub ucPrevNext1_ExitApplication() Handles ucPrevNext1.ExitApplication
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reports whether a step is still busy. It is true while the running label is visible with
    ''' nonzero opacity, or for a minimum time after the last completion, and the Welcome page never
    ''' counts as busy. The BackgroundWorker loop polls it too.
    ''' </summary>
    Private Sub ucPrevNext1_IsProcessingRequest(ByRef value As Boolean) Handles ucPrevNext1.IsProcessingRequest
        value = lblRunning.IsVisible And lblRunning.Opacity > 0
        Dim TimeMin As Integer = 1
        'Laatste prosees moet minimaal 5 seconden laten zien..
        If _LastIndex >= ucProgress1.ItemCount - 1 Then
            TimeMin = 5
        End If
        ' If a step finished at 10:00:00.0 and this runs at 10:00:00.4, the elapsed 0.4 s is under
        ' the 1 s minimum, so the result is busy. After the last step (_LastIndex 10 with
        ' ItemCount 11) the window is 5 s.
        If Now.Subtract(_LastOkTime).TotalSeconds < TimeMin Then
            value = True
        End If
        If PageIndex = 0 Then value = False
    End Sub

    ''' <summary>
    ''' Advances to the next enabled step; the loop may stop at ItemCount (11), which NavigateFrame
    ''' treats as leaving the wizard. When uninstalling, Next from step 1 lands on 8, from 8 on 10,
    ''' and from 10 on 11.
    ''' </summary>
    Private Sub ucPrevNext1_MoveNext() Handles ucPrevNext1.MoveNext
        PageIndex += 1
        While PageIndex < ucProgress1.ItemCount AndAlso ucProgress1.GetEnable(PageIndex) = False
            PageIndex += 1
        End While
        NavigateFrame()
    End Sub

    ''' <summary>
    ''' Steps back over disabled steps; page 0 is never tested for being enabled. When uninstalling,
    ''' Previous from step 8 passes 7 down to 2 and lands on 1.
    ''' </summary>
    Private Sub ucPrevNext1_MovePrevious() Handles ucPrevNext1.MovePrevious
        PageIndex -= 1
        While PageIndex > 0 AndAlso ucProgress1.GetEnable(PageIndex) = False
            PageIndex -= 1
        End While
        NavigateFrame()
    End Sub

    ''' <summary>
    ''' The window is placed just below the bottom of the screen so it stays out of sight until
    ''' SetCenterScreen moves it into view. The navigation control stays disabled until the Welcome
    ''' page first finishes.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Dim win As New SplashScreen
        win.Show()
        imgOk.Opacity = 0
        RectangleLock.Visibility = Windows.Visibility.Hidden
        TmrStart.Interval = TimeSpan.FromMilliseconds(1800)
        Me.Top = My.Computer.Screen.Bounds.Height + 10
        ucPrevNext1.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Fills the shared Application settings in order: built-in defaults, then the key=value lines
    ''' of the chosen ini (or a newly written default file when it is missing), then fallbacks,
    ''' uninstaller detection, logging and the window title. It needs Application.IniFile, which
    ''' SearchIniFile or WindowInstallFile_ItemSelected sets first.
    ''' </summary>
    Private Sub LoadConfig()
        Application.ApplicationName = SELREREX.SystemMain.modSystem.ApplicationTitle
        Application.ApplicationDescription = SELREREX.SystemMain.modSystem.ApplicationTitle
        Application.InstallFolderName = SELREREX.SystemMain.modSystem.ApplicationTitle
        Application.UserFolderName = SELREREX.SystemMain.modSystem.DocumentPath
        Application.CreateUninstaller = 1
        Application.AutoKillApplication = 1
        Application.AutoCleanApplicationFolder = 1
        Application.AllUsersDestination = 0
        Application.CopyAttributes = 0
        Application.MustOverWrite = ""

        ' Keeps only the last path segment: C:\Docs\App\ is trimmed to C:\Docs\App and then
        ' reduced to App.
        If Application.UserFolderName.TrimEnd("\".ToCharArray).Contains("\") Then Application.UserFolderName = Application.UserFolderName.TrimEnd("\".ToCharArray).Substring(Application.UserFolderName.TrimEnd("\".ToCharArray).LastIndexOf("\") + 1)
        Application.MainApplicationExeName = ""
        ' Refresh makes Exists reflect the disk now rather than when the FileInfo was created.
        Application.IniFile.Refresh()
        If Application.IniFile.Exists = False Then
            ' The default file is not read back after writing, so the values set above stay in
            ' effect; write errors are ignored.
            Try
                Dim strIni As New StringBuilder
                strIni.AppendLine("*** INSTALLER VALUES ***")
                strIni.AppendLine("AdminEdit=0")
                strIni.AppendLine("IsUninstaller=0")
                strIni.AppendLine("CreateUninstaller=1")
                strIni.AppendLine("AutoKillApplication=1")
                strIni.AppendLine("AllUsersDestination=0")
                strIni.AppendLine("CopyAttributes=0")
                strIni.AppendLine("AutoCleanApplicationFolder=1")
                strIni.AppendLine("*** STATIC VALUES ***")
                strIni.AppendLine("ApplicationName=")
                strIni.AppendLine("ApplicationDescription=")
                strIni.AppendLine("InstallFolderName=")
                strIni.AppendLine("UserFolderName=")
                strIni.AppendLine("MainApplicationExeName=")
                strIni.AppendLine("CompanyName=Company")
                strIni.AppendLine("CompanyText=")
                strIni.AppendLine("Website=http://www.domain.com")
                strIni.AppendLine("BatcherBefore=")
                strIni.AppendLine("BatcherAfter=")
                strIni.AppendLine("*** CHANGING VALUES ***")
                strIni.AppendLine("ApplicationVersion=1.0.0.0")
                strIni.AppendLine("FileCountApplication=0")
                strIni.AppendLine("FileCountUser=0")
                strIni.AppendLine("*** REQUIREMENTS ***")
                strIni.AppendLine("MinResolution1=800,600")
                strIni.AppendLine("MinResolution2=1024,768")
                strIni.AppendLine("MinCpu1=5")
                strIni.AppendLine("MinCpu2=20")
                strIni.AppendLine("MinRam1=512")
                strIni.AppendLine("MinRam2=2048")
                strIni.AppendLine("MinFps1=5")
                strIni.AppendLine("MinFps2=15")
                strIni.AppendLine("MinHdd=250")
                strIni.AppendLine("MinPinter=1")
                My.Computer.FileSystem.WriteAllText(Application.IniFile.FullName, strIni.ToString, False, Encoding.Unicode)
            Catch ex As Exception
            End Try
        Else
            Dim strIni As String = My.Computer.FileSystem.ReadAllText(Application.IniFile.FullName, System.Text.Encoding.Unicode)
            ' Splitting on CR and LF separately leaves an empty entry inside each CRLF pair, and
            ' the IsNullOrEmpty test skips those.
            Dim aryIni() As String = strIni.Split(Environment.NewLine.ToCharArray)
            For Each Line As String In aryIni
                If String.IsNullOrEmpty(Line) = False AndAlso Line.Contains("=") Then
                    Dim r() As String = Line.Split("=".ToCharArray)
                    Dim Key As String = r(0)
                    ' The value is everything after the first '=', so a value may itself contain
                    ' '=': CompanyText=a=b gives a=b.
                    Dim Value As String = Line.Substring(Key.Length + "=".Length)
                    Select Case Key
                        ' Integer.TryParse writes 0 back when the text is not a number, so a
                        ' malformed entry replaces the default with 0. Unknown keys are ignored,
                        ' and a later duplicate key overwrites an earlier one.
                        Case "AdminEdit" : Integer.TryParse(Value, Application.AdminEdit)
                        Case "IsUninstaller" : Integer.TryParse(Value, Application.IsUninstaller)
                        Case "CreateUninstaller" : Integer.TryParse(Value, Application.CreateUninstaller)
                        Case "AutoKillApplication" : Integer.TryParse(Value, Application.AutoKillApplication)
                        Case "AllUsersDestination" : Integer.TryParse(Value, Application.AllUsersDestination)
                        Case "CopyAttributes" : Integer.TryParse(Value, Application.CopyAttributes)
                        Case "MustOverWrite" : Application.MustOverWrite = Value
                        Case "AutoCleanApplicationFolder" : Integer.TryParse(Value, Application.AutoCleanApplicationFolder)
                        Case "ApplicationName" : Application.ApplicationName = Value
                        Case "InstallFolderName" : Application.InstallFolderName = Value
                        Case "UserFolderName" : Application.UserFolderName = Value
                        Case "MainApplicationExeName" : Application.MainApplicationExeName = Value
                        Case "ApplicationVersion" : Application.ApplicationVersion = Value
                        Case "CompanyName" : Application.CompanyName = Value
                        Case "CompanyText" : Application.CompanyText = Value
                        Case "Website" : Application.Website = Value
                        Case "BatcherBefore" : Application.BatcherBefore = Value
                        Case "BatcherAfter" : Application.BatcherAfter = Value
                        Case "ApplicationDescription" : Application.ApplicationDescription = Value
                        Case "FileCountUser" : Integer.TryParse(Value, Application.FileCountUser)
                        Case "FileCountApplication" : Integer.TryParse(Value, Application.FileCountApplication)
                        ' Width and height may be separated by ',', '.' or ';'. For example,
                        ' 1024;768 becomes 1024,768 and gives a Size of 1024 by 768, while a value
                        ' with no separator leaves the setting unchanged.
                        Case "MinResolution1" : If Value.Contains(",") = False Then Value = Value.Replace(".", ",").Replace(";", ",")
                            If Value.Contains(",") Then Application.MinResolution1 = New System.Windows.Size(CDbl(Value.Split(",".ToCharArray)(0)), CDbl(Value.Split(",".ToCharArray)(1)))
                        Case "MinResolution2" : If Value.Contains(",") = False Then Value = Value.Replace(".", ",").Replace(";", ",")
                            If Value.Contains(",") Then Application.MinResolution2 = New System.Windows.Size(CDbl(Value.Split(",".ToCharArray)(0)), CDbl(Value.Split(",".ToCharArray)(1)))
                        Case "MinCpu1" : Integer.TryParse(Value, Application.MinCpu1)
                        Case "MinCpu2" : Integer.TryParse(Value, Application.MinCpu2)
                        Case "MinRam1" : Integer.TryParse(Value, Application.MinRam1)
                        Case "MinRam2" : Integer.TryParse(Value, Application.MinRam2)
                        Case "MinFps1" : Integer.TryParse(Value, Application.MinFps1)
                        Case "MinFps2" : Integer.TryParse(Value, Application.MinFps2)
                        Case "MinHdd" : Integer.TryParse(Value, Application.MinHdd)
                        Case "MinPinter" : Integer.TryParse(Value, Application.MinPinter)
                        Case Else
                    End Select
                End If
            Next
        End If
        ' Empty names from the ini fall back to the application title.
        If String.IsNullOrEmpty(Application.ApplicationName) Then Application.ApplicationName = SELREREX.SystemMain.modSystem.ApplicationTitle
        If String.IsNullOrEmpty(Application.InstallFolderName) Then Application.InstallFolderName = SELREREX.SystemMain.modSystem.ApplicationTitle
        Try
            ' An executable whose file name contains "uninstall" runs as the uninstaller whatever
            ' the ini says; the uninstall switch in ExtractCommandline can also set this.
            Dim aUri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            Dim fiInfo As New IO.FileInfo(aUri.LocalPath)
            If fiInfo.Name.ToLower.Contains("uninstall") Then Application.IsUninstaller = 1
        Catch ex As Exception
        End Try
        LogAppliactionData()
        Me.Title = Application.ApplicationName & " Setup"
        ucTitleMenu1.txtTitle.Text = Me.Title
        ucTitleMenu1.txtApplicationVersion.Text = Application.ApplicationVersion
        ucTitleMenu1.txtCompanyName.Text = Application.CompanyName
        ucTitleMenu1.txtCompanyText.Text = Application.CompanyText
        ' The install folder name goes through TrimToChars with letters, digits, '.', '-', '_',
        ' space and parentheses as the allowed characters; the title above is set before this.
        Application.InstallFolderName = SELREREX.String.modString.TrimToChars(Application.InstallFolderName, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789.-_ ()".ToCharArray)
    End Sub

    Private Sub LogAppliactionData()
        ' On Error Resume Next makes each logging line independent: a line that fails, such as
        ' ToString on a value that is Nothing, is skipped and the rest still run.
        On Error Resume Next
        If Application.LogList IsNot Nothing Then Application.Log("LogList", Application.LogList.ToString)
        Application.Log("Application.AdminEdit", Application.AdminEdit.ToString)
        Application.Log("Application.IsUninstaller", Application.IsUninstaller.ToString)
        Application.Log("Application.CreateUninstaller", Application.CreateUninstaller.ToString)
        Application.Log("Application.MustOverWrite", Application.MustOverWrite)
        Application.Log("Application.AutoKillApplication", Application.AutoKillApplication.ToString)
        Application.Log("Application.CopyAttributes", Application.CopyAttributes.ToString)
        Application.Log("Application.AllUsersDestination", Application.AllUsersDestination.ToString)
        Application.Log("Application.AutoCleanApplicationFolder", Application.AutoCleanApplicationFolder.ToString)
        If Application.MainApplicationExe IsNot Nothing Then Application.Log("Application.MainApplicationExe", Application.MainApplicationExe.ToString)
        Application.Log("Application.ApplicationName", Application.ApplicationName.ToString)
        Application.Log("Application.ApplicationDescription", Application.ApplicationDescription.ToString)
        Application.Log("Application.InstallFolderName", Application.InstallFolderName.ToString)
        Application.Log("Application.MainApplicationExeName", Application.MainApplicationExeName.ToString)
        Application.Log("Application.ApplicationVersion", Application.ApplicationVersion.ToString)
        Application.Log("Application.CompanyName", Application.CompanyName.ToString)
        Application.Log("Application.CompanyText", Application.CompanyText.ToString)
        Application.Log("Application.Website", Application.Website.ToString)
        Application.Log("Application.FileCountApplication", Application.FileCountApplication.ToString)
        Application.Log("Application.FileCountUser", Application.FileCountUser.ToString)
    End Sub

    ''' <summary>
    ''' Applies command-line switches, then enables or disables wizard steps for the chosen mode.
    ''' This relies on IsUninstaller already holding the ini and file-name result from LoadConfig.
    ''' </summary>
    Private Sub ExtractCommandline()
        Application.Log("MainWindow:ExtractCommandline", "")
        Dim d As Dictionary(Of String, String) = SELREREX.SystemMain.modSystem.GetCommandLineArgs(True, True)
        For Each k As String In d.Keys
            Application.Log("MainWindow:ExtractCommandline", "Key=" & k & ", Command=" & d(k))
            Select Case k
                ' The uninstall switch accepts 1 or true in any case; autostart and autorun accept
                ' only 1.
                Case "uninstall" : If d(k) = "1" Or d(k).ToLower = "true" Then Application.IsUninstaller = 1
                Case "autostart" : If d(k) = "1" Then _DoAutoStart = True
                Case "autorun" : If d(k) = "1" Then _DoAutoStart = True
            End Select
        Next
        ' Uninstalling leaves steps 0, 1, 8 and 10 enabled (Welcome, Computer permission,
        ' Uninstall, Finish); installing disables only step 8.
        If Application.IsUninstaller = 1 Then
            ucTitleMenu1.IsUninstall = True
            ucProgress1.SetEnable(2, False)
            ucProgress1.SetEnable(3, False)
            ucProgress1.SetEnable(4, False)
            ucProgress1.SetEnable(5, False)
            ucProgress1.SetEnable(6, False)
            ucProgress1.SetEnable(7, False)
            ucProgress1.SetEnable(9, False)
        Else
            ucProgress1.SetEnable(8, False)
        End If
    End Sub

    ''' <summary>
    ''' Runs once a page has loaded into FrameMain. It hooks the page's Finished event and stamps
    ''' its step index. On a forward step or the Welcome page it sets the progress title from the
    ''' page Title (underscores become spaces), marks steps after 0 as Processing and starts the
    ''' page. _LastIndex is updated either way, and errors are swallowed.
    ''' </summary>
    Private Sub Frame1_Navigated(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs) Handles FrameMain.Navigated
        Try
            Dim newPage As Install.IPage = CType(FrameMain.Content, Install.IPage)
            If newPage IsNot Nothing Then
                AddHandler newPage.Finished, AddressOf PageFinished
                newPage.Index = PageIndex
                If _LastIndex <= newPage.Index Or newPage.Index = 0 Then
                    Dim Title As String = CType(FrameMain.Content, System.Windows.Controls.Page).Title.Replace("_", " ")
                    ucProgress1.SetTitle(newPage.Index, Title)
                    If newPage.Index > 0 Then ucProgress1.SetState(newPage.Index, SELREREX.Enumerations.ProcessEnum.Processing)
                    newPage.Start()
                End If
                _LastIndex = newPage.Index
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PageFinished(ByVal sender As Object, ByVal Successfully As SELREREX.Enumerations.ProcessEnum)
        ' Finished may be raised off the UI thread, so the handling is queued on the application
        ' dispatcher.
        System.Windows.Application.Current.Dispatcher.BeginInvoke(AsyncFinished, sender, Successfully)
    End Sub
    ''' <summary>
    ''' Records the step result in ucProgress1 and clears the busy state that NavigateFrame set up.
    ''' </summary>
    Private Sub PageFinishedSub(ByVal sender As Object, ByVal Successfully As SELREREX.Enumerations.ProcessEnum)
        Try
            Dim p As Install.IPage = CType(sender, Install.IPage)
            If p IsNot Nothing Then
            Else
            End If
            ucProgress1.SetState(p.Index, Successfully)
            ' Each completion of the Welcome page enables navigation, and the autostart switch
            ' ticks the auto-install box the first time only.
            If PageIndex = 0 Then
                ucPrevNext1.IsEnabled = True
                If _DoAutoStart = True Then
                    _DoAutoStart = False
                    ucPrevNext1.chkAutoInstall.IsChecked = True
                End If
            End If
            Me.Cursor = Nothing
            Select Case Successfully
                Case SELREREX.Enumerations.ProcessEnum.Successfully
                    imgOk.Source = New BitmapImage(New Uri("images/State/Ok.png", UriKind.Relative))
                Case SELREREX.Enumerations.ProcessEnum.Failed
                    imgOk.Source = New BitmapImage(New Uri("images/State/False.png", UriKind.Relative))
                    ' A failed step also opens Expander1.
                    Expander1.IsExpanded = True
                Case Else
                    imgOk.Source = New BitmapImage(New Uri("images/State/Warning2.png", UriKind.Relative))
            End Select
            ' Next depends on whether the following step is ready, unlike NavigateFrame, which
            ' checks the current step.
            ucPrevNext1.btnNext.IsEnabled = ucProgress1.IsFullReady(PageIndex - 0 + 1)
            ucPrevNext1.btnEnableNext.Visibility = Bol2Vis(Not ucPrevNext1.btnNext.IsEnabled)
            Dim sb As Storyboard = CType(lblRunning.Resources("storyboardRunning"), Storyboard)
            sb.Stop()
            ' Start of the minimum busy window used by ucPrevNext1_IsProcessingRequest.
            _LastOkTime = Now
            lblRunning.Opacity = 0
            RectangleLock.Visibility = Windows.Visibility.Hidden

            sb = CType(imgOk.Resources("storyboardAnimateOk"), Storyboard)
            sb.Begin()

        Catch ex As Exception
            MessageBox.Show("#Exception in MainWindow:PageFinisedSub" & vbNewLine & ex.Message)
        End Try
    End Sub


    Private Sub TimerIsProcessing_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles TimerIsProcessing.DoWork
        ' A pure delay; the check itself runs in RunWorkerCompleted on the UI thread.
        Thread.Sleep(2000)
    End Sub

    ''' <summary>
    ''' Runs after each two-second sleep. It shows the indeterminate bar while busy, hides it
    ''' otherwise and restarts the worker at once, so the check repeats for the life of the window.
    ''' </summary>
    Private Sub TimerIsProcessing_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles TimerIsProcessing.RunWorkerCompleted
        Dim B As Boolean
        ucPrevNext1_IsProcessingRequest(B)
        If B Then
            ProgressbarIsProcessing.IsIndeterminate = True
            ProgressbarIsProcessing.Opacity = 1
        Else
            ProgressbarIsProcessing.IsIndeterminate = False
            ProgressbarIsProcessing.Opacity = 0
        End If
        TimerIsProcessing.RunWorkerAsync()
    End Sub

    Private Sub FrameAlways_Navigated(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) Handles FrameAlways.Navigated
        ' FrameAlways is given the Welcome page once, in Startup, and starts it as soon as it
        ' arrives; it has no Finished handler attached.
        Dim dynamicPage As Install.IPage = CType(FrameAlways.Content, Install.IPage)
        dynamicPage.Start()
    End Sub

    ''' <summary>
    ''' A tick in state 0 launches SearchIniFile on a low-priority background thread, and ticks in
    ''' state 1 do nothing. The first tick in state 2 stops the timer and runs Startup, so Startup
    ''' runs once.
    ''' </summary>
    Private Sub TmrStart_Tick(sender As System.Object, e As System.EventArgs) Handles TmrStart.Tick
        If _LoadingIniDirectory = 0 Then
            Me.Cursor = Cursors.Wait
            _LoadingIniDirectory = 1
            Dim ts As ThreadStart = AddressOf SearchIniFile
            Dim th As New Thread(ts)
            th.Name = "thSearchIni"
            th.IsBackground = True
            th.Priority = System.Threading.ThreadPriority.BelowNormal
            th.Start()
        End If
        If _LoadingIniDirectory = 2 Then
            TmrStart.Stop()
            Startup()
            Me.Cursor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Chooses the install.ini: AppPath\install.ini if present, otherwise every install.ini
    ''' directly inside any folder named install anywhere below AppPath. With none found, the
    ''' missing AppPath\install.ini is used, so LoadConfig will write it. With several,
    ''' WindowInstallFile offers the choice on the UI thread, and state 2 is set only when the user
    ''' picks one.
    ''' </summary>
    Private Sub SearchIniFile()
        Dim aryInstall As New List(Of System.IO.FileInfo)
        Dim fiBase As New IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "install.ini")
        If fiBase.Exists = False Then
            Dim ar As New List(Of String)
            AddDirectories(SELREREX.SystemMain.modSystem.AppPath, ar)
            For Each p As String In ar
                ' The folder name must match exactly: ...\Setup\Install qualifies, while
                ' ...\Installer does not.
                If p.ToLower.EndsWith("\install") Then
                    Dim arF As New List(Of String)
                    Try
                        arF.AddRange(My.Computer.FileSystem.GetFiles(p, FileIO.SearchOption.SearchTopLevelOnly))
                    Catch ex As Exception
                    End Try
                    For Each f As String In arF
                        If f.ToLower.EndsWith("\install.ini") Then
                            aryInstall.Add(New IO.FileInfo(f))
                        End If
                    Next
                End If
            Next
        Else
            aryInstall.Add(fiBase)
        End If
        If aryInstall.Count = 0 Then aryInstall.Add(New IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "install.ini"))
        If aryInstall.Count > 1 Then
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     If WindowInstallFile Is Nothing Then WindowInstallFile = New WindowInstallFile
                                                     WindowInstallFile.Show()
                                                     WindowInstallFile.SetItems(aryInstall)
                                                 End Sub))
        Else
            Application.IniFile = aryInstall(0)
            Application.Log("ApplicationIniFile", aryInstall(0).FullName)
            _LoadingIniDirectory = 2
        End If
    End Sub

    ''' <summary>
    ''' Depth-first: each folder is added before its subfolders, and a folder that cannot be listed
    ''' returns silently, skipping that whole branch.
    ''' </summary>
    Private Sub AddDirectories(ByVal path As String, ByVal list As List(Of String))
        Dim subDirs() As String
        Try
            subDirs = IO.Directory.GetDirectories(path)
        Catch ex As Exception
            Return
        End Try
        For Each d As String In subDirs
            list.Add(d)
            AddDirectories(d, list)
        Next
    End Sub

    ''' <summary>
    ''' Completes the search started in TmrStart_Tick; the next timer tick then runs Startup.
    ''' </summary>
    Private Sub WindowInstallFile_ItemSelected(sender As Object, fi As System.IO.FileInfo) Handles WindowInstallFile.ItemSelected
        Application.IniFile = fi
        Application.Log("ApplicationIniFile", fi.FullName)
        _LoadingIniDirectory = 2
    End Sub

    ''' <summary>
    ''' Runs on a background thread: it waits 200 ms, then queues the move at ApplicationIdle
    ''' priority so ActualWidth and ActualHeight describe the laid-out window. The window is centred
    ''' horizontally and placed at one third vertically, after subtracting the space outside the
    ''' work area. A 1920x1080 screen with a 40-pixel taskbar and an 800x600 window gives Left
    ''' (1920-800-0)/2 = 560 and Top (1080-600-40)/3 ≈ 146.7.
    ''' </summary>
    Private Sub SetCenterScreen()
        Thread.Sleep(200)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 Dim t As Double = SystemParameters.VirtualScreenWidth - SystemParameters.WorkArea.Width
                                                 Dim l As Double = SystemParameters.VirtualScreenHeight - SystemParameters.WorkArea.Height
                                                 Me.Left = ((SystemParameters.VirtualScreenWidth - Me.ActualWidth) - t) / 2
                                                 Me.Top = ((SystemParameters.VirtualScreenHeight - Me.ActualHeight) - l) / 3
                                             End Sub), DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' Runs once, from TmrStart_Tick, after the ini is chosen. LoadConfig comes first so
    ''' IsUninstaller is settled before ExtractCommandline enables steps, and ItemCount is set
    ''' before NavigateFrame, whose clamp depends on it.
    ''' </summary>
    Private Sub Startup()
        LoadConfig()
        Me.Cursor = Cursors.AppStarting
        Application.Log("MainWindow:Window_Loaded", "")
        ucProgress1.ItemCount = 11
        ExtractCommandline()
        NavigateFrame()
        FrameAlways.Navigate(New System.Uri("Pages/Welcome.xaml", UriKind.Relative))
        ' Created here on the UI thread, so its completion handler also runs on the UI thread and
        ' can touch the controls.
        TimerIsProcessing = New BackgroundWorker
        TimerIsProcessing.RunWorkerAsync()

        Dim ts As ThreadStart = AddressOf SetCenterScreen
        Dim th As New Thread(ts)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Sub Rectangle_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ucSystemInfo1.Visibility = Windows.Visibility.Visible
    End Sub
End Class
