' Registers an application in the Windows uninstall list and places an uninstaller beside it.
' CreateUninstall writes the display values under the LocalMachine Uninstall key. It then copies
' the running assembly to Uninstall.exe in ApplicationDirectory, copies the application's ini file
' there as install.ini and writes the current log as Install.log. Every step is logged through
' Application.Log before it runs. Each file step has its own Try, so a failure in one still lets
' the later ones run.
Imports Microsoft.Win32

Public Class clsUninstaller
    ''' <summary>
    ''' The short constructor sets only ApplicationTitle and ApplicationDirectory. The other fields
    ''' stay Nothing and are written as empty strings.
    ''' </summary>
    Public ApplicationTitle As String
    Public ApplicationDirectory As String
    Public ApplicationVersion As String
    Public Publisher As String
    Public DisplayIconFile As String
    Public Comments As String
    Public UrlInfoAbout As String

    Public Sub New(ByVal ApplicationTitle As String, ByVal ApplicationDirectory As String)
        Me.ApplicationTitle = ApplicationTitle
        Me.ApplicationDirectory = ApplicationDirectory
    End Sub
    Public Sub New(ByVal ApplicationTitle As String, ByVal ApplicationDirectory As String, _
                   ByVal ApplicationVersion As String, ByVal Publisher As String, _
                   ByVal DisplayIconFile As String, ByVal Comments As String, _
                   ByVal UrlInfoAbout As String)
        Me.New(ApplicationTitle, ApplicationDirectory)
        Me.ApplicationVersion = ApplicationVersion
        Me.Publisher = Publisher
        Me.DisplayIconFile = DisplayIconFile
        Me.Comments = Comments
        Me.UrlInfoAbout = UrlInfoAbout
    End Sub

    Public Sub CreateUninstall()
        Try

            'create CopyOfSelf
            Dim fiFilePath As New IO.FileInfo(IO.Path.Combine(Me.ApplicationDirectory, "Uninstall.exe"))
            Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            ' CodeBase is a file URI; LocalPath turns it into the file path of the running
            ' assembly, which becomes Uninstall.exe.
            Dim myFullname As String = (New Uri(asm.CodeBase)).LocalPath
            Dim fiMe As New IO.FileInfo(myFullname)

            Dim regPath As RegistryKey = Nothing
            Dim RegSoftware As RegistryKey = Nothing

            ' The key name comes from the title after modString.TrimToChars, while DisplayName
            ' keeps the untrimmed title.
            Dim strName As String = SELREREX.String.modString.TrimToChars(Me.ApplicationTitle)

            ' Open the key you are going save your value under.
            Dim strBaseKey As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
            Dim strKey As String = strBaseKey & strName & "\"
            ' Opening LocalMachine for writing needs administrative rights; without them this call
            ' throws and the outer Catch logs it.
            regPath = Registry.LocalMachine.OpenSubKey(strBaseKey, True)

            If regPath IsNot Nothing Then
                'Programm:
                Try
                    ' Creates the subkey if it is missing and releases that handle at once; the
                    ' writable handle is reopened below by full path. Any failure is rethrown to
                    ' the outer Catch after the Finally closes the base key.
                    regPath.CreateSubKey(strName).Close()
                Catch ex As Exception
                    Throw
                Finally
                    regPath.Close()
                End Try
                RegSoftware = Registry.LocalMachine.OpenSubKey(strKey, True)
            End If

            Application.Log("RegistryWrite", "LocalMachine:" & strKey & "DisplayName=" & NN(Me.ApplicationTitle))
            ' If the base key could not be opened, RegSoftware is still Nothing here and this call
            ' throws. The outer Catch then logs the error, and no files are copied.
            RegSoftware.SetValue("DisplayName", NN(Me.ApplicationTitle), RegistryValueKind.String)
            Application.Log("RegistryWrite", "LocalMachine:" & strKey & "UninstallString=" & NN(fiFilePath.FullName))
            RegSoftware.SetValue("UninstallString", NN(fiFilePath.FullName), RegistryValueKind.String)
            Application.Log("RegistryWrite", "LocalMachine:" & strKey & "DisplayVersion=" & NN(Me.ApplicationVersion))
            RegSoftware.SetValue("DisplayVersion", NN(Me.ApplicationVersion), RegistryValueKind.String)
            Application.Log("RegistryWrite", "LocalMachine:" & strKey & "Publisher=" & NN(Me.Publisher))
            RegSoftware.SetValue("Publisher", NN(Me.Publisher), RegistryValueKind.String)
            Application.Log("RegistryWrite", "LocalMachine:" & strKey & "DisplayIcon=" & NN(Me.DisplayIconFile))
            RegSoftware.SetValue("DisplayIcon", NN(Me.DisplayIconFile), RegistryValueKind.String)
            Application.Log("RegistryWrite", "LocalMachine:" & strKey & "Comments=" & NN(Me.Comments))
            RegSoftware.SetValue("Comments", NN(Me.Comments), RegistryValueKind.String)
            Application.Log("RegistryWrite", "LocalMachine:" & strKey & "URLInfoAbout=" & NN(Me.UrlInfoAbout))
            RegSoftware.SetValue("URLInfoAbout", NN(Me.UrlInfoAbout), RegistryValueKind.String)

            ' Close the key.
            RegSoftware.Close()

            ' Copy CopyOfSelf to its final location
            Try
                Application.Log("ucCopy", "fiSrc:" & fiMe.ToString & ", fiDst: " & fiFilePath.FullName)
                ' Overwrite is on so a reinstall replaces an older Uninstall.exe. A failure here
                ' is logged, though the registry already points to that path.
                fiMe.CopyTo(fiFilePath.FullName, True)
            Catch ex As Exception
                Application.Log("clsUninstaller", "#Error: " & ex.Message)
            End Try

            Try
                ' The copy happens only when the ini file exists, and any failure in this block is
                ' ignored silently.
                Dim fiLogIni As New IO.FileInfo(Application.IniFile.FullName)
                If fiLogIni.Exists Then
                    Dim fiConfigDst As New IO.FileInfo(IO.Path.Combine(fiFilePath.Directory.FullName, "install.ini"))
                    If fiConfigDst.Exists Then
                        Try
                            ' Clearing the attributes lets the overwriting copy below replace a
                            ' read-only install.ini.
                            IO.File.SetAttributes(fiConfigDst.FullName, IO.FileAttributes.Normal)
                            Application.Log("Info", "Reset attributes of fiConfigDst:" & fiConfigDst.FullName)
                        Catch ex As Exception
                        End Try
                    End If
                    Application.Log("ucCopy", "fiSrc:" & fiLogIni.ToString & ", fiDst: " & fiConfigDst.FullName)
                    fiLogIni.CopyTo(fiConfigDst.FullName, True)
                End If
            Catch ex As Exception
            End Try

            Try
                'create LogFile in same folder
                Dim fiLogDst2 As New IO.FileInfo(IO.Path.Combine(fiFilePath.Directory.FullName, "Install.log"))
                Try
                    Application.Log("CreateFile", "fiDst: " & fiLogDst2.FullName)
                    ' The False argument replaces any earlier Install.log. The text is the current
                    ' log plus a closing marker line, encoded as Unicode.
                    My.Computer.FileSystem.WriteAllText(fiLogDst2.FullName, Application.GetLog & vbNewLine & "clsUninstaller!", False, System.Text.Encoding.Unicode)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Errors from the registry steps land here and are only logged, not passed to the
            ' caller.
            Application.Log("clsUninstaller", "#Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Maps Nothing or empty to String.Empty, since RegistryKey.SetValue rejects a Nothing value.
    ''' </summary>
    Private Function NN(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        Else
            Return value
        End If
    End Function
End Class
