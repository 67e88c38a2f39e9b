' Runs a list of batch commands read from an XML file, shows them in the dgv grid and works
' through them one row at a time. StartNow loads the list with ReadFile and starts a
' BackgroundWorker whose DoWork only sleeps for a second. Each RunWorkerCompleted moves the
' StepIndex state machine on (select a row, execute it, go to the next row) and restarts the
' worker, until the last row is done and Finished is raised. ExecuteCurrentSelectedRow treats the
' row Title as WEB, EXECUTE, PAUSE or WAIT. EXECUTE goes through ExecuteFile and FindFile, and
' WAIT watches the process that ExecuteFile last started.
Imports RenroLia.TB.FileSystem.modFileSystem
Imports RenroLia.TB.SystemMain.modSystem
Imports System.IO
Imports RenroLia.TB.Math.modMath
Imports System.ComponentModel

Partial Public Class ucBatcher
    ''' <summary>
    ''' Raised when a run ends: right away when the batch file is missing, otherwise after the last
    ''' row has been stepped through. It carries the overall status.
    ''' </summary>
    Public Event Finished(ByVal sender As Object, ByVal Successfully As TB.Enumerations.ProcessEnum)
    ''' <summary>
    ''' State of the step loop: 0 selects the first row, 1 executes the selected row, 2 moves to the
    ''' next row or ends. Case 2 sets it to -1 so the closing increment brings it back to 0.
    ''' </summary>
    Private StepIndex As Integer
    ''' <summary>
    ''' Rows shown in the grid. ReadFile replaces this reference, which is why RefreshDgvAsync
    ''' rebinds DataContext each time instead of only refreshing.
    ''' </summary>
    Private LCommand As List(Of MyLogEntry) = New List(Of MyLogEntry)
    Private AsyncRefresh As NoArgDelegate = AddressOf RefreshDgvAsync
    ''' <summary>
    ''' Set by ExecuteFile and read by the WAIT command, so WAIT refers to whichever process the
    ''' latest EXECUTE row started. It is Nothing if that start failed.
    ''' </summary>
    Private _LastStartedProcess As Process
    ''' <summary>
    ''' Used only as a timer: each cycle sleeps one second off the UI thread, and the real work
    ''' happens in RunWorkerCompleted.
    ''' </summary>
    Private WithEvents StoryboardStep As BackgroundWorker
    Property fiBatch As New FileInfo(AppPath() & "batch_before.xml")
    ''' <summary>
    ''' Checked by the loops in ReadFile, WriteFile and FindFile so they stop early.
    ''' </summary>
    Private _Cancel As Boolean
    ''' <summary>
    ''' Overall result. It becomes Processing when the first row is selected, becomes Failed when a
    ''' command throws, and at the end changes from Processing to Successfully while Failed stays.
    ''' </summary>
    Private _Successfully As TB.Enumerations.ProcessEnum = TB.Enumerations.ProcessEnum.None

    Public ReadOnly Property AdminEdit As Boolean
        Get
            ' True only when Application.AdminEdit equals 1.
            Return Application.AdminEdit = 1
        End Get
    End Property
    Public Sub Cancel()
        Log("Cancel")
        _Cancel = True
    End Sub
    ''' <summary>
    ''' Clears the cancel flag, the last process and the selection, so that step 0 of the new run
    ''' selects row 0 and marks the run as Processing.
    ''' </summary>
    Public Sub Start()
        _Cancel = False
        _LastStartedProcess = Nothing
        dgv.SelectedIndex = -1
        StartNow()
    End Sub

    Public ReadOnly Property Successfully As TB.Enumerations.ProcessEnum
        Get
            Return _Successfully
        End Get
    End Property
    ''' <summary>
    ''' Raises Finished again with the current overall status.
    ''' </summary>
    Private Sub storyboardBlendIn_Completed(sender As Object, e As EventArgs)
        RaiseEvent Finished(Me, Successfully)
    End Sub
    Sub New()
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Created in the constructor so its completion events come back on the thread that built
        ' the control.
        StoryboardStep = New BackgroundWorker
    End Sub
    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' Runs through the dispatcher, so the grid is touched only on the UI thread. This holds even
    ''' when UpdateDgv is called from elsewhere.
    ''' </summary>
    Private Sub RefreshDgvAsync()
        dgv.DataContext = LCommand
        dgv.Items.Refresh()
    End Sub
    Private Sub UpdateDgv()
        Try
            ' BeginInvoke queues the refresh and returns at once. Any exception from the call is
            ' swallowed.
            Application.Current.Dispatcher.BeginInvoke(AsyncRefresh)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub StartNow()
        LCommand.Clear()
        ' With no batch file there is nothing to run, so the run counts as successful and Finished
        ' fires at once, without starting the worker.
        If fiBatch.Exists = True Then
            Log("ReadFile: " & fiBatch.FullName)
            LCommand = ReadFile(fiBatch)
        Else
            Log("ReadFile does not exist: " & fiBatch.FullName)
            _Successfully = TB.Enumerations.ProcessEnum.Successfully
            RaiseEvent Finished(Me, _Successfully)
            UpdateDgv()
            Exit Sub
        End If
        UpdateDgv()
        ' Resets the state machine before the first worker cycle, so that RunWorkerCompleted
        ' begins with the selection step.
        StepIndex = 0
        StoryboardStep.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Reads entries stored under the keys Index_0, Index_1 and so on in section BatcherBefore. It
    ''' stops at the first key whose Index value cannot be read, so a gap in the numbering cuts off
    ''' everything after it.
    ''' </summary>
    Private Function ReadFile(ByVal fi As FileInfo) As List(Of MyLogEntry)
        Dim LResult As List(Of MyLogEntry) = New List(Of MyLogEntry)
        Try
            Dim xmlob As New clsXmlBuilder
            Dim pindex As Integer = 0
            Dim pValue As String = ""
            While True
                If _Cancel = True Then Exit While
                If xmlob.ReadSingleValue(fi.FullName, "BatcherBefore", "Index_" & pindex.ToString, "Index", pValue, "0") = True Then
                    Dim oResult As New MyLogEntry(0, "", "", False, "")
                    ' Fills every read/write property of MyLogEntry except Log from the value of
                    ' the same name. StringToType gets the property's current value, so the
                    ' default set by the constructor decides the target type.
                    Dim PI() As Reflection.PropertyInfo = GetType(MyLogEntry).GetProperties
                    For Each p In PI
                        If p.CanRead = True And p.CanWrite = True Then
                            If p.Name <> "Log" Then
                                If xmlob.ReadSingleValue(fi.FullName, "BatcherBefore", "Index_" & pindex.ToString, p.Name, pValue) = True Then
                                    Try
                                        ' A value that fails to convert is skipped and the
                                        ' property keeps its default.
                                        p.SetValue(oResult, TB.Controls.modControls.StringToType(pValue, p.GetValue(oResult, Nothing)), Nothing)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        End If
                    Next
                    ' Entries without a Title are dropped. Index is renumbered by position, so
                    ' stored entries 0, 1 (no title) and 2 load with indexes 0 and 1.
                    If String.IsNullOrEmpty(oResult.Title) = False Then
                        oResult.Index = LResult.Count
                        LResult.Add(oResult)
                    End If
                Else
                    Exit While
                End If
                pindex += 1
            End While
            Dim LsortByIndex As New clsListSorter()
            ' List.Sort accepts the Compare method as a Comparison delegate and orders the rows by
            ' Index, ascending.
            LResult.Sort(AddressOf LsortByIndex.Compare)
        Catch ex As Exception

        End Try
        Return LResult
    End Function
    ''' <summary>
    ''' Rewrites the whole file: it sorts by Index, deletes the old file, then writes each entry
    ''' under Index_&lt;position&gt;.
    ''' </summary>
    Private Sub WriteFile(ByVal fi As FileInfo, ByVal L As List(Of MyLogEntry))
        Try
            Dim xmlob As New clsXmlBuilder
            Dim pindex As Integer = 0
            Dim pValue As String = ""
            Dim LsortByIndex As New clsListSorter()
            L.Sort(AddressOf LsortByIndex.Compare)
            If fi.Exists = True Then
                Try
                    fi.Delete()
                    fi.Refresh()
                Catch ex As Exception

                End Try
            End If
            For Each oResult In L
                If _Cancel = True Then Exit For
                Dim PI() As Reflection.PropertyInfo = GetType(MyLogEntry).GetProperties
                For Each p In PI
                    If p.CanRead = True And p.CanWrite = True Then
                        Try
                            ' A negative Index is replaced by the write position. For example, a
                            ' new row sorted first gets Index 0.
                            If p.Name = "Index" Then If CInt(p.GetValue(oResult, Nothing)) < 0 Then p.SetValue(oResult, pindex, Nothing)
                            Dim pv As Object = p.GetValue(oResult, Nothing)
                            pValue = TB.Controls.modControls.TypeToString(pv)
                            ' Unlike ReadFile, this writes the Log property as well.
                            xmlob.Modify(fi.FullName, "BatcherBefore", "Index_" & pindex.ToString, p.Name, pValue)
                        Catch ex As Exception

                        End Try
                    End If
                Next
                pindex += 1
            Next
        Catch ex As Exception

        End Try
        UpdateDgv()
    End Sub
    Private Sub btnSave_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        _Cancel = False
        WriteFile(fiBatch, LCommand)
        System.Windows.MessageBox.Show("Saved: " & fiBatch.FullName)
    End Sub
    Private Sub btnExecute_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnExecute.Click
        ExecuteCurrentSelectedRow()
    End Sub
    ''' <summary>
    ''' Runs on the thread that handles RunWorkerCompleted, so PAUSE's sleep and WAIT's polling hold
    ''' that thread until they finish. The inner Catch marks the row and the whole run as Failed.
    ''' The outer Catch only logs, for example when no row is selected.
    ''' </summary>
    Private Sub ExecuteCurrentSelectedRow()
        Try
            Dim oCurrent As MyLogEntry = CType(dgv.SelectedValue, MyLogEntry)
            Try
                Log("ExecuteCurrentSelectedRow: CMD: " & oCurrent.Title & ", ARGS:" & oCurrent.Description)
                Select Case oCurrent.Title.Trim.ToUpper
                    ' Opens the Description with the shell. A failure is ignored and the row still
                    ' counts as successful.
                    Case "WEB"
                        Try
                            Diagnostics.Process.Start(oCurrent.Description)
                        Catch ex As Exception

                        End Try
                        oCurrent.Successfully = TB.Enumerations.ProcessEnum.Successfully
                    Case "EXECUTE"
                        ' _Necessary is passed as AllowSearch. The row is marked Successfully
                        ' whatever ExecuteFile returns.
                        ExecuteFile(oCurrent.Description, oCurrent._Necessary, Nothing)
                        oCurrent.Successfully = TB.Enumerations.ProcessEnum.Successfully
                    Case "PAUSE"
                        ' Description holds seconds. For example, "5" becomes 5000 ms before the
                        ' value goes through myTrim with the bounds 1 and 99999.
                        Dim timeout_in_s As Integer = CInt(myVal(oCurrent.Description))
                        timeout_in_s = timeout_in_s * 1000
                        timeout_in_s = myTrim(timeout_in_s, 1, 99999)
                        Log("PAUSE: CMD: " & timeout_in_s.ToString & "ms")
                        Call System.Threading.Thread.Sleep(timeout_in_s)
                        oCurrent.Successfully = TB.Enumerations.ProcessEnum.Successfully
                    Case "WAIT"
                        ' Polls the process every 100 ms for at most 15 minutes. After 3 seconds
                        ' it tries once to bring the process's main window to the front. A timeout
                        ' gives Exclamation rather than Failed.
                        If _LastStartedProcess Is Nothing = False Then
                            Dim dtstart As Date = Now
                            Dim isTimeout As Boolean = False
                            Dim isBroughtOnTop As Boolean = False
                            Do
                                If Now.Subtract(dtstart).TotalMinutes > 15 Then
                                    isTimeout = True
                                    Exit Do
                                End If
                                If _LastStartedProcess.HasExited = True Then
                                    Exit Do
                                Else
                                    Threading.Thread.Sleep(100)
                                    If isBroughtOnTop = False AndAlso Now.Subtract(dtstart).TotalSeconds >= 3 Then
                                        isBroughtOnTop = True
                                        Try
                                            BringWindowOnTop(_LastStartedProcess.MainWindowHandle())
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            Loop
                            If isTimeout = True Then
                                Log("Waiting: process timeout of " & Now.Subtract(dtstart).TotalMinutes & " minutes")
                                oCurrent.Successfully = TB.Enumerations.ProcessEnum.Exclamation
                            Else
                                Log("Waiting: ok")
                                oCurrent.Successfully = TB.Enumerations.ProcessEnum.Successfully
                            End If
                        Else
                            Log("#Error while waiting for process: no process found to wait for!")
                            oCurrent.Successfully = TB.Enumerations.ProcessEnum.Failed
                        End If
                End Select
            Catch ex As Exception
                If _LastStartedProcess Is Nothing Then
                    Log("file execution not allowed. Perhaps because of security permission issue. file: " & oCurrent.Description & ", ex: " & ex.Message)
                Else
                    Log("file execution not successfully. file: " & oCurrent.Description & ", ex: " & ex.Message)
                End If
                _Successfully = TB.Enumerations.ProcessEnum.Failed
                oCurrent.Successfully = TB.Enumerations.ProcessEnum.Failed
            End Try
        Catch ex As Exception
            Log("item not successfully. " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Expands the placeholders and keywords, splits the path from its arguments and finds the
    ''' file, directly or by searching. It then starts the file with the runas verb and its own
    ''' folder as working directory. It returns True only if Process.Start did not throw.
    ''' </summary>
    Public Function ExecuteFile(ByVal strFile As String, ByVal AllowSearch As Boolean, ByRef Proc As Diagnostics.ProcessStartInfo) As Boolean
        Dim pArguments As String = ""
        Dim Result As Boolean = False
        Dim OriginPath As String = strFile
        strFile = strFile.Replace("%ApplicationName%", Application.ApplicationName)
        strFile = strFile.Replace("%InstallFolderName%", Application.InstallFolderName)
        strFile = strFile.Replace("%UserFolderName%", Application.UserFolderName)
        strFile = TB.FileSystem.modFileSystem.GetFileByKeyWordReplacer(strFile)
        ' An unquoted command that has a switch and a space gets quotes around the part before the
        ' first space. The space itself is dropped. For example, C:\t.exe /s becomes "C:\t.exe"/s,
        ' which splits into the path C:\t.exe and the arguments /s.
        If strFile.Contains("""") = False And strFile.Contains("/") = True And strFile.Contains(" ") = True Then
            strFile = """" & strFile
            Dim n As Integer = strFile.IndexOf(" ")
            strFile = strFile.Substring(0, n) & """" & strFile.Substring(n + 1)
        End If

        If strFile.Contains("""") = True Then
            ' Everything after the second quote becomes the arguments. The quoted part, with its
            ' quotes removed, becomes the path.
            Dim i As Integer = strFile.IndexOf(""""c, strFile.IndexOf(""""c) + 1)
            pArguments = strFile.Substring(i + 1).Trim
            strFile = strFile.Substring(0, i).Replace("""", "").Trim
        End If

        Application.Log("*** Execute File in Batcher - original: " & OriginPath & ", file: " & strFile, "")
        Dim fi As FileInfo = Nothing

        If File.Exists(strFile) = True Then
            Log("file found: " & strFile)
            fi = New FileInfo(strFile)
        Else
            ' The search matches the name as a case-insensitive substring of full paths. It looks
            ' under AppPath first, and under the main application's folder only if nothing was
            ' found there.
            If AllowSearch = True Then
                Log("file searching: " & strFile)
                FindFile(New DirectoryInfo(AppPath), strFile, fi)
                If fi Is Nothing Then
                    If Application.MainApplicationExe Is Nothing = False Then
                        FindFile(Application.MainApplicationExe.Directory, strFile, fi)
                    End If
                End If
            Else
                Log("file searching disabled: " & strFile)
            End If
        End If
        If fi Is Nothing = False Then
            Log("file execute: " & fi.FullName & ", file arguments: " & pArguments)
            Dim procStart As Diagnostics.ProcessStartInfo = New Diagnostics.ProcessStartInfo(fi.FullName, pArguments)
            procStart.WorkingDirectory = fi.Directory.FullName
            ' The runas verb asks the shell to start the file elevated. If that is refused, Start
            ' throws and the Catch below reports a permission error.
            procStart.Verb = "runas"
            _LastStartedProcess = Nothing
            Try
                _LastStartedProcess = Diagnostics.Process.Start(procStart)
                Result = True
            Catch ex As Exception
                Log("#Error from user: Permission not guaranted: " & fi.FullName & ", ex: " & ex.Message)
                _LastStartedProcess = Nothing
            End Try
        Else
            If fi Is Nothing = False Then
                Log("file not found: " & fi.FullName)
            Else
                Log("file not available: NOTHING")
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Depth-first search: the files of a folder come before its subfolders. The first full path
    ''' containing the key wins, because later matches are skipped once fiResult is set. Errors
    ''' listing files are swallowed, but errors listing subfolders reach the caller.
    ''' </summary>
    Private Sub FindFile(ByVal BaseDirectory As DirectoryInfo, key As String, ByRef fiResult As FileInfo)
        Try
            For Each fiSingle In BaseDirectory.GetFiles
                If _Cancel = True Then Exit For
                If fiResult Is Nothing = True Then
                    If fiSingle.FullName.ToLower.Contains(key.ToLower) = True Then
                        Log("file " & key & " found: " & fiSingle.FullName)
                        fiResult = fiSingle
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        For Each diSingle In BaseDirectory.GetDirectories
            If _Cancel = True Then Exit For
            If fiResult Is Nothing Then FindFile(diSingle, key, fiResult)
        Next
    End Sub
    ''' <summary>
    ''' Appends the message to the selected row's own log, if a row is selected, and always to the
    ''' application log.
    ''' </summary>
    Private Sub Log(ByVal W As String)
        Try
            Dim oEntry As MyLogEntry = CType(dgv.SelectedValue, MyLogEntry)
            If oEntry Is Nothing = False Then oEntry.SetLog("ucBatcher", W)
            Application.Log("ucBatcher", "Log: " & W)
        Catch ex As Exception
            Application.Log("ucBatcher", "#Error: " & W & ", " & ex.Message)
        End Try
    End Sub

    Private Sub btnNewItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnNewItem.Click
        ' Index -1 marks the row as unsaved. WriteFile later gives it a real position.
        LCommand.Add(New MyLogEntry(-1, "EXECUTE", "Filename.exe", True))
        UpdateDgv()
    End Sub
    Private Sub StoryboardStep_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles StoryboardStep.DoWork
        Threading.Thread.Sleep(1000)
    End Sub
    ''' <summary>
    ''' For two rows the steps run: 0 selects row 0 and marks Processing, 1 executes row 0, 2
    ''' selects row 1, then 0, 1 executes row 1, and 2 finds the last row and ends. With an empty
    ''' grid, step 0 jumps straight to 2 and ends.
    ''' </summary>
    Private Sub StoryboardStep_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles StoryboardStep.RunWorkerCompleted
        Dim isErrorOnAnyItems As Boolean = False
        UpdateDgv()
        Select Case StepIndex
            Case 0 'Start, reset
                If dgv.SelectedItems.Count = 0 Then
                    Log("No item selected. First item selected if available.")
                    dgv.SelectedIndex = 0
                End If
                ' Processing is set only when the run starts at the first row. A later return to
                ' step 0 with a higher index leaves the status alone.
                If dgv.SelectedIndex = 0 Then
                    _Successfully = TB.Enumerations.ProcessEnum.Processing
                End If
                If dgv.Items.Count = 0 Then
                    StepIndex += 1
                    _Successfully = TB.Enumerations.ProcessEnum.Successfully
                End If
            Case 1
                Log("ExecuteCurrentSelectedRow")
                ExecuteCurrentSelectedRow()
            Case 2
                If dgv.SelectedIndex < dgv.Items.Count - 1 Then
                    Log("selecting next item")
                    dgv.SelectedIndex += 1
                    StepIndex = -1
                Else 'Ende
                    Log("last item selected. ending.")
                    ' Set when the last row has been handled. It stops the worker from being
                    ' restarted and leads to Finished.
                    isErrorOnAnyItems = True
                End If
        End Select
        If isErrorOnAnyItems = False Then
            StoryboardStep.RunWorkerAsync()
        Else
            Log("totally end of all items in the list")
            If _Successfully = TB.Enumerations.ProcessEnum.Processing Then
                _Successfully = TB.Enumerations.ProcessEnum.Successfully
            End If
            RaiseEvent Finished(Me, Successfully)
        End If
        StepIndex += 1
        UpdateDgv()
    End Sub

    Private Sub StackPanel2_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles StackPanel2.MouseLeftButtonDown
        ' The list can be restarted by clicking only in admin edit mode, and only when no step
        ' cycle is running.
        If AdminEdit = False Then Exit Sub
        If StoryboardStep.IsBusy = True Then Exit Sub
        Start()
    End Sub

    ''' <summary>
    ''' Orders entries by Index in ascending order. Equal indexes compare as equal.
    ''' </summary>
    Private Class clsListSorter
        Implements System.Collections.IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim x1 As MyLogEntry = CType(x, MyLogEntry)
            Dim y2 As MyLogEntry = CType(y, MyLogEntry)
            If x1.Index < y2.Index Then
                Return -1
            ElseIf x1.Index > y2.Index Then
                Return +1
            Else
                Return 0
            End If
        End Function
    End Class
End Class
