' Runs the installer's hardware-requirements page: a list of check entries is bound to a grid, and
' a timer advances one check per tick until every entry has a result. Each tick is handed to the
' WPF dispatcher, where UpdateStepAsync matches the shared step index against each entry's Index,
' runs that check and writes its outcome and log lines into the entry. The slow checks, the FLOPS
' counter and the fullscreen FPS window, are started once and then polled on later ticks by
' holding the step index back. Start begins the run, Cancel only sets a flag that the next tick
' acts on, and Successfully folds all entry results into the single outcome sent with the Finished
' event.
Imports System.IO
Imports System.Timers
Imports System.Windows
Imports RenroLia.TB.Math
Imports RenroLia.TB.Enumerations
Imports RenroLia.TB.SystemMain
Imports System.Management
Imports System.Windows.Threading

Public Class Computer_requirements
    Implements Install.IPage
    Public Event Finished(ByVal Sender As Object, ByVal Successfully As ProcessEnum) Implements Install.IPage.Finished

    ''' <summary>
    ''' Its Elapsed event fires on a worker thread, so the handler only queues the step onto the
    ''' dispatcher. Start sets the interval to 250 ms, replacing the 1.25 s set in the constructor.
    ''' </summary>
    Private WithEvents TimerNextStep As Timer
    ''' <summary>
    ''' Index of the check to run on the next tick, matched against each entry's Index. The polling
    ''' checks decrement it so that the increment at the end of the step leaves it unchanged and the
    ''' same check repeats.
    ''' </summary>
    Dim _StepIndex As Integer
    ''' <summary>
    ''' True while a step body executes; a tick that reaches UpdateStepAsync during that time
    ''' returns without doing anything.
    ''' </summary>
    Dim _IsRunning As Boolean

    ''' <summary>
    ''' Entries in grid order. The Index values 0 to 10 given in the constructor equal each entry's
    ''' position, which RefreshDgvAsync relies on when it selects a row by step index.
    ''' </summary>
    Private LLogs As New List(Of MyLogEntry)

    Dim LogScr1 As MyLogEntry
    Dim LogScr2 As MyLogEntry
    Dim LogCpu1 As MyLogEntry
    Dim LogCpu2 As MyLogEntry
    Dim LogMem1 As MyLogEntry
    Dim LogMem2 As MyLogEntry
    Dim LogGra1 As MyLogEntry
    Dim LogGra2 As MyLogEntry
    Dim LogHdd As MyLogEntry
    Dim LogPrt As MyLogEntry

    Dim LogCores As MyLogEntry

    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' Queued through Dispatcher.BeginInvoke so that both the grid refresh and the step logic run
    ''' on the UI thread.
    ''' </summary>
    Dim AsyncRefresh As New NoArgDelegate(AddressOf RefreshDgvAsync)
    Dim AsyncNextStep As New NoArgDelegate(AddressOf UpdateStepAsync)
    ''' <summary>
    ''' Set by Cancel, read on the next tick and cleared again by Start.
    ''' </summary>
    Dim _Cancel As Boolean = False

    ''' <summary>
    ''' Created by the first CPU step and kept afterwards, so the second CPU step reads the same
    ''' finished measurement instead of running another one.
    ''' </summary>
    Private WithEvents cFlop As clsGigaFlopCounter = Nothing
    ''' <summary>
    ''' Fullscreen FPS window, opened by the first graphics step and closed after the second
    ''' graphics step evaluates it, or on cancel.
    ''' </summary>
    Private WithEvents fGraphic As FullscreenTestFPS = Nothing

    Public Property Index As Integer Implements Install.IPage.Index

    Public Sub New()
        InitializeComponent()

        TimerNextStep = New Timer
        TimerNextStep.Interval = 1000 * 1.25
        _IsRunning = False

        LogScr1 = New MyLogEntry(0, "Screen resolution 1", "Test whether the screen meets the minimum requirements of " & Application.MinResolution1.ToString(), True)
        LogScr2 = New MyLogEntry(1, "Screen resolution 2", "Test whether the screen meets the minimum requirements of " & Application.MinResolution2.ToString(), False)
        LogMem1 = New MyLogEntry(2, "Memory 1", "Test whether the RAM meets the minimum requirements of total " & Application.MinRam1.ToString() & "MB", True)
        LogMem2 = New MyLogEntry(3, "Memory 2", "Test whether the RAM meets the recommended requirements of total " & Application.MinRam2.ToString() & "MB", False)
        LogHdd = New MyLogEntry(4, "Free disc space", "Free disc space of minimum " & Application.MinHdd.ToString() & "MB", True)
        LogPrt = New MyLogEntry(5, "Printer", "Test minimum of printers. => " & Application.MinPinter.ToString(), False)

        LogCpu1 = New MyLogEntry(6, "CPU speed 1", "Test whether the CPU meets the minimum requirements of single core " & Application.MinCpu1.ToString() & " GigaFLOPS (passive mode)", True)


        LogCpu2 = New MyLogEntry(7, "CPU speed 2", "Test whether the CPU meets the recommended requirements of dual core " & Application.MinCpu2.ToString() & " GigaFLOPS (passive mode)", False)


        LogGra1 = New MyLogEntry(8, "Graphic engine 1", "Test whether the graphic card meets the minimum requirements of " & Application.MinFps1.ToString() & "FPS using frontrenderer", True)
        LogGra2 = New MyLogEntry(9, "Graphic engine 2", "Test whether the graphic card meets the recommended requirements of " & Application.MinFps2.ToString() & "FPS using frontrenderer", False)

        LogCores = New MyLogEntry(10, "Cores", "Test how many CPU cores are available.")

        AddLog(LogScr1)
        AddLog(LogScr2)
        AddLog(LogMem1)
        AddLog(LogMem2)
        AddLog(LogHdd)
        AddLog(LogPrt)
        AddLog(LogCpu1)
        AddLog(LogCpu2)


        AddLog(LogGra1)
        AddLog(LogGra2)
        AddLog(LogCores)

        For Each Item In LLogs
            Item.Dgv = dgv
        Next

        ' LLogs is a plain List, which raises no change notifications, so later status changes
        ' reach the grid only through the explicit Items.Refresh in RefreshDgvAsync.
        dgv.DataContext = LLogs
    End Sub

    Private Sub AddLog(ByVal Log As MyLogEntry)
        LLogs.Add(Log)
    End Sub

    Private Sub TimerNextStep_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles TimerNextStep.Elapsed
        ' BeginInvoke queues the step and returns, so the timer thread never waits for a check.
        ' The timer keeps auto-resetting and keeps queueing further ticks.
        Application.Current.Dispatcher.BeginInvoke(AsyncNextStep)
    End Sub

    Private Sub UpdateStepAsync()
        If _IsRunning Then Exit Sub
        ' Cancelling stops the timer and closes the FPS window but does not raise Finished.
        If _Cancel Then
            _IsRunning = False
            TimerNextStep.Enabled = False
            If fGraphic IsNot Nothing Then
                fGraphic.Close()
                fGraphic = Nothing
            End If
            Exit Sub
        End If

        _IsRunning = True


        ' None stays the result while a polling check is still waiting. It is written into the
        ' entry below, so the row shows None until the check completes.
        Dim ProcessSucc As ProcessEnum = ProcessEnum.None
        Dim ProcessText As String = ""

        Dim Log As MyLogEntry = Nothing

        ' Queued from the dispatcher thread, so this refresh waits behind the current step.
        UpdateDgv()

        Try

            'ScreenResolution
            If _StepIndex = LogScr1.Index Or _StepIndex = LogScr2.Index Then
                Dim ReqRes As Size
                If _StepIndex = LogScr1.Index Then
                    ReqRes = Application.MinResolution1
                    Log = LogScr1
                Else
                    ReqRes = Application.MinResolution2
                    Log = LogScr2
                End If

                Log.Successfully = ProcessEnum.Processing
                Log.SetLog("Computer_requirements", "Screen check")
                ProcessSucc = ProcessEnum.Failed

                ' Passes if any single screen meets both the width and the height; every
                ' qualifying screen is logged, not only the largest.
                For Each Screen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                    If Screen.Bounds.Width >= ReqRes.Width And Screen.Bounds.Height >= ReqRes.Height Then
                        ProcessSucc = ProcessEnum.Successfully
                        Log.SetLog("Computer_requirements", "Best screen found with " & Screen.Bounds.Size.ToString())
                    End If
                Next
            End If


            'CPU
            If _StepIndex = LogCpu1.Index Or _StepIndex = LogCpu2.Index Then
                If _StepIndex = LogCpu1.Index Then

                    Log = LogCpu1
                Else

                    Log = LogCpu2
                End If

                Log.Successfully = ProcessEnum.Processing

                ' The first visit starts the counter. While it runs, each tick logs the current
                ' rate and holds the step index back so that this step repeats.
                If cFlop Is Nothing Then
                    Log.SetLog("Computer_requirements", "Start CPU check...")
                    cFlop = New clsGigaFlopCounter
                    cFlop.Start()

                    _StepIndex -= 1
                Else
                    If cFlop.IsRunning Then
                        Log.SetLog("Computer_requirements", "Flops: " & cFlop.Floating_Point_Operations_Per_Second)
                        _StepIndex -= 1
                    Else
                        ' The GigaFLOPS setting is scaled to FLOPS and back. For example, MinCpu1
                        ' = 2.5 gives Check 2,500,000,000 and CpuCheck 2.5; a measured
                        ' 3,100,000,000 FLOPS gives Found 3.1, which passes because the comparison
                        ' is strictly greater.
                        Dim Check As Long
                        If _StepIndex = LogCpu1.Index Then
                            Check = Application.MinCpu1 * 1E+09
                        Else
                            Check = Application.MinCpu2 * 1E+09
                        End If

                        Dim CpuCheck = Check / (1000 ^ 3)
                        Log.SetLog("Computer_requirements", "Needed " & CpuCheck.ToString("0.0") & "GigFlops/s")
                        Dim Found = cFlop.Floating_Point_Operations_Per_Second / (1000 ^ 3)
                        Log.SetLog("Computer_requirements", "check ended with " & Found.ToString("0.0") & "GigFlops/s")

                        If CpuCheck < Found Then
                            ProcessSucc = ProcessEnum.Successfully
                        Else

                            ProcessSucc = ProcessEnum.Failed
                        End If
                    End If
                End If
            End If

            'Memory
            If _StepIndex = LogMem1.Index Or _StepIndex = LogMem2.Index Then
                If _StepIndex = LogMem1.Index Then
                    Log = LogMem1
                Else
                    Log = LogMem2
                End If

                Log.Successfully = ProcessEnum.Processing

                Log.SetLog("Computer_requirements", "Check RAM...")

                ' The settings are in MB and are converted to bytes, so 2048 becomes
                ' 2,147,483,648. The check passes only when total physical memory is strictly
                ' larger.
                Dim Minimum As Long = Application.MinRam1
                If _StepIndex = LogMem2.Index Then Minimum = Application.MinRam2
                Minimum = Minimum * 1024 * 1024


                Dim OsTotalMemory As Long = clsMemoryHelper.TotalPhysical
                Log.SetLog("Computer_requirements", "Total available " & (OsTotalMemory / 1024 / 1024).ToString("0.0") & " MBytes")
                Log.SetLog("Computer_requirements", "Looking for " & (Minimum / 1024 / 1024).ToString("0.0") & "MB total RAM")

                If Minimum < OsTotalMemory Then
                    ProcessSucc = ProcessEnum.Successfully
                Else
                    ProcessSucc = ProcessEnum.Failed
                End If
            End If

            'Graphic
            If _StepIndex = LogGra1.Index Or _StepIndex = LogGra2.Index Then
                If _StepIndex = LogGra1.Index Then
                    Log = LogGra1
                Else
                    Log = LogGra2
                End If
                Log.Successfully = ProcessEnum.Processing

                ' Uses the same polling scheme as the CPU step. The second graphics step reuses
                ' the finished window and compares the same measured FPS against MinFps2.
                If fGraphic Is Nothing Then
                    Log.SetLog("Computer_requirements", "Start Graphic check...")

                    ' When MinFps1 is not positive, no window opens and both graphics steps pass,
                    ' because the second one also arrives here with fGraphic still Nothing.
                    If Application.MinFps1 > 0 Then
                        fGraphic = New FullscreenTestFPS
                        fGraphic.Show()
                        fGraphic.Start()

                        _StepIndex -= 1
                    Else
                        ProcessSucc = ProcessEnum.Successfully
                    End If
                Else
                    If fGraphic.IsRunning Then
                        Log.SetLog("Computer_requirements", "Graphic FPS: " & fGraphic.FPS)
                        _StepIndex -= 1

                    Else
                        Dim FPS As Single
                        FPS = Application.MinFps1
                        If _StepIndex = LogGra2.Index Then FPS = Application.MinFps2

                        Log.SetLog("Computer_requirements", "Needed " & FPS.ToString("0.0") & " Frames / second")
                        Dim Found = fGraphic.FPS

                        Log.SetLog("Computer_requirements", "check ended with " & Found.ToString("0.0") & " Frames / second")

                        If FPS < Found Then
                            ProcessSucc = ProcessEnum.Successfully
                        Else
                            ProcessSucc = ProcessEnum.Failed
                        End If
                    End If

                    ' Only the second graphics step closes the window, after the first step has
                    ' evaluated the same measurement.
                    If _StepIndex = LogGra2.Index Then
                        fGraphic.Close()
                        fGraphic = Nothing
                    End If
                End If
            End If

            'Drive
            If _StepIndex = LogHdd.Index Then
                Dim MinHDD As Long = Application.MinHdd
                ' -1 marks that no fixed, ready drive has been seen yet. If none is found it stays
                ' -1, and the check fails for any non-negative minimum.
                Dim BestHDD As Long = -1
                Dim AvailableHDD As Long

                Log = LogHdd
                Log.Successfully = ProcessEnum.Processing
                Log.SetLog("Computer_requirements", "Check for " & MinHDD & "MB free disk space")

                For Each d As DriveInfo In My.Computer.FileSystem.Drives
                    If d.DriveType = DriveType.Fixed AndAlso d.IsReady Then
                        AvailableHDD = d.AvailableFreeSpace
                        Log.SetLog("Computer_requirements", "Drive space - " & d.Name & ": " & (AvailableHDD / 1024 / 1024).ToString("0.0") & "MB")
                        ' Runs the five-second write/read benchmark on every qualifying drive, so
                        ' this step takes about five seconds per drive.
                        Dim HddStatus As String = CalculateHddPercormance(d)
                        Log.SetLog("Computer_requirements", "Drive speed - " & HddStatus)

                        ' Pumps pending window messages between drives so the UI can repaint
                        ' during this long step.
                        System.Windows.Forms.Application.DoEvents()

                        If BestHDD = -1 OrElse AvailableHDD > BestHDD Then
                            BestHDD = AvailableHDD
                        End If
                    End If
                Next

                Log.SetLog("Computer_requirements", "Best drive has " & (BestHDD / 1024 / 1024).ToString("0.0") & "MB free disk space")
                ' Compares in MB. For example, 10,737,418,240 free bytes is 10240 MB, which passes
                ' a MinHdd of 1000; an exact match fails.
                If MinHDD < (BestHDD / 1024 / 1024) Then
                    ProcessSucc = ProcessEnum.Successfully
                Else
                    ProcessSucc = ProcessEnum.Failed
                End If
            End If


            'Printer:
            If _StepIndex = LogPrt.Index Then
                Dim Min As Integer
                Dim sPrinterName As String

                Log = LogPrt
                Min = 0
                Log.Successfully = ProcessEnum.Processing
                Log.SetLog("Computer_requirements", "Listing printers...")

                ' Passes when the count of installed printers is at least MinPinter, so a minimum
                ' of 0 always passes.
                For Each sPrinterName In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                    Log.SetLog("Computer_requirements", "A) " & sPrinterName)
                    Min += 1
                Next
                Log.SetLog("Computer_requirements", Min & " printers found")

                If Min >= Application.MinPinter Then
                    ProcessSucc = ProcessEnum.Successfully
                Else
                    ProcessSucc = ProcessEnum.Failed
                End If
            End If

            'core:
            If _StepIndex = LogCores.Index Then
                Dim Min As Integer

                Log = LogCores
                Min = 0
                Log.Successfully = ProcessEnum.Processing
                Log.SetLog("Computer_requirements", "Listing CPU cores...")

                Dim cCpu As New CpuInformation

                Dim HCpus = cCpu.GetHardwareCpus
                Log.SetLog("Computer_requirements", "CPU physical available: " & HCpus.ToString)

                Dim VCpus = cCpu.GetAllVirtualCpus
                Log.SetLog("Computer_requirements", "CPU logical / virtual installed: " & VCpus.ToString)

                ' Equal physical and logical counts pass. More logical than physical cores, such
                ' as 4 physical and 8 logical, yields Exclamation rather than a failure.
                If VCpus = HCpus Then
                    ProcessSucc = ProcessEnum.Successfully
                Else
                    ProcessSucc = ProcessEnum.Exclamation
                End If
            End If

            'Write Results
            If Log IsNot Nothing Then
                Log.Successfully = ProcessSucc
                If Not Log.Necessary AndAlso Log.Successfully = ProcessEnum.Failed Then
                    'Set Exclamation Mark
                    Log.Successfully = ProcessEnum.Exclamation
                End If
            End If
        Catch ex As Exception
            ' An exception marks the entry Failed even when it is optional, because the downgrade
            ' above is skipped.
            ProcessText = "#Error in step " & _StepIndex.ToString() & ", " & ex.Message
            ProcessSucc = ProcessEnum.Failed

            If Log IsNot Nothing Then
                Log.Successfully = ProcessEnum.Failed
                Log.SetLog("Computer_requirements", ProcessText)
            End If

        End Try


        UpdateDgv()

        _StepIndex += 1

        ' Entries use indexes 0 to 10, so the tick at index 11 matches no check. Finished is
        ' raised once the index passes LLogs.Count, at 12, and carries the aggregate from
        ' Successfully.
        If _StepIndex > LLogs.Count Then
            TimerNextStep.Enabled = False
            RaiseEvent Finished(Me, Successfully)
        End If

        _IsRunning = False
    End Sub

    Private Function CalculateHddPercormance(ByVal drive As DriveInfo) As String
        ' Measures a drive's throughput by rewriting and reading back a test file for five
        ' seconds. It returns the drive name followed by the amount moved per five seconds, or by
        ' the exception text.
        Dim fHddInfo As String = drive.Name & ": "


        Dim count As Long = 0
        ' The appended timestamp makes the content differ between calls.
        Dim testRipple As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789" & vbCrLf & Date.Now.ToString()
        Try
            Dim d1 As Date = Date.Now
            Dim timeLimit As TimeSpan = TimeSpan.FromMilliseconds(5000)
            Dim DestinationFile As String = Path.GetRandomFileName()

            ' Writable locations are tried in order: the drive root, then Temp\ and Tmp\ under it,
            ' then a Tmp folder under AppPath(). If that last attempt fails, fInfo becomes Nothing
            ' and only the error message is returned.
            Dim fInfo As FileInfo = New FileInfo(Path.Combine(drive.Name, DestinationFile))
            Try
                My.Computer.FileSystem.WriteAllText(fInfo.FullName, testRipple, False)
            Catch ex As Exception
                fInfo = New FileInfo(Path.Combine(drive.Name, "Temp\" & DestinationFile))
                Try
                    fInfo.Directory.Create()
                    My.Computer.FileSystem.WriteAllText(fInfo.FullName, testRipple, False)
                Catch ex2 As Exception
                    fInfo = New FileInfo(Path.Combine(drive.Name, "Tmp\" & DestinationFile))
                    Try
                        fInfo.Directory.Create()
                        My.Computer.FileSystem.WriteAllText(fInfo.FullName, testRipple, False)
                    Catch ex3 As Exception
                        ' The AppPath() fallback is tried only when the drive's Tmp folder path
                        ' starts with the drive name; otherwise the third error is appended.
                        If fInfo.Directory.FullName.StartsWith(drive.Name) Then
                            fInfo = New FileInfo(AppPath() & "Tmp\" & DestinationFile)
                            Try
                                fInfo.Directory.Create()
                                My.Computer.FileSystem.WriteAllText(fInfo.FullName, testRipple, False)
                            Catch ex4 As Exception
                                fHddInfo &= ex4.Message
                                fInfo = Nothing
                            End Try
                        Else
                            fHddInfo &= ex3.Message
                        End If

                    End Try
                End Try
            End Try

            If fInfo IsNot Nothing Then
                ' Each pass rewrites the whole file as UTF-16 and reads it back, counting one
                ' round trip. The five-second limit ends the loop.
                Do While Date.Now.Subtract(d1) <= timeLimit
                    My.Computer.FileSystem.WriteAllText(fInfo.FullName, testRipple, False, System.Text.Encoding.Unicode)
                    System.Threading.Thread.Sleep(1)
                    fInfo.Refresh()
                    Dim outputRipple As String = My.Computer.FileSystem.ReadAllText(fInfo.FullName, System.Text.Encoding.Unicode)

                    count += 1
                Loop
                fInfo.Delete()
            End If
        Catch ex As Exception
            fHddInfo &= ex.Message
        End Try

        ' The throughput figure is round trips times the string's character count. For example,
        ' 1000 round trips of a 650-character string give 650,000 for BytesToKbMbGb.
        If count > 0 Then fHddInfo &= BytesToKbMbGb(count * testRipple.Length) & " /5s"

        Return fHddInfo
    End Function

    Private Sub RefreshDgvAsync()
        Try
            ' Any exception from selecting the row is swallowed, so the refresh below still runs.
            dgv.SelectedIndex = _StepIndex
        Catch ex As Exception
        End Try

        dgv.Items.Refresh()
    End Sub

    Private Sub UpdateDgv()
        Application.Current.Dispatcher.BeginInvoke(AsyncRefresh)
    End Sub

    Public Sub Cancel() Implements Install.IPage.Cancel
        ' Only raises the flag; the timer keeps ticking until the next queued step sees it.
        _Cancel = True
    End Sub

    Public Sub Start() Implements Install.IPage.Start
        ' Resets the flag and the step index, then ticks every 250 ms. Results left in the entries
        ' from an earlier run are not cleared here.
        _Cancel = False
        _StepIndex = 0
        TimerNextStep.Interval = 250
        TimerNextStep.Enabled = True
    End Sub

    Public ReadOnly Property Successfully As TB.Enumerations.ProcessEnum Implements Install.IPage.Successfully
        Get
            ' Starts at Successfully. Any entry that is not Successfully, including None or
            ' Processing, lowers it to Exclamation, and any Failed entry makes it Failed for good.
            ' For example, Successfully, Exclamation, Successfully gives Exclamation; Exclamation,
            ' Failed, Successfully gives Failed.
            Dim ret As ProcessEnum
            ret = ProcessEnum.Successfully

            For i As Integer = 0 To LLogs.Count - 1
                If ret = ProcessEnum.Successfully AndAlso LLogs(i).Successfully <> ProcessEnum.Successfully Then
                    ret = ProcessEnum.Exclamation
                End If
                If LLogs(i).Successfully = ProcessEnum.Failed Then
                    ret = ProcessEnum.Failed
                End If
            Next

            Return ret
        End Get
    End Property

    Private Sub cFlop_Finished(Floating_Point_Operations_Per_Second As Long) Handles cFlop.Finished

    End Sub

    Private Sub fGraphic_Finished(FPS As Single) Handles fGraphic.Finished

    End Sub
End Class
