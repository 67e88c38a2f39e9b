' Logs any exception that reaches the WPF dispatcher, plus, once Startup has run, any unhandled
' exception in the AppDomain, each into its own log file. The two-argument AppendException builds
' the text by adding the exception and each of its inner exceptions, in turn, to one string. The
' one-argument overload writes that text as Unicode under "log\" in the application path. Any
' error while logging is swallowed.
Imports System.Windows
Imports System.Windows.Threading
Imports System.IO
Imports TB.SystemMain.modSystem
Imports TB.FileSystem.modFileSystem

Namespace OUTPUT___MainGUI
Partial Public Class App
    Inherits Application

    Private Sub App_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Ausnahme verarbeitet.
        ' Protokollierung oder die Verarbeitung der Ausnahme.
        AppendException(e.Exception)
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
    End Sub

    Private Sub AppDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        AppendException(e.ExceptionObject)
    End Sub

    Private Sub AppendException(ex As Object)
        Try
            Dim t As String = ""
            AppendException(ex, t)
            ' Now.Ticks in the file name gives each logged exception its own file instead of
            ' appending to one shared log.
            Dim f As New FileInfo(AppPath() & "log\OUTPUT - MainGUI -" & Now.Ticks.ToString & ".log")
            CreateDirectories(f.Directory)
            My.Computer.FileSystem.WriteAllText(f.FullName, t, True, Text.Encoding.Unicode)
        Catch ex2 As Exception

        End Try
    End Sub

    Private Sub AppendException(Ex As Object, ByRef W As String)
        Try
            If Not Ex Is Nothing Then
                W = W & Ex.ToString
                ' ExceptionObject from the AppDomain may be a non-Exception object; such an object
                ' is written with ToString, but no inner chain is followed.
                If TypeOf (Ex) Is Exception Then
                    AppendException(DirectCast(Ex, Exception).InnerException, W)
                End If
            End If
        Catch ex2 As Exception

        End Try
    End Sub

End Class
End Namespace
