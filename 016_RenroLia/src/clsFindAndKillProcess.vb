Imports System.IO
Imports System.Text
Imports System.Reflection

''' <summary>
''' Finds processes that run or load a given file, and can ask them to close or kill them.
''' </summary>
Public Class clsFindAndKillProcess

    ''' <summary>
    ''' Tries to find running instances of files based on a filename
    ''' </summary>
    ''' <param name="FileName">Just the filename, path will be ignored!</param>
    Public Shared Function IsCurrentProcessRunning(ByVal FileName As String, ByVal sb As StringBuilder, ByVal CloseIfAvailable As Boolean) As Boolean
        'out: FileIsLocked ? , sb-append with info, 
        Dim FileIsLocked As Boolean = False

        'Get all known Processes
        For Each p As Process In Process.GetProcesses
            ' Processes whose main module cannot be read throw here and are skipped without
            ' notice.
            Try
                'Main Module:
                Dim fi As New FileInfo(p.MainModule.FileName)

                'check, if any modules are named in the used FileName
                If fi.Name.ToLower = FileName.ToLower Then
                    'collect info
                    sb.AppendLine("Process is running and can lock installer perhaps: " & p.ProcessName & ", ")
                    'kill and close if allowed to do
                    If CloseIfAvailable Then
                        sb.AppendLine("Closing now file: " & fi.FullName & ", ")
                        Try
                            ' CloseMainWindow only asks the process to close. Kill is tried right
                            ' after, without waiting for the window to close.
                            p.CloseMainWindow()
                        Catch ex As Exception
                            ' If closing or killing fails, the file still counts as locked.
                            FileIsLocked = True
                        End Try
                        Try
                            If Not p.HasExited Then p.Kill()
                        Catch ex As Exception
                            FileIsLocked = True
                        End Try
                    Else
                        'without closing but only get info about file locked instead, the caller can kill then maybe
                        FileIsLocked = True
                    End If
                End If
            Catch ex As Exception
            End Try

        Next

        ' True when a match could not be closed, or when closing was not allowed. A process that
        ' was killed does not count.
        Return FileIsLocked
    End Function

    ''' <summary>
    ''' Tries to find running instances of files based on their full path and loaded modules
    ''' </summary>
    ''' <param name="fiFileToCheck">FileToCheck that could be locked</param>
    ''' <param name="sb">StringBuilder that will be filled with information about running processes</param>
    ''' <param name="CloseIfAvailable">If true, kills and closes the apps running and using the file.</param>
    ''' <returns>true if a process was found that uses the file, false otherwise</returns>
    Public Shared Function IsCurrentProcessRunning(ByVal fiFileToCheck As IO.FileInfo, ByVal sb As StringBuilder, ByVal CloseIfAvailable As Boolean) As Boolean
        'out: FileIsLocked ? , sb-append with info, 
        Dim FileIsLocked As Boolean = False

        Dim asm As Assembly = Assembly.GetExecutingAssembly
        ' CodeBase is a file URI. LocalPath turns it into a plain path, so it can be compared with
        ' module paths below.
        Dim myFullname As String = (New Uri(asm.CodeBase)).LocalPath
        Dim fiMe As New FileInfo(myFullname)

        'Get all known Processes
        For Each p As Process In Process.GetProcesses
            Try
                ' Reading Modules can throw for some processes. The outer Try then skips that
                ' whole process.
                For Each module1 As ProcessModule In p.Modules
                    Try
                        'Module-fullname:
                        Dim fi As New FileInfo(module1.FileName)

                        'check, if any modules are named in the used FileName
                        If fi.FullName.ToLower = fiFileToCheck.FullName.ToLower Then
                            ' Unlike the name-only overload, a match counts as locked even when
                            ' the process is then killed.
                            FileIsLocked = True
                            'collect info
                            sb.AppendLine("Process is running and can lock installer: " & p.ProcessName & ", ")
                            'kill and close if allowed to do
                            If CloseIfAvailable And (Not fi.FullName.ToLower = fiMe.FullName.ToLower) And (p.Id <> Process.GetCurrentProcess().Id) Then
                                sb.AppendLine("Closing now file: " & fi.FullName & ", ")
                                Try
                                    p.CloseMainWindow()
                                Catch ex As Exception
                                End Try
                                Try
                                    If Not p.HasExited Then p.Kill()
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        Next

        Return FileIsLocked
    End Function
End Class
