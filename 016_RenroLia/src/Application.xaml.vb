' Keeps the installer's settings in shared fields and keeps a shared in-memory log that other code
' fills through Log and reads back through GetLog. The log is written to disk in two cases. An
' unhandled UI-thread exception copies the log to the clipboard, shows a message box and writes
' Error.log under the application path. Normal exit writes Install.log or Uninstall.log twice,
' once beside the main application executable and once under the application path.
Imports System.Windows
Imports System.IO


Partial Public Class Application

    Public Shared MustOverWrite As String = ""
    ''' <summary>
    ''' Stays Nothing until the first Log call, so GetLog must not run before something has been
    ''' logged.
    ''' </summary>
    Public Shared LogList As List(Of String)

    Public Shared AdminEdit As Integer
    Public Shared IsUninstaller As Integer
    Public Shared CreateUninstaller As Integer
    Public Shared AutoKillApplication As Integer
    Public Shared AllUsersDestination As Integer
    Public Shared CopyAttributes As Integer
    Public Shared AutoCleanApplicationFolder As Integer
    Public Shared MainApplicationExe As IO.FileInfo
    Public Shared ApplicationName As String
    Public Shared ApplicationDescription As String
    Public Shared InstallFolderName As String
    Public Shared UserFolderName As String
    Public Shared MainApplicationExeName As String
    Public Shared ApplicationVersion As String
    Public Shared CompanyName As String
    Public Shared CompanyText As String
    Public Shared Website As String
    Public Shared FileCountApplication As Integer
    Public Shared FileCountUser As Integer
    Public Shared MinResolution1 As Size
    Public Shared MinResolution2 As Size
    Public Shared MinCpu1 As Integer
    Public Shared MinCpu2 As Integer
    Public Shared MinRam1 As Integer
    Public Shared MinRam2 As Integer
    Public Shared MinFps1 As Integer
    Public Shared MinFps2 As Integer
    Public Shared MinHdd As Integer
    Public Shared MinPinter As Integer
    Public Shared BatcherBefore As String
    Public Shared BatcherAfter As String
    Public Shared IniFile As IO.FileInfo

    ''' <summary>
    ''' The first call creates the list and calls itself to add a header line. That header is stored
    ''' as "*** Installer log file ***: " because of the separator added below.
    ''' </summary>
    Public Shared Sub Log(ByVal Key As String, ByVal ActionValue As String)
        If LogList Is Nothing Then
            LogList = New List(Of String)()
            Log("*** Installer log file ***", "")
        End If
        ' Every entry is stored as "Key: Value". For example, Log("Copy", "a.dll") adds "Copy:
        ' a.dll".
        LogList.Add(Key & ": " & ActionValue)
    End Sub

    Private Sub Application_DispatcherUnhandledException(ByVal sender As System.Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' These two entries are logged first, which also makes sure LogList exists before the loop
        ' below reads it.
        Application.Log("Application_DispatcherUnhandledException", "Message:" & e.Exception.Message)
        Application.Log("Application_DispatcherUnhandledException", "Source:" & e.Exception.Source)
        ' Clearing before SetText means the clipboard holds only the log, with one line per entry.
        Clipboard.Clear()
        Dim strSource = New System.Text.StringBuilder
        For Each strTmp In Application.LogList
            strSource.AppendLine(strTmp)
        Next
        Clipboard.SetText(strSource.ToString)
        If Not e Is Nothing AndAlso Not e.Exception Is Nothing Then
            MessageBox.Show("Fatal Error in installer. Log file is set to your clipboard!" & vbNewLine & "please send this error to your distributor by email with your fully name and all application versions you have!" & vbNewLine & vbNewLine & e.Exception.Message)
        Else
            MessageBox.Show("Fatal Error in installer. Log file is set to your clipboard!" & vbNewLine & "please send this error to your distributor by email with your fully name and all application versions you have!!")
        End If
        ' Failing to write the file is ignored, so the handler still returns after the message
        ' box.
        Try
            Dim Fi As New FileInfo(SELREREX.SystemMain.modSystem.AppPath & "Error.log")
            My.Computer.FileSystem.WriteAllText(Fi.FullName, strSource.ToString, False, System.Text.Encoding.Unicode)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
        Dim lFileName = "Install.log"
        ' Only the value 1 selects the uninstall name; any other value keeps Install.log.
        If IsUninstaller = 1 Then lFileName = "Uninstall.log"
        ' Each write has its own Try, so a missing MainApplicationExe or an unwritable folder
        ' skips only that copy. The copy under the application path is still attempted.
        Try
            Dim Fi As New FileInfo(IO.Path.Combine(MainApplicationExe.Directory.FullName, lFileName))
            ' Passing False overwrites any log from an earlier run instead of appending to it.
            My.Computer.FileSystem.WriteAllText(Fi.FullName, GetLog, False, System.Text.Encoding.Unicode)
        Catch ex As Exception

        End Try
        Try
            Dim Fi As New FileInfo(SELREREX.SystemMain.modSystem.AppPath & lFileName)
            My.Computer.FileSystem.WriteAllText(Fi.FullName, GetLog, False, System.Text.Encoding.Unicode)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function GetLog() As String
        Dim strSource = New System.Text.StringBuilder
        For Each strTmp In Application.LogList
            strSource.AppendLine(strTmp)
        Next
        Return strSource.ToString
    End Function

End Class
