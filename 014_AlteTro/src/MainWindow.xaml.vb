' Sets up the main window: it reads command-line arguments, shows the welcome page and keeps the
' window title in sync with shared state. The constructor starts ExtractArguments on a background
' thread. That method fills TBHApplication.AutoLoadFile and can hide the window, and it sends all
' UI changes through the Dispatcher. On Loaded, the window hands its frame's NavigationService to
' TBHApplication, queues navigation to the welcome page and starts BwTitle. BwTitle waits, updates
' Title from TBHApplication.Title, then restarts itself.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Threading



Partial Public Class MainWindow

    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' Drives a repeating title refresh: DoWork waits, and RunWorkerCompleted updates the title and
    ''' starts the worker again.
    ''' </summary>
    Private WithEvents BwTitle As New BackgroundWorker

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs)

        ' With YesNo only Yes or No can return, so answering No keeps the window open.
        If MessageBox.Show("Exit SELREREX-Hyperterminal", "Exit", MessageBoxButton.YesNo) = MessageBoxResult.No Then Exit Sub
        Me.Close()

    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Pages navigate through this shared reference, so it is assigned before the welcome
        ' navigation below is queued.
        TBHApplication.NavigationService = Frame1.NavigationService

        txtVersion.Content = "V" & My.Application.Info.Version.ToString

        ' RunWorkerAsync throws if the worker is already running, so IsBusy is checked first.
        If Not BwTitle.IsBusy Then
            BwTitle.RunWorkerAsync()
        End If

        ' The thread only queues work with Dispatcher.BeginInvoke, so the navigation runs on the
        ' UI thread after this Loaded handler returns.
        Dim tStart As New ThreadStart(AddressOf ThNavWelcome)
        Dim th As New Thread(tStart)
        th.IsBackground = True
        th.Name = "ThNavWelcome"

        th.Start()

        TBHApplication.Log.Text = "Ready"

    End Sub

    Private Sub ThNavWelcome()

        ' Navigation must run on the UI thread that owns the frame; checkautoload=1 is passed to
        ' the welcome page in its query string.
        Dispatcher.BeginInvoke(Sub()
                                   TBHApplication.NavigationService.Navigate(SELREREX.Web.WPF.GetNavigationUri("Pages/PageWelcome.xaml?checkautoload=1"))
                               End Sub)

    End Sub

    Private Sub ExtractArguments()
        Dim argz = SELREREX.SystemMain.GetCommandLineArgs(True, True)

        For Each At In argz.Keys
            ' A key is either a .trm path itself or "file", whose value is the path. For example,
            ' file=a.trm becomes AppPath & "a.trm", while key C:\x\b.trm is kept as it is because
            ' it contains a colon.
            If At.Contains(".trm") Or At = "file" Then
                If At = "file" Then At = argz(At)
                If Not At.Contains(":") Then
                    At = SELREREX.SystemMain.AppPath & At
                End If
                TBHApplication.AutoLoadFile = At
                ' This method runs on a worker thread, so the label and tooltip are set through
                ' the Dispatcher.
                Dispatcher.BeginInvoke(Sub()
                                           txtFileNameLoaded.Content = New IO.FileInfo(TBHApplication.AutoLoadFile).Name
                                           ToolTipService.SetToolTip(txtFileNameLoaded, TBHApplication.AutoLoadFile)
                                       End Sub)

            End If

            ' Only hidden=1 removes the window from the taskbar and hides it.
            If At = "hidden" Then
                If argz(At) = "1" Then
                    Dispatcher.BeginInvoke(Sub()
                                               Me.ShowInTaskbar = False

                                               Me.Hide()
                                           End Sub)


                End If
            End If
        Next

    End Sub



    Private Sub txtWebsite_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles txtWebsite.MouseLeftButtonDown
        ' Any failure to start the browser is swallowed, so the click never raises an error.
        Try
            Process.Start("http://www.company.example/")

        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Argument parsing starts after InitializeComponent, so the named controls exist when its
        ' dispatcher callbacks run.
        Dim argz As New ThreadStart(AddressOf ExtractArguments)
        Dim th As New Thread(argz)
        th.IsBackground = True
        th.Start()

        ' txtLog binds to the shared log object, so later Log.Text assignments such as "Ready"
        ' appear in it.
        txtLog.DataContext = TBHApplication.Log
        TBHApplication.Log.Text = "Starting..."

    End Sub


    Private Sub BwTitle_DoWork(sender As Object, e As DoWorkEventArgs) Handles BwTitle.DoWork

        ' This sleep sets the three-second refresh interval, and it runs off the UI thread.
        System.Threading.Thread.Sleep(3000)

    End Sub

    Private Sub BwTitle_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BwTitle.RunWorkerCompleted
        Dim newTitle As String
        ' For example, Title "Doc1" gives "Doc1 - " plus the product name, and an empty Title
        ' gives the product name alone.
        If Not String.IsNullOrEmpty(TBHApplication.Title) Then
            newTitle = TBHApplication.Title & " - " & My.Application.Info.ProductName
        Else
            newTitle = My.Application.Info.ProductName
        End If

        ' Comparing first avoids reassigning an unchanged title on every cycle.
        If Not Title = newTitle Then
            Title = newTitle
        End If

        ' Restarting here keeps the refresh loop running for the window's lifetime.
        If Not BwTitle.IsBusy Then BwTitle.RunWorkerAsync()

    End Sub

End Class
