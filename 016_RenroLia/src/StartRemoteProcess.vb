' Launches a client executable found under the application folder with an elevation request, then
' closes any older copies of it, all on a background thread so the UI stays responsive. The
' calling element is disabled for the whole run and re-enabled through its dispatcher at the end.
' It is hidden only when no executable could be found.
Imports System.Windows
Imports System.Threading
Imports System.IO

Public Class StartRemoteProcess

    Public Shared Sub StartOnlineRemoteService(ByVal El As FrameworkElement)
        El.IsEnabled = False
        ' The element reaches the worker as the thread argument, and as a background thread the
        ' worker does not keep the process alive on exit.
        Dim ThStart = New System.Threading.ParameterizedThreadStart(AddressOf StartOnlineRemoteServiceAsync)
        Dim Th = New Thread(ThStart)
        Th.IsBackground = True
        Th.Start(El)
    End Sub

    Public Shared Sub StartOnlineRemoteServiceAsync(ByVal obj As Object)

        Dim Element As FrameworkElement = obj
        Dim AllOK = True
        Thread.Sleep(500)

        Try

            ' Searches every subfolder and takes the first match; with no match the index throws,
            ' and the outer handler reports the missing application.
            Dim fileName As String = My.Computer.FileSystem.GetFiles(TB.SystemMain.modSystem.AppPath(), FileIO.SearchOption.SearchAllSubDirectories, {"TBRD_Client.exe"})(0)

            Dim FiService As New FileInfo(fileName)
            Dim para As String = ""
            Dim startInfo As ProcessStartInfo = New ProcessStartInfo(FiService.FullName, para)
            startInfo.WorkingDirectory = FiService.Directory.FullName
            ' "runas" asks the shell to start the program elevated; a refused or failed start
            ' lands in the inner handler, which shows the message but leaves the element visible.
            startInfo.Verb = "runas"

            Try
                Dim prcStart As Process = Process.Start(startInfo)

                Try

                    ' Kills every other process with the same executable name, so only the new
                    ' client remains. Processes that cannot be killed are skipped.
                    For Each prc As Process In Process.GetProcesses
                        Try
                            If prc.ProcessName = Path.GetFileNameWithoutExtension(FiService.FullName) And prc.Id <> prcStart.Id Then prc.Kill()
                        Catch ex As Exception
                        Finally
                            prc.Dispose()
                        End Try
                    Next

                Catch ex As Exception
                End Try
                If prcStart IsNot Nothing Then prcStart.Dispose()

                Element.Dispatcher.BeginInvoke(Sub()
                                                   Application.Current.MainWindow.Cursor = System.Windows.Input.Cursors.Wait
                                               End Sub)
                ' The wait cursor stays for six seconds while this worker sleeps, giving the
                ' client time to come up, and is then cleared.
                System.Threading.Thread.Sleep(6000)
                Element.Dispatcher.BeginInvoke(Sub()
                                                   Application.Current.MainWindow.Cursor = Nothing
                                               End Sub)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Catch
            MessageBox.Show("No 'online service support' application found on this directory!")
            AllOK = False
        End Try

        Element.Dispatcher.BeginInvoke(Sub()
                                           If AllOK = False Then
                                               Element.Visibility = Visibility.Collapsed
                                           End If
                                           Element.IsEnabled = True
                                       End Sub)

    End Sub

End Class
