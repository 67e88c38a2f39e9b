''' <summary>
''' Interaction logic for Application.xaml
''' </summary>
Partial Public Class Application

    ''' <summary>
    ''' Raises an event when application enters a critical error situation. This event can be marked handled so the app can continue its execution possible without harming the data.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Try
            Dim sb As New System.Text.StringBuilder

            ' The tick count names the file, so each crash gets its own log under the error
            ' folder.
            Dim f As New System.IO.FileInfo(TB.SystemMain.DocumentPath & "error\" & Date.Now.Ticks.ToString & ".log")
            TB.FileSystem.CreateDirectories(f.Directory)

            sb.AppendLine("Unhandled exception, log file will be stored at: ")
            sb.AppendLine(f.FullName)
            sb.AppendLine()

            ' Appends the exception and, recursively, its whole inner-exception chain.
            AddException(sb, e.Exception)
            ' Append is False, so a file with the same name would be overwritten; the text is
            ' written as UTF-16.
            My.Computer.FileSystem.WriteAllText(f.FullName, sb.ToString, False, System.Text.Encoding.Unicode)

            Dim text As String = sb.ToString
            ' Only text over 500 characters is cut, to its first 197 plus "...", so 600 characters
            ' become 200; the log path at the start stays visible.
            If text.Length > 500 Then text = text.Substring(0, 197) & "..."

            System.Windows.MessageBox.Show(text)

        Catch ex As Exception

        End Try
    End Sub

    'Add Exception stack in StringBuilder
    Private Sub AddException(ByRef sb As System.Text.StringBuilder, ex As Exception)
        ' A Nothing exception adds nothing, which also ends the recursion below.
        If ex IsNot Nothing Then
            sb.AppendLine(ex.Message)

            If Not String.IsNullOrEmpty(ex.StackTrace) Then
                sb.AppendLine()
                sb.AppendLine("Stack: " & ex.StackTrace)
                sb.AppendLine()
            End If
            sb.AppendLine("#######################")
            ' A hash separator line follows each exception's message and stack before its inner
            ' exception is added.
            AddException(sb, ex.InnerException)
        End If
    End Sub

    Private Sub Application_Exit(sender As Object, e As System.Windows.ExitEventArgs) Handles Me.[Exit]

    End Sub

    Private Sub Application_SessionEnding(sender As Object, e As System.Windows.SessionEndingCancelEventArgs) Handles Me.SessionEnding

    End Sub

    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup

    End Sub

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' Builds a new AssemblyInfo on each access, read from the executing assembly.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

End Class
