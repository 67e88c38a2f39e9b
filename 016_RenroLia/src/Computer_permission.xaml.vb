' Runs an installer page that checks, one step per timer tick, whether the process can write and
' read files in the temp, program files, document, Windows and system folders, write and read back
' a registry value under HKEY_CURRENT_USER, and read a file in the application folder. Start
' resets the step index and enables a System.Timers.Timer. Each Elapsed event queues
' UpdateStepAsync on the WPF dispatcher, which runs the step for the current index, records the
' outcome on the matching MyLogEntry shown in the grid, and advances the index. The Successfully
' property combines all entry results into one value. That value decides whether the last step
' offers a restart and is passed with Finished once the index passes the entry count.
Imports RenroLia.TB.Enumerations
Imports RenroLia.TB.SystemMain
Imports System.Windows
Imports System.Windows.Threading
Imports System.Timers
Imports Microsoft.Win32

Partial Public Class Computer_permission
    Implements Install.IPage

    ''' <summary>
    ''' Raised from UpdateStepAsync when the step index moves past the last entry, carrying the
    ''' combined value from Successfully; it is not raised after Cancel.
    ''' </summary>
    Public Event Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum) Implements Install.IPage.Finished

    ''' <summary>
    ''' Elapsed fires on a thread-pool thread, so its handler only queues work on the dispatcher.
    ''' </summary>
    Private WithEvents TimerNextStep As Timers.Timer
    ''' <summary>
    ''' Zero is a warm-up tick that matches no step, 1 to 8 select Log1 to Log8, and any value above
    ''' LLogs.Count ends the run.
    ''' </summary>
    Private _StepIndex As Integer
    ''' <summary>
    ''' Set while a step is being handled, so a tick that arrives before the previous one returns is
    ''' dropped instead of running a step twice.
    ''' </summary>
    Private _IsRunning As Boolean
    ''' <summary>
    ''' The order of this list fixes the grid rows, so row n-1 shows step n; RefreshDgvAsync relies
    ''' on that to select the current row.
    ''' </summary>
    Private LLogs As New Generic.List(Of MyLogEntry)
    Private Log1 As MyLogEntry
    Private Log2 As MyLogEntry
    Private Log3 As MyLogEntry
    Private Log4 As MyLogEntry
    Private Log5 As MyLogEntry
    Private Log6 As MyLogEntry
    Private Log7 As MyLogEntry
    Private Log8 As MyLogEntry


    Private Delegate Sub NoArgDelegate()
    Private AsyncRefresh As NoArgDelegate = AddressOf RefreshDgvAsync
    Private AsyncNextStep As NoArgDelegate = AddressOf UpdateStepAsync


    Private _Cancel As Boolean = False
    Private fRestarterWnd As RestartAppliactionRequest

    Public Property Index As Integer Implements Install.IPage.Index

    Public Sub New()
        InitializeComponent()
        TimerNextStep = New Timers.Timer
        TimerNextStep.Interval = 1250
        _IsRunning = False

        Log1 = New MyLogEntry(1, "Temp", "Check temp directory", True)
        Log2 = New MyLogEntry(2, "Program folder", "Check access to the program directory to install", True)
        Log3 = New MyLogEntry(3, "User folder", "Check user directory", True)
        Log4 = New MyLogEntry(4, "Windows", "Check access to the Windows directory to install", True)
        Log5 = New MyLogEntry(5, "System32", "Check access to the System32 directory", True)
        Log6 = New MyLogEntry(6, "Registry", "Check access to the registry", True)
        Log7 = New MyLogEntry(7, "Current folder", "Check read permission of the current folder", True)
        Log8 = New MyLogEntry(8, "Restart installer", "Restart application with admin permission", False)

        AddLog(Log1)
        AddLog(Log2)
        AddLog(Log3)
        AddLog(Log4)
        AddLog(Log5)
        AddLog(Log6)
        AddLog(Log7)
        AddLog(Log8)

        For Each Log As MyLogEntry In LLogs
            Log.Dgv = dgv
        Next
        ' The grid binds to a plain list that raises no change notifications, so updates only
        ' appear when RefreshDgvAsync calls Items.Refresh.
        dgv.DataContext = LLogs

    End Sub

    Private Sub AddLog(Log As MyLogEntry)
        LLogs.Add(Log)
    End Sub

    ''' <summary>
    ''' BeginInvoke returns at once, and UpdateStepAsync then runs on the UI thread, where the grid
    ''' and the restart window can be touched.
    ''' </summary>
    Private Sub TimerNextStep_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles TimerNextStep.Elapsed
        Application.Current.Dispatcher.BeginInvoke(AsyncNextStep)
    End Sub
    Private Sub UpdateStepAsync()
        If _IsRunning Then
            Exit Sub
        End If

        ' A cancelled run stops the timer without advancing the index or raising Finished; Start
        ' must be called to run again from step 0.
        If _Cancel Then
            _IsRunning = False
            TimerNextStep.Enabled = False
            Exit Sub
        End If

        _IsRunning = True


        Dim StepResult As ProcessEnum = ProcessEnum.None
        Dim ErrorStr As String = ""
        Dim Log As MyLogEntry = Nothing

        UpdateDgv()
        Try
            ' For index 0 or anything past 8 no case matches, so Log stays Nothing and the tick
            ' only advances the index.
            Select Case _StepIndex
                Case 1
                    Log = Log1
                Case 2
                    Log = Log2
                Case 3
                    Log = Log3
                Case 4
                    Log = Log4
                Case 5
                    Log = Log5
                Case 6
                    Log = Log6
                Case 7
                    Log = Log7
                Case 8
                    Log = Log8
            End Select
        Catch ex As Exception
            ErrorStr = "#Error in step " & _StepIndex.ToString & ", " & ex.Message
            StepResult = ProcessEnum.Failed
            If Log IsNot Nothing Then
                Log.Successfully = ProcessEnum.Failed
                Log.SetLog("Computer_permission", ErrorStr)
            End If
        End Try
        If Log IsNot Nothing Then

            ' The final value is written from StepResult at the end, so a case that leaves
            ' StepResult at None leaves the row at None.
            Log.Successfully = ProcessEnum.Processing
            Log.SetLog("Computer_permission", "Starting " & Now.ToString)

            Try

                Select Case _StepIndex

                    ' FileTest writes, reads and deletes Test.txt in the folder. Any exception it
                    ' throws lands in the outer Catch and marks the step Failed, so the success
                    ' message is reached only when every file operation worked.
                    Case 1
                        Dim di As New IO.DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.Temp)
                        Log.SetLog("Computer_permission", "Directory: " & di.FullName)
                        Dim fi As New IO.FileInfo(IO.Path.Combine(di.FullName, "Test.txt"))
                        FileTest(fi, Log)
                        Log.SetLog("Computer_permission", "Temp directory is working!")
                        StepResult = ProcessEnum.Successfully

                    Case 2
                        Dim di As New IO.DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.ProgramFiles)
                        Log.SetLog("Computer_permission", "Directory: " & di.FullName)
                        Dim fi As New IO.FileInfo(IO.Path.Combine(di.FullName, "Test.txt"))
                        FileTest(fi, Log)
                        Log.SetLog("Computer_permission", "Program files directory is working!")
                        StepResult = ProcessEnum.Successfully

                    Case 3
                        Dim di As New IO.DirectoryInfo(modSystem.DocumentPath)
                        Log.SetLog("Computer_permission", "Directory: " & di.FullName)
                        Dim fi As New IO.FileInfo(IO.Path.Combine(di.FullName, "Test.txt"))
                        FileTest(fi, Log)
                        Log.SetLog("Computer_permission", "Document directory is working!")
                        StepResult = ProcessEnum.Successfully

                    Case 4
                        Dim di As New IO.DirectoryInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.Windows))
                        Log.SetLog("Computer_permission", "Directory: " & di.FullName)
                        Dim fi As New IO.FileInfo(IO.Path.Combine(di.FullName, "Test.txt"))
                        FileTest(fi, Log)
                        Log.SetLog("Computer_permission", "Windows directory is working!")
                        StepResult = ProcessEnum.Successfully

                    Case 5
                        Dim di As New IO.DirectoryInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.System))
                        Log.SetLog("Computer_permission", "Directory: " & di.FullName)
                        Dim fi As New IO.FileInfo(IO.Path.Combine(di.FullName, "Test.txt"))
                        FileTest(fi, Log)
                        Log.SetLog("Computer_permission", "System directory is working!")
                        StepResult = ProcessEnum.Successfully

                    Case 6
                        Try
                            Dim ValueStr = ".dummy1"
                            Log.SetLog("Computer_permission", "Saving registry key 'HKEY_CURRENT_USER\software\classes\.dummy1'")
                            Registry.SetValue("HKEY_CURRENT_USER\software\classes\.dummy1", "Dummy", ValueStr)
                            Log.SetLog("Computer_permission", "Loading registry key 'HKEY_CURRENT_USER\software\classes\.dummy1'")
                            ' GetValue returns the default "error" when the value name is missing,
                            ' so only a string equal to ValueStr counts as working.
                            Dim val = Registry.GetValue("HKEY_CURRENT_USER\software\classes\.dummy1", "Dummy", "error")
                            If TypeOf val Is String AndAlso CStr(val) = ValueStr Then
                                Log.SetLog("Computer_permission", "Registry access is working!")
                                StepResult = ProcessEnum.Successfully
                            Else
                                Log.SetLog("Computer_permission", "Registry access isnot working! Source = " & ValueStr & " result is " & val.ToString)
                                StepResult = ProcessEnum.Failed
                            End If
                        Catch ex As Exception
                            Log.SetLog("Computer_permission", "#Error in step " & _StepIndex.ToString & ", " & ex.Message)
                            StepResult = ProcessEnum.Failed
                        End Try

                    Case 7
                        Dim di As New IO.DirectoryInfo(modSystem.AppPath)
                        Log.SetLog("Computer_permission", "Directory: " & di.FullName)
                        ' Only the first file from GetFiles is read, and its text is discarded. If
                        ' the folder has no files, StepResult stays None, which makes Successfully
                        ' report at best Exclamation.
                        For Each FI As IO.FileInfo In di.GetFiles
                            Try
                                Dim ReadStr As String = My.Computer.FileSystem.ReadAllText(FI.FullName, System.Text.Encoding.Unicode)
                                Log.SetLog("Computer_permission", "AppPath read permission tested successfully: " & di.FullName)
                                StepResult = ProcessEnum.Successfully
                            Catch ex As Exception
                                Log.SetLog("Computer_permission", "#Error while reading from AppPath: " & di.FullName)
                                StepResult = ProcessEnum.Failed
                            End Try
                            Exit For
                        Next

                    Case 8
                        ' The entry is set to Successfully first so that it does not lower the
                        ' combined value checked next; only a Failed entry from an earlier step
                        ' leads to the restart offer.
                        Log.Successfully = ProcessEnum.Successfully
                        If Successfully = ProcessEnum.Failed Then
                            ' The window is created once and shown modeless, so ticks keep
                            ' arriving while it is open.
                            If fRestarterWnd Is Nothing Then
                                fRestarterWnd = New RestartAppliactionRequest
                                AddHandler fRestarterWnd.OnAnswer, AddressOf fRestarterWnd_OnAnswer

                                fRestarterWnd.Show()
                            End If
                            ' While the question is still unanswered, decrementing here cancels
                            ' the increment at the end of the method: index 8 becomes 7 and then 8
                            ' again. Each tick therefore re-enters step 8 and brings the window
                            ' forward until fRestarterWnd_OnAnswer moves the index on.
                            If fRestarterWnd.Answer = RestartAppliactionRequest.AnswerEnum.UnKnown Then
                                _StepIndex -= 1
                                fRestarterWnd.Activate()
                            End If
                        Else
                            StepResult = ProcessEnum.Successfully
                        End If


                End Select


            Catch ex As Exception
                ErrorStr = "#Error in step " & _StepIndex.ToString & ", " & ex.Message
                StepResult = ProcessEnum.Failed
                If Log IsNot Nothing Then
                    Log.Successfully = ProcessEnum.Failed
                    Log.SetLog("Computer_permission", ErrorStr)
                End If
            End Try

            ' Replaces both Processing and any Failed set in the Catch with the step's own result.
            Log.Successfully = StepResult

        End If

        ' After step 8 the index becomes 9, which exceeds the eight entries; the timer is disabled
        ' before Finished is raised.
        _StepIndex += 1
        If _StepIndex > LLogs.Count Then
            TimerNextStep.Enabled = False
            RaiseEvent Finished(Me, Successfully)
        End If

        _IsRunning = False
    End Sub


    Private Sub RefreshDgvAsync()
        Try
            ' On the warm-up tick this is -1, which clears the selection; errors here are
            ' swallowed so the refresh still happens.
            dgv.SelectedIndex = _StepIndex - 1
        Catch ex As Exception
        End Try
        dgv.Items.Refresh()
    End Sub

    Private Sub UpdateDgv()
        ' Invoke is synchronous, so when called from UpdateStepAsync on the UI thread the grid is
        ' refreshed before the step starts.
        Application.Current.Dispatcher.Invoke(AsyncRefresh)
    End Sub

    Private Sub FileTest(fi As IO.FileInfo, Log As MyLogEntry)
        Log.SetLog("Computer_permission", "Filename: " & fi.FullName)
        ' Remembered so that only a folder created here is removed afterwards.
        Dim DirExists = fi.Directory.Exists
        If Not DirExists Then
            fi.Directory.Create()
        End If
        Dim WriteCount = 1024
        Log.SetLog("Computer_permission", "Start writing " & WriteCount.ToString & " Characters...")
        Dim fs As IO.FileStream = IO.File.OpenWrite(fi.FullName)
        Try
            For i = 1 To WriteCount
                ' Each character from 1 to 1024 encodes to two UTF-16 bytes, but only the first
                ' (low) byte is written, giving 1024 bytes. For example, ChrW(1) gives 01 00 and
                ' writes 01, and ChrW(256) gives 00 01 and writes 00.
                fs.Write(System.Text.Encoding.Unicode.GetBytes(ChrW(i)), 0, 1)
            Next
        Finally
            fs.Close()
        End Try
        Log.SetLog("Computer_permission", "End writing.")


        Log.SetLog("Computer_permission", "Start reading " & WriteCount.ToString & " Characters...")
        Dim fs2 As IO.FileStream = IO.File.OpenRead(fi.FullName)
        Try
            Dim bytes(0) As Byte
            ' Reads one byte at a time up to the file length and discards the data; only the read
            ' calls themselves are being tested.
            For pos = 0 To fs2.Length - 1
                fs2.Read(bytes, 0, 1)
            Next
        Finally
            fs2.Close()
        End Try
        Log.SetLog("Computer_permission", "End reading.")

        fi.Delete()
        If Not DirExists Then
            fi.Directory.Delete()
        End If
    End Sub

    Public Sub Cancel() Implements Install.IPage.Cancel
        _Cancel = True
    End Sub

    Public Sub Start() Implements Install.IPage.Start
        _Cancel = False
        _StepIndex = 0
        ' Ticks at 250 ms instead of the 1250 ms set in the constructor.
        TimerNextStep.Interval = 250
        TimerNextStep.Enabled = True
    End Sub

    Public ReadOnly Property Successfully As ProcessEnum Implements Install.IPage.Successfully
        Get
            ' Any non-successful entry lowers the result to Exclamation, and any Failed entry sets
            ' Failed, which later entries cannot undo. Example: Successfully, None, Failed gives
            ' Exclamation after the second entry and Failed from the third.
            Dim Result As ProcessEnum = ProcessEnum.Successfully
            For i = 0 To LLogs.Count - 1
                If Result = ProcessEnum.Successfully AndAlso LLogs(i).Successfully <> ProcessEnum.Successfully Then
                    Result = ProcessEnum.Exclamation
                End If
                If LLogs(i).Successfully = ProcessEnum.Failed Then
                    Result = ProcessEnum.Failed
                End If
            Next
            Return Result
        End Get
    End Property

    Private Sub fRestarterWnd_OnAnswer(Answer As RestartAppliactionRequest.AnswerEnum)
        RemoveHandler fRestarterWnd.OnAnswer, AddressOf fRestarterWnd_OnAnswer
        ' A No or missing answer moves the index from 8 to 9. The next tick matches no step and
        ' adds one more, reaching 10, which ends the run.
        If Answer = RestartAppliactionRequest.AnswerEnum.No Or Answer = RestartAppliactionRequest.AnswerEnum.UnKnown Then
            _StepIndex += 1
        Else
            Dim Batch As New ucBatcher()
            Dim fi As IO.FileInfo = New IO.FileInfo(modSystem.ExecutingApplicationPath)
            Dim CommandLine As String = System.Environment.CommandLine
            Dim NewCommandLine As String = """" & fi.FullName & """" & " /" & CommandLine
            ' When the command line holds no drive-qualified path, it is replaced by the quoted
            ' full path of the executing application followed by " /" and the old command line.
            If Not CommandLine.Contains(":\") Then CommandLine = NewCommandLine
            Dim psi As System.Diagnostics.ProcessStartInfo = Nothing
            ' When the relaunch with /autostart=1 succeeds, the current process is killed at once,
            ' so nothing after this runs.
            If Batch.ExecuteFile(CommandLine & " /autostart=1", False, psi) Then
                Log8.SetLog("Restart installer", "successfully: " & CommandLine)
                Process.GetCurrentProcess.Kill()


            Else
                Log8.SetLog("Restart installer", "failed: " & CommandLine)

            End If

            _StepIndex += 1

        End If
        fRestarterWnd.Close()
        ' Clearing the field lets a later pass through step 8 create a fresh window.
        fRestarterWnd = Nothing
    End Sub

End Class
