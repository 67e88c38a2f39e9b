Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
''' <summary>
''' starts diffrent processies at diffrent places that needs to be called in synchronity.
''' </summary>
Public Class StartRemoteProcess
    ''' <summary>
    ''' start online remote service
    ''' </summary>
    ''' <param name="El">the element that needs to be disabled</param>
    ''' <remarks></remarks>
    Public Shared Sub StartOnlineRemoteService(El As FrameworkElement)
        ' The element is disabled on the calling thread before the worker starts. It is re-enabled
        ' through its dispatcher at the end, whatever the outcome.
        El.IsEnabled = False
        Dim StartProcess As System.Threading.Thread = New System.Threading.Thread(AddressOf StartOnlineRemoteServiceAsync)
        ' A background thread does not keep the application alive on exit.
        StartProcess.IsBackground = True
        StartProcess.Start(El)
    End Sub
    Public Shared Sub StartOnlineRemoteServiceAsync(El As FrameworkElement)
        Thread.Sleep(500)
        Try
            Dim filelocation As String = TB.SystemMain.modSystem.AppPath()

            ' Every subfolder is searched and the first match is used. With no match, Item(0)
            ' throws and the outer Catch ends the attempt with a message box.
            Dim Files = My.Computer.FileSystem.GetFiles(filelocation, FileIO.SearchOption.SearchAllSubDirectories, "TBRD_Client.exe")
            Dim location As String = Files.Item(0)

            Dim FInfo As FileInfo = New FileInfo(location)
            Dim info As System.Diagnostics.ProcessStartInfo = New ProcessStartInfo(FInfo.FullName, "call=1")
            info.WorkingDirectory = FInfo.Directory.FullName
            ' "runas" asks for elevation. Declining the prompt throws, and the inner Catch shows
            ' that as a message box.
            info.Verb = "runas"

            Try
                Dim p = System.Diagnostics.Process.Start(info)

                'close all other processes with the same name
                Try
                    Dim processlist2 As Process() = Process.GetProcesses
                    For Each Pr As Process In processlist2
                        'with the help of try structure we handle the inaccessible path and unrecognized path buggy outputs issue!
                        Try
                            ' The new copy is spared by Id. Processes that cannot be killed
                            ' are skipped, hence the Try per process.
                            If Pr.ProcessName = Path.GetFileNameWithoutExtension(FInfo.FullName) And Pr.Id <> p.Id Then Pr.Kill()
                        Catch ex As Exception
                        Finally
                            Pr.Dispose()
                        End Try
                    Next
                Catch ex As Exception

                End Try
                If p IsNot Nothing Then p.Dispose()

                El.Dispatcher.BeginInvoke(Sub()
                                              Application.Current.MainWindow.Cursor = Cursors.Wait
                                          End Sub)
                System.Threading.Thread.Sleep(6000)
                El.Dispatcher.BeginInvoke(Sub()
                                              Application.Current.MainWindow.Cursor = Nothing
                                          End Sub)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try


        Catch ex As Exception
            MessageBox.Show(ex.Message)


        End Try
        El.Dispatcher.BeginInvoke(Sub()
                                      El.IsEnabled = True
                                  End Sub)
    End Sub
End Class
