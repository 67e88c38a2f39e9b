' One second after loading, tests whether the process can write into Program Files. On success the
' window is shown in front; otherwise the program relaunches itself with the "runas" verb and this
' instance closes its main window.
Imports System.Windows.Threading
Imports F_SCANT_Config.TB.SystemMain

Class MainWindow
    Private WithEvents TmrTest As New DispatcherTimer
    Private WithEvents TmrClose As New DispatcherTimer
    Public Shared NavigationService As System.Windows.Navigation.NavigationService

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        NavigationService = Frame1.NavigationService
        AdminTest()
    End Sub

    Private Sub AdminTest()
        TmrTest.Interval = TimeSpan.FromMilliseconds(1000)
        TmrTest.Start()
    End Sub
    
    Private Function AdminTestNow() As Boolean
        AdminTestNow = True
        Try
            ' Writing and then deleting a file here serves as the elevation test, and any failure
            ' goes to the Catch.
            Dim TestInfo As New IO.FileInfo(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Test.tmp"))
            My.Computer.FileSystem.WriteAllText(TestInfo.FullName, "Dummy", False)
            TestInfo.Delete()
            ' Toggling Topmost around Show brings the window forward without keeping it pinned
            ' above others.
            Me.Topmost = True
            Me.Show()
            Me.Topmost = False
        Catch ex As Exception
            Dim Args As String = ""
            Dim AppInfo As New IO.FileInfo(modSystem.ExecutingApplicationPath)
            Dim PrInfo As New ProcessStartInfo(AppInfo.FullName, Args)
            PrInfo.WorkingDirectory = AppInfo.Directory.FullName
            PrInfo.Verb = "runas"
            Try
                ' A Win32Exception, such as a declined elevation prompt, is ignored; False is
                ' still returned, so this instance closes.
                Dim P As Process = Process.Start(PrInfo)
            Catch exStart As System.ComponentModel.Win32Exception
            End Try

            Return False
        End Try
    End Function

    Private Sub TmrTest_Tick(sender As Object, e As EventArgs) Handles TmrTest.Tick
        TmrTest.Stop()
        ' AndAlso skips the test entirely in debug builds.
        If modSystem.IsDebug = False AndAlso AdminTestNow() = False Then
            TmrClose.Start()
        End If
    End Sub

    Private Sub TmrClose_Tick(sender As Object, e As EventArgs) Handles TmrClose.Tick
        TmrClose.Stop()
        Process.GetCurrentProcess.CloseMainWindow()
    End Sub
End Class
