' Reverses an installation by replaying its install log backwards. A background worker reads the
' log into a list of entries bound to the grid dgv, and those entries are undone one at a time
' from the last row to the first, deleting copied files with their emptied folders and removing
' registry values written during setup. Each step is driven by ProcessTimer, whose worker only
' waits for a grid layout pass; its completion on the UI thread runs ProcessList, which executes
' the selected entry, moves the selection up and restarts the worker. After the last entry,
' cycling continues until the WindowUninstallAll dialog has answered and been released; a Yes then
' wipes the user and program folders before Finished is raised. Progress of the log read is
' published through a dependency property so the view can bind it.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports RenroLia.TB.FileSystem
Imports RenroLia.TB.Enumerations
Imports RenroLia.TB.SystemMain
Imports RenroLia.TB.SecurityChecks
Imports RenroLia.TB.String

Public Class Uninstall
    Implements Install.IPage

    ' Loglist
    Private LCommand As New List(Of MyLogEntry)
    Private AsyncRefresh As NoArgDelegate = AddressOf RefreshDgvAsync
    Private WithEvents StartTimer As BackgroundWorker
    Private WithEvents ProcessTimer As BackgroundWorker
    ''' <summary>
    ''' Counts down from the last grid row; after the first row has been executed it goes to -1 and
    ''' lower, and ProcessList only executes when the grid has a selected item.
    ''' </summary>
    Private _CurrentIndex As Integer
    Private _LastUpdate As Date
    ''' <summary>
    ''' Set only by StartTimer and cleared by any dgv layout pass; ProcessTimer's worker waits on
    ''' it.
    ''' </summary>
    Private _WaitingForUpdate As Boolean = False
    ' Wird als Eventtrigger verwendet um IPage.Finished auszulösen
    Public Event Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum) Implements Install.IPage.Finished
    Public Property Index As Integer Implements Install.IPage.Index

    ''' <summary>
    ''' Set only by a Yes from WindowUninstallAll; decides whether UninstallAll runs once every
    ''' entry has been processed.
    ''' </summary>
    Dim _AllowDeleteAll As Boolean = False
    ''' <summary>
    ''' While this reference is not Nothing, ProcessList treats the dialog as unanswered and keeps
    ''' cycling instead of finishing.
    ''' </summary>
    Private WithEvents WindowUninstallAll As WindowUninstallAll
    Private _ProgramFolder As String = ""
    Private _UserFolder1 As String = ""
    Private _UserFolder2 As String = ""
    Private _Cancel As Boolean
    Private _Successfully As TB.Enumerations.ProcessEnum

    ''' <summary>
    ''' Default 0; written only through SetProgress, so the worker thread never sets it directly.
    ''' </summary>
    Public Shared ReadOnly ProgressReadingLogPercentProperty _
     As DependencyProperty = DependencyProperty.Register( _
        "ProgressReadingLogPercent", GetType(Double), _
        GetType(Uninstall), _
        New FrameworkPropertyMetadata(CType(0, Double)))

    ''' <summary>
    ''' Only the log-reading loop looks at _Cancel, so cancelling stops reading early and the
    ''' entries read so far are still processed.
    ''' </summary>
    Public Sub Cancel() _
     Implements Install.IPage.Cancel
        _Cancel = True
    End Sub

    ''' <summary>
    ''' BackgroundWorker throws if RunWorkerAsync is called while it is still busy, so Start must
    ''' not be called again before reading has completed. Resetting _AllowDeleteAll after starting
    ''' the worker is fine because the completion that uses it runs later on the UI thread.
    ''' </summary>
    Public Sub Start() _
     Implements Install.IPage.Start
        _Cancel = False
        ' Assigning Nothing to a Double stores 0.
        ProgressReadingLogPercent = Nothing
        PreparingPanel.Visibility = Windows.Visibility.Visible
        dgv.DataContext = LCommand
        _LastUpdate = Nothing
        StartTimer.RunWorkerAsync()
        _AllowDeleteAll = False
    End Sub

    Public ReadOnly Property Successfully() As TB.Enumerations.ProcessEnum _
     Implements Install.IPage.Successfully
        Get
            Return _Successfully
        End Get
    End Property

    ''' <summary>
    ''' Called from the worker thread; off the UI thread it re-posts itself with BeginInvoke, so the
    ''' worker is never blocked waiting for the UI.
    ''' </summary>
    Private Sub SetProgress(value As Double)
        If Me.Dispatcher.CheckAccess = False Then
            Dim New_Invoke As New DoubleDelegate(AddressOf SetProgress)
            Me.Dispatcher.BeginInvoke(New_Invoke, New Object() {value})
        Else
            ProgressReadingLogPercent = value
        End If
    End Sub

    ''' <summary>
    ''' Reads Install.log from the application folder as UTF-16 and turns each "Key: Value" line
    ''' into a MyLogEntry numbered from 0 in file order. Lines without ": ", with an empty key or
    ''' with a key starting with // are skipped, and a missing log leaves the list empty. Passed
    ''' records whether the value names an existing file; an exception from that check leaves it
    ''' False. The result is always True.
    ''' </summary>
    Private Function ReadLogFile(ByRef L As List(Of MyLogEntry)) As Boolean
        If L Is Nothing Then
            L = New List(Of MyLogEntry)
        End If
        L.Clear()
        SetProgress(1)
        Dim _fiLogFile As New FileInfo(AppPath() & "Install.log")
        Dim _index As Integer = 0
        If _fiLogFile.Exists Then
            Dim _LogFile As String = My.Computer.FileSystem.ReadAllText(_fiLogFile.FullName, Encoding.Unicode)
            ' Splitting on the separate CR and LF characters yields about two parts per CRLF line,
            ' so (parts + 1) / 2 approximates the line count: "a<CRLF>b<CRLF>c" gives 5 parts and
            ' (5+1)/2 = 3. Text without any line break still gives 1, so the divisor is never 0.
            Dim _ProgMultiplier As Integer = (((_LogFile.Split(vbCrLf.ToCharArray).Length + 1) / vbCrLf.ToCharArray.Length))
            ' The empty parts between CR and LF contain no ": " and only reach the progress
            ' update.
            For Each sCommand As String In _LogFile.Split(vbCrLf.ToCharArray)
                If _Cancel Then
                    Exit For ' ... program ist in abbruch
                End If
                Dim _Key As String = ""
                Dim _ActionValue As String = ""
                If sCommand.Contains(": ") Then
                    _Key = sCommand.Substring(0, sCommand.IndexOf(": "))
                    ' The value is everything after the first ": ", so any later ": " stays inside
                    ' the value.
                    _ActionValue = sCommand.Substring(_Key.Length + ": ".Length)
                    Dim _Passed As Boolean = False
                    Try
                        If File.Exists(_ActionValue) Then
                            _Passed = True
                        End If
                    Catch ex As Exception

                    End Try
                    If _Key.ToUpper.StartsWith("//") = False Then
                        If String.IsNullOrEmpty(_Key.Trim) = False Then
                            Dim Logentry As New MyLogEntry(_index, _Key, _ActionValue, _Passed)
                            L.Add(Logentry)
                            _index = _index + 1
                        End If
                    End If
                End If
                ' Progress counts entries added, not lines read, so skipped lines keep it below
                ' 100 until the final SetProgress(100).
                SetProgress(_index / _ProgMultiplier * 100)
            Next
        End If
        SetProgress(100)
        Return True
    End Function

    Private Sub UpdateDgv()
        ' Runs RefreshDgvAsync synchronously on the application dispatcher; its callers are
        ' already on the UI thread, so the selection has moved before they continue.
        Application.Current.Dispatcher.Invoke(AsyncRefresh, New Object() {})
    End Sub

    ''' <summary>
    ''' Selecting _CurrentIndex is how ProcessList learns which entry to execute next; errors from
    ''' setting an out-of-range index are swallowed.
    ''' </summary>
    Private Sub RefreshDgvAsync()
        Try
            dgv.SelectedIndex = _CurrentIndex
            dgv.ScrollIntoView(dgv.SelectedItem)
        Catch ex As Exception

        End Try
        _LastUpdate = Now
    End Sub

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        StartTimer = New BackgroundWorker
        ProcessTimer = New BackgroundWorker
    End Sub

    ''' <summary>
    ''' Runs on a pool thread; _WaitingForUpdate is raised here so that the first ProcessTimer run
    ''' waits for a dgv layout pass after loading.
    ''' </summary>
    Private Sub StartTimer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles StartTimer.DoWork
        Thread.Sleep(500)
        _WaitingForUpdate = True
        ReadLogFile(LCommand)
    End Sub

    ''' <summary>
    ''' Back on the UI thread: selects the last row so entries are undone in reverse log order,
    ''' starts the processing cycle, and opens the uninstall-all dialog unless one is still open.
    ''' </summary>
    Private Sub StartTimer_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles StartTimer.RunWorkerCompleted
        PreparingPanel.Visibility = Windows.Visibility.Collapsed
        _LastUpdate = Nothing
        _CurrentIndex = dgv.Items.Count - 1 ' Oberstesten Eintrag zuerst, um eine Abfolge von unten nach oben zu gewährleisten
        UpdateDgv()
        ProcessTimer.RunWorkerAsync()
        If WindowUninstallAll Is Nothing Then
            WindowUninstallAll = New WindowUninstallAll
            WindowUninstallAll.ShowWindow()
        End If
    End Sub

    ''' <summary>
    ''' One step of the cycle, run on the UI thread by ProcessTimer's completion. Example with 3
    ''' entries: rows 2, 1 and 0 are executed in turn, then _CurrentIndex becomes -1; while the
    ''' dialog is still open the worker is restarted only as a polling delay, otherwise the optional
    ''' full delete runs and Finished is raised with Successfully.
    ''' </summary>
    Private Sub ProcessList()
        If dgv.SelectedItem IsNot Nothing Then
            Dim _logentry As MyLogEntry = dgv.SelectedItem
            ExecuteCommand(_logentry)
        End If
        _CurrentIndex -= 1
        _LastUpdate = Nothing
        UpdateDgv()

        If _CurrentIndex >= 0 Then
            ProcessTimer.RunWorkerAsync()
        Else
            If WindowUninstallAll IsNot Nothing Then
                ProcessTimer.RunWorkerAsync()
            Else
                If _AllowDeleteAll Then
                    UninstallAll()
                End If
                UpdateDgv()
                _Successfully = TB.Enumerations.ProcessEnum.Successfully
                RaiseEvent Finished(Me, TB.Enumerations.ProcessEnum.Successfully)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes four passes, each deleting the top-level files of the user and all-users document
    ''' folders named by Application.UserFolderName and then removing those folders recursively,
    ''' followed by the top-level files of the folder resolved from %CurrentDirectory%. On Error
    ''' Resume Next lets every step run even when an earlier one fails, and the repeated passes give
    ''' files that were still locked another try.
    ''' </summary>
    Private Sub UninstallAll()
        On Error Resume Next
        Dim _CurrentPath As String = AppPath()
        Dim _Files As List(Of String)
        Dim _File As String

        Dim _Loop As Integer = 0
        Dim _DeleteAttempts As Integer = 0
        Do
            If String.IsNullOrEmpty(Application.UserFolderName) = False Then
                ' --- Lösche alles aus dem Anwender-Verzeichnis
                _File = GetFileByKeyWordReplacer("%UserDocumentDirectory%%UserFolderName%".Replace("%UserFolderName%", Application.UserFolderName))
                ' GetFiles without a search option lists only the folder's own files; deeper
                ' content goes with the recursive delete below.
                _Files = New List(Of String)(My.Computer.FileSystem.GetFiles(_File))
                File.SetAttributes(_File, IO.FileAttributes.Normal) ' Vielleicht ist das Verzeichnis Readonly... das lässst sich leider nicht rekursiv ändern
                MyDelete(_Files)
                ' If Directory.Delete fails, execution continues at the DeleteDirectory call,
                ' which tries the same folder again.
                Directory.Delete(_File, True)
                My.Computer.FileSystem.DeleteDirectory(_File, FileIO.DeleteDirectoryOption.DeleteAllContents)
                _File = GetFileByKeyWordReplacer("%UserAllDocumentDirectory%%UserFolderName%".Replace("%UserFolderName%", Application.UserFolderName))
                File.SetAttributes(_File, IO.FileAttributes.Normal)
                _Files = New List(Of String)(My.Computer.FileSystem.GetFiles(_File))
                MyDelete(_Files)
                Directory.Delete(_File, True)
                My.Computer.FileSystem.DeleteDirectory(_File, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
            ' --- Lösche alles aus dem aktuellen Verzeichnis (Programm-Verzeichnis)
            _File = GetFileByKeyWordReplacer("%CurrentDirectory%")
            File.SetAttributes(_File, IO.FileAttributes.Normal)
            _Files = New List(Of String)(My.Computer.FileSystem.GetFiles(_File))
            MyDelete(_Files)
            Thread.Sleep(10)
            ' The counter reaches 1 to 4 before the Loop Until test passes, so the body runs four
            ' times.
            _DeleteAttempts += 1
        Loop Until _DeleteAttempts > 3
    End Sub

    ''' <summary>
    ''' Sends each listed file except the running executable to the recycle bin after clearing its
    ''' attributes; under On Error Resume Next a failure shows only in Err.Number and increments
    ''' _failcount. After the 11th failure the user is asked whether to abort; answering No resets
    ''' the counter to -19, so the next prompt comes after 30 more failures.
    ''' </summary>
    Private Sub MyDelete(L As List(Of String))
        On Error Resume Next
        Dim _CurFilePath As String = System.Windows.Forms.Application.ExecutablePath
        Dim _failcount As Integer = 0
        For Each _File As String In L
            If _File <> _CurFilePath Then
                Err.Clear()
                File.SetAttributes(_File, IO.FileAttributes.Normal)
                ' With UICancelOption.ThrowException, cancelling a shown error dialog raises an
                ' error, which is counted like any other failure.
                My.Computer.FileSystem.DeleteFile(_File, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                If Err.Number Then
                    _failcount += 1
                End If
                Err.Clear()
                ' Removes the file's folder only if it is now empty. Otherwise it raises an error,
                ' which is not counted as a failure.
                My.Computer.FileSystem.DeleteDirectory(New FileInfo(_File).Directory.FullName, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
                If _failcount > 10 Then
                    _failcount = -19
                    If MessageBox.Show("Abort all?", "Delete all", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        Exit For
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Undoes one log entry according to its Title: titles containing "copy" delete the destination
    ''' file, and titles containing both "registry" and "write" remove a value; other titles are
    ''' only logged. Errors are written to the entry's log instead of being raised.
    ''' </summary>
    Private Sub ExecuteCommand(item As MyLogEntry)
        Dim _Key As String = item.Title
        Dim _ActionValue As String = item.Description
        item.SetLog("Uninstall:ExecuteCommand", ("Key: " & _Key) & _
                          ", ActionValue: " & _ActionValue)

        If _Key.ToLower.Contains("copy") Then
            ' Siehe AppSection("InstallFilePlan")
            Dim sDelPath As String
            Dim fiDelFile As FileInfo
            Dim nIndex As Integer = 0
            ' The destination path is taken from the text following "fiDst:".
            sDelPath = ExtractStringFromString(_ActionValue & vbCr, nIndex, "fiDst:", vbCrLf, True)
            ' --- Aufbereiten
            Try
                sDelPath = sDelPath.Trim
                sDelPath = sDelPath.Replace(vbCr, "").Replace(vbLf, "")
                ' Only a value containing ":" is treated as a path; anything else is left alone
                ' without a log line.
                If sDelPath.Contains(":") Then
                    ' A destination ending in "install.ini" (case-sensitive) is redirected to its
                    ' ".NoDel" sibling, so the ini file itself is not deleted here.
                    If sDelPath.EndsWith("install.ini") Then
                        sDelPath = sDelPath & ".NoDel"
                    End If
                    ' --- Datei löschen
                    fiDelFile = New FileInfo(sDelPath)
                    If fiDelFile.FullName <> System.Windows.Forms.Application.ExecutablePath Then 'Die eigene Datei nicht löschen, es sei denn beim Installieren
                        If fiDelFile.Exists Then
                            item.SetLog("Uninstall:ExecuteCommand:Delete", fiDelFile.FullName)
                            ' --- Diese DEL-Version versucht zB. auch Readonly-Dateien zu löschen
                            ' --- Es ist dann egal ob eine Anwendung eine gerade noch beschreibt
                            Try
                                fiDelFile.Delete()
                            Catch exDel As Exception
                                exDel = exDel
                                Dim RunnungProcesses As New StringBuilder
                                ' On a failed delete, the running-process check is made, passing
                                ' whether Application.AutoKillApplication is 1, then the file is
                                ' retried once with normal attributes; a failure of the retry is
                                ' silently ignored.
                                Dim _ProcIsActive As Boolean = clsFindAndKillProcess.IsCurrentProcessRunning(fiDelFile, RunnungProcesses, Application.AutoKillApplication = 1)
                                Try
                                    fiDelFile.Refresh()
                                    If fiDelFile.Exists Then
                                        Try ' .SetAttributes: ist acht Mal landen die Setups darüber : Zugriff auf den Pfad "File" wird verweigert.; ignoriere...
                                            IO.File.SetAttributes(fiDelFile.FullName, FileAttributes.Normal)
                                        Catch ex2 As Exception
                                        End Try
                                        ' --- Versuch die Datei zu löschen
                                        fiDelFile.Delete()
                                    End If
                                Catch ex2 As Exception
                                End Try
                            End Try
                            ' Set whenever the file existed, even if the retry also failed;
                            ' dgv_LoadingRow colours such rows lime.
                            item.Necessary = True
                        Else
                            item.SetLog("Uninstall:ExecuteCommand:Delete", "!Exception File does no more exists," & fiDelFile.FullName)
                        End If
                    End If
                    ' Also runs when the file was skipped or already gone, so an empty destination
                    ' folder is removed; a folder with any file or subfolder is kept, and a
                    ' missing folder throws and is logged as an error.
                    fiDelFile.Refresh()
                    If fiDelFile.Directory.GetDirectories.Count = 0 Then
                        ' --- Lösche das Verzeichnis, wenn es leer ist
                        If fiDelFile.Directory.GetFiles.Count = 0 Then
                            fiDelFile.Directory.Delete()
                        End If
                    End If
                End If
            Catch ex As Exception
                item.SetLog("Uninstall:ExecuteCommand:DeleteFile", "#ERROR: " & ex.Message)
            End Try
        End If

        If _Key.ToLower.Contains("registry") Then
            ' Siehe AppSection("InstallRegistryPlan")
            Dim RegistryPath As String
            Dim RegistryName As String
            Dim RegistryHive As String
            Dim Hive As RegistryKey = Nothing

            Try
                If _Key.ToLower.Contains("write") Then
                    RegistryHive = "LocalMachine"
                    If _ActionValue.Contains(":") Then
                        ' The value has the form Hive:Path\Name=Data. Example
                        ' "CurrentUser:Software\A\B\Size=5": the hive is "CurrentUser", and the
                        ' text after the first ":" cut at the last "=" is "Software\A\B\Size",
                        ' giving the name "Size" and the path "Software\A\B\".
                        RegistryHive = _ActionValue.Split(":".ToCharArray)(0)
                        RegistryPath = _ActionValue.Substring(RegistryHive.Length + ":".Length)
                        If RegistryPath.Contains("=") Then
                            RegistryPath = RegistryPath.Substring(0, RegistryPath.LastIndexOf("="))
                        End If
                        RegistryName = RegistryPath.Split("\".ToCharArray)(RegistryPath.Split("\".ToCharArray).Length - 1)
                        RegistryPath = RegistryPath.Substring(0, RegistryPath.Length - RegistryName.Length)
                        ' Hive names match case-insensitively; any name other than localmachine or
                        ' currentuser opens nothing and leaves the registry unchanged.
                        Select Case RegistryHive.ToLower
                            Case "localmachine"
                                ' OpenSubKey returns Nothing for a missing key, so DeleteValue
                                ' then throws and the error is logged; passing False makes a
                                ' missing value no error.
                                Hive = Registry.LocalMachine.OpenSubKey(RegistryPath, True)
                                Hive.DeleteValue(RegistryName, False)
                            Case "currentuser"
                                Hive = Registry.CurrentUser.OpenSubKey(RegistryPath, True)
                                Hive.DeleteValue(RegistryName, False)
                        End Select
                        If Hive IsNot Nothing Then
                            ' A key left without values is removed together with its whole subtree
                            ' from its parent: "Software\A\B\" trims to "Software\A\B", giving the
                            ' name "B" and the parent "Software\A\".
                            If Hive.ValueCount = 0 Then
                                RegistryPath = RegistryPath.TrimEnd("\".ToCharArray)
                                RegistryName = RegistryPath.Split("\".ToCharArray)(RegistryPath.Split("\".ToCharArray).Length - 1)
                                RegistryPath = RegistryPath.Substring(0, RegistryPath.Length - RegistryName.Length)
                                Hive.Close()
                                If RegistryHive.ToLower = "localmachine" Then
                                    Hive = Registry.LocalMachine.OpenSubKey(RegistryPath, True)
                                Else
                                    Hive = Registry.CurrentUser.OpenSubKey(RegistryPath, True)
                                End If
                                Hive.DeleteSubKeyTree(RegistryName)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                item.SetLog("Uninstall:ExecuteCommand:DeleteRegistryKey", "#ERROR: " & ex.Message)
            Finally
                ' Closes whichever key was opened last, on success or error.
                If Hive IsNot Nothing Then
                    Hive.Close()
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Serves as a delay between steps: polls about every 15 ms until a dgv layout pass has cleared
    ''' _WaitingForUpdate or 20 seconds have passed. Since only StartTimer sets the flag, later runs
    ''' usually end after the first check.
    ''' </summary>
    Private Sub ProcessTimer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles ProcessTimer.DoWork
        ' --------------------------------------------------------------------------------------------------------------------------
        ' Wenn WindowUninstallAll oder eine Nachricht diesen Prozess blockiert, muss ein Timeout vorgesehen werden.. da die Messagebox
        ' u.U. die PC-Anwender verunsichert und garnicht gesehen oder erschlagen wird!
        ' Bitte keine  MsgBox(...)  verwenden, nur eigene auslesende Nachrichtenfenster!
        ' --------------------------------------------------------------------------------------------------------------------------
        Dim _start As Date = Now
        Do
            Thread.Sleep(5)
            If (Now - _start).TotalSeconds > 20 Then
                ' << Maximum der Wartezeit überschritten!
                Exit Sub
            End If
            If _WaitingForUpdate = False Then
                Exit Sub
            End If
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Completion is raised on the UI thread, so ProcessList can touch dgv directly.
    ''' </summary>
    Private Sub ProcessTimer_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ProcessTimer.RunWorkerCompleted
        ProcessList()
    End Sub

    Private Sub dgv_LayoutUpdated(sender As Object, e As System.EventArgs) Handles dgv.LayoutUpdated
        _WaitingForUpdate = False
    End Sub

    ''' <summary>
    ''' Colours a row by its entry's Necessary flag as it stands when the row is loaded.
    ''' </summary>
    Private Sub dgv_LoadingRow(sender As Object, e As System.Windows.Controls.DataGridRowEventArgs) Handles dgv.LoadingRow
        Dim _RowIndex As Integer = e.Row.GetIndex
        Dim _LogEntry As MyLogEntry = dgv.Items.Item(_RowIndex)
        If _LogEntry.Necessary Then
            e.Row.Background = Brushes.Lime
        Else
            e.Row.Background = Brushes.LightGray
        End If
    End Sub

    ''' <summary>
    ''' Only Yes enables the full delete; any answer closes the window, and closing is deferred to
    ''' ApplicationIdle. Only after that does the field become Nothing, which lets ProcessList
    ''' finish.
    ''' </summary>
    Private Sub WindowUninstallAll_ResultReceived(sender As Object, Result As WindowUninstallAll.ResultEnum) Handles WindowUninstallAll.ResultReceived
        If Result = WindowUninstallAll.ResultEnum.Yes Then
            _AllowDeleteAll = True
        End If
        Me.Dispatcher.BeginInvoke(
             Sub()
                 Try
                     WindowUninstallAll.Close()
                 Catch ex As Exception
                 End Try
                 WindowUninstallAll = Nothing
             End Sub, Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    Public Property ProgressReadingLogPercent() As Double
        Get
            Return CDbl(GetValue(ProgressReadingLogPercentProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(ProgressReadingLogPercentProperty, value)
        End Set
    End Property

    Private Delegate Sub DoubleDelegate(value As Double)
    Private Delegate Sub NoArgDelegate()

End Class
