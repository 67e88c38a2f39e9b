' Holds application-wide shared state for the main window and the pages: the navigation service,
' log, message box, licence object, title text, autoload path and two backup file locations.
' RecoverFile and LastFile build their default path under DocumentPath's db folder on first read
' and create that folder, and a setter can replace the path. Unhandled dispatcher exceptions are
' composed into a report that is shown and copied to the clipboard. A normal exit is recorded in
' the settings.
Imports System.Windows
Imports System.Threading
Imports System.Text
Imports System.Security.Principal


Class TBHApplication
    Public Shared fMessageBox As New frmMessageBox
    Public Shared cLicense As New clsLicenserOnline
    Public Shared Log As New clsLog
    Public Shared NavigationService As Navigation.NavigationService
    Public Shared NavigationObjectContainer As New Dictionary(Of String, Object)
    Public Shared AllowFindBlockingProcess As Boolean = True
    Public Shared Title As String
    Public Shared CheckAutoStartFiles As Boolean
    ''' <summary>
    ''' The backing field is public, so code that reads _RecoverFile directly bypasses the lazy
    ''' default.
    ''' </summary>
    Public Shared _RecoverFile As IO.FileInfo
    Public Shared Property RecoverFile As IO.FileInfo
        Get
            ' On the first read, or after Nothing is assigned, this yields DocumentPath &
            ' "db\Recover.bak" and makes sure the db directory exists.
            If _RecoverFile Is Nothing Then
                _RecoverFile = New IO.FileInfo(SELREREX.SystemMain.DocumentPath & "db\Recover.bak")
                SELREREX.FileSystem.CreateDirectories(_RecoverFile.Directory)
            End If
            Return _RecoverFile
        End Get
        Set(ByVal value As IO.FileInfo)
            _RecoverFile = value
        End Set
    End Property
    Public Shared _LastFile As IO.FileInfo
    Public Shared Property LastFile As IO.FileInfo
        Get
            ' Same lazy default as RecoverFile, using db\Last.bak.
            If _LastFile Is Nothing Then
                _LastFile = New IO.FileInfo(SELREREX.SystemMain.DocumentPath & "db\Last.bak")
                SELREREX.FileSystem.CreateDirectories(_LastFile.Directory)
            End If
            Return _LastFile
        End Get
        Set(ByVal value As IO.FileInfo)
            _LastFile = value
        End Set
    End Property
    ''' <summary>
    ''' An empty string means there is no file to load; MainWindow's ExtractArguments sets it from
    ''' the command line.
    ''' </summary>
    Public Shared AutoLoadFile As String = ""


    Private Sub Application_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
    End Sub

    Private Sub Application_Deactivated(ByVal sender As Object,
                                        ByVal e As EventArgs) Handles Me.Deactivated

    End Sub

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object,
            ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException

        ' The report holds a header with the title and version, the exception message, the inner
        ' message if there is one, and then both stack traces.
        Dim mMessage As New StringBuilder
        mMessage.AppendLine("Application_DispatcherUnhandledException on " & SELREREX.SystemMain.ApplicationTitle & ", " & SELREREX.SystemMain.ApplicationVersion)
        If e.Exception IsNot Nothing Then
            mMessage.AppendLine(e.Exception.Message)
        End If
        If e.Exception.InnerException IsNot Nothing Then
            mMessage.AppendLine(e.Exception.InnerException.Message)
        End If
        mMessage.AppendLine("Stack: ")
        mMessage.AppendLine(e.Exception.StackTrace)
        If e.Exception.InnerException IsNot Nothing Then
            mMessage.AppendLine(e.Exception.InnerException.StackTrace)
        End If

        ' The same text is shown in the message box and then placed on the clipboard.
        fMessageBox.ShowMessage(mMessage.ToString)

        System.Threading.Thread.Sleep(1000)
        ' Clipboard access needs the STA UI thread, and this handler runs on it.
        Clipboard.Clear()
        Clipboard.SetText(mMessage.ToString)

    End Sub

    Private Sub Application_Exit(ByVal sender As Object,
                                 ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
        ' The flag is set only here, on a normal exit, and saved at once so it persists.
        MySettings.Default.ApplicationClosedSuccessfully = True
        My.Settings.Save()

    End Sub

    Private Sub Application_Startup(ByVal sender As Object,
                                         ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup


    End Sub

End Class
