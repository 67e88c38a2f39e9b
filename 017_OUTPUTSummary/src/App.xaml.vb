' Writes every unhandled exception that reaches the dispatcher or AppDomain handlers to a log file
' in the application's log folder, with a new file name for each call. The text is built
' recursively: each exception adds its type name, message and stack trace, then its inner
' exception chain is appended below it. Errors raised while logging are caught and dropped, so
' logging never adds an exception of its own.
Imports OUTPUT___Summary.TB.SystemMain
Imports OUTPUT___Summary.TB.FileSystem
Imports System.IO
Imports System.Windows

Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    Private Sub App_DispatcherUnhandledException(sender As Object, e As Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        AppendException(e.Exception)
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' The dispatcher handler only sees exceptions on the UI thread; this AppDomain handler
        ' also receives exceptions raised on other threads.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
    End Sub

    Private Sub AppDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        AppendException(e.ExceptionObject)
    End Sub

    Private Sub AppendException(ex As Object)
        Try
            Dim _sW As String = ""
            AppendException(ex, _sW)
            ' The tick count in the name keeps successive logs in separate files.
            Dim _fi As New FileInfo(AppPath() & "log\OUTPUT - Summary -" & DateTime.Now.Ticks.ToString & ".log")
            CreateDirectories(_fi.Directory)
            My.Computer.FileSystem.WriteAllText(_fi.FullName, _sW, True, System.Text.Encoding.Unicode)
        Catch exc As Exception
            Exit Sub
        End Try

    End Sub

    Private Sub AppendException(Ex As Object, ByRef W As String)
        Try
            If Ex Is Nothing Then Exit Sub
            If TypeOf Ex Is Exception Then
                Dim _e As Exception = DirectCast(Ex, Exception)
                W &= _e.GetType.FullName & ": " & _e.Message & Environment.NewLine & _e.StackTrace & Environment.NewLine
            Else
                ' AppDomain exceptions arrive as Object and need not derive from Exception, so
                ' such values are logged with ToString and have no inner chain.
                W &= Ex.ToString & Environment.NewLine
            End If
            If TypeOf Ex Is Exception Then
                AppendException(DirectCast(Ex, Exception).InnerException,
                                           W)
            End If
        Catch exc As Exception
            Exit Sub
        End Try

    End Sub


End Class
