' Copies a source folder tree into a destination folder as a WPF user control, then optionally
' creates Start menu and desktop shortcuts and an uninstaller, and reports the outcome through
' Finished. StartCopy arms TimerStart, whose tick waits until the first LayoutUpdated has set
' _MyLoad before DoCopyApplication runs. DoCopyApplication optionally recycles the existing
' destination, then walks the tree with RekursiveCopy, starting one FileCopy.Copy per file and
' tracking it in LCopies. TimerCheckEnd then polls CheckEnd, which prunes LCopies until it is
' empty before it picks the shortcut target and raises Finished. Successfully is shared state: it
' is Processing during the run, CheckFileAfter downgrades it when a target file is missing, and
' CheckEnd resolves it.
Imports System.IO
Imports FileCopy
Imports System.Text

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class ucCopy
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged

    Dim L As New List(Of FileInfo)
    ''' <summary>
    ''' Set by the first LayoutUpdated and cleared on Unloaded; TimerStart ticks do nothing while it
    ''' is False.
    ''' </summary>
    Dim _MyLoad As Boolean

    ''' <summary>
    ''' Lets AddProgress be called synchronously through the progress bar's Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub ProgressDelegate(fi As FileInfo)

    ''' <summary>
    ''' Raised by CheckEnd when all copies are settled, or by TimerStart_Tick when DoCopyApplication
    ''' throws; carries the final Successfully value.
    ''' </summary>
    Public Event Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum)

    Dim _FileCount As Integer
    ''' <summary>
    ''' Expected total number of files; AddProgress uses it for a percentage only when it is greater
    ''' than 1.
    ''' </summary>
    Public WriteOnly Property FileCount As Integer
        Set(value As Integer)
            _FileCount = value
        End Set
    End Property

    ''' <summary>
    ''' Delays the copy start until layout has happened; created with a 1250 ms interval in the
    ''' constructor.
    ''' </summary>
    Private WithEvents TimerStart As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Polls CheckEnd every 1250 ms after DoCopyApplication until no started copy is outstanding.
    ''' </summary>
    Private WithEvents TimerCheckEnd As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Incremented for every source file visited, including skipped ones, and shown as the "files
    ''' copied" total.
    ''' </summary>
    Dim Count As Integer = 0
    Public Successfully As TB.Enumerations.ProcessEnum

    ''' <summary>
    ''' Set by CancelCopy and cleared by StartCopy; CheckEnd stops polling as soon as it sees True.
    ''' </summary>
    Dim _Canceld As Boolean = False

    ''' <summary>
    ''' Time of the last DoEvents call, so RekursiveCopy pumps messages at most about once per
    ''' second.
    ''' </summary>
    Dim DoEvDate As DateTime = Now

    Dim AccessDeleteErrorCount As Integer
    ''' <summary>
    ''' Copies that have been started and not yet confirmed; entries leave through fc_Completed,
    ''' fc_Failed or CleanLCopies, and CheckEnd waits until the list is empty.
    ''' </summary>
    Dim LCopies As New List(Of FileCopy.Copy)
    ''' <summary>
    ''' Kept so that CheckEnd can scan the destination's top-level files after the copy.
    ''' </summary>
    Dim _diDst As DirectoryInfo = Nothing

    Dim _KeepExistingOverjumpCount As Integer = 0

    ''' <summary>
    ''' Counts files left untouched because KeepExisting is on and no MustOverWrite entry matched;
    ''' raises PropertyChanged so bound UI updates.
    ''' </summary>
    Public Property KeepExistingOverjumpCount As Integer
        Get
            Return _KeepExistingOverjumpCount
        End Get
        Set(value As Integer)
            If _KeepExistingOverjumpCount <> value Then
                _KeepExistingOverjumpCount = value
                RaisePropertyChanged("KeepExistingOverjumpCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stopping TimerStart keeps a pending start from running; copies already started keep going,
    ''' but the next CheckEnd tick stops polling without raising Finished.
    ''' </summary>
    Public Sub CancelCopy()
        txtCanceled.Visibility = Visibility.Visible

        TimerStart.Stop()
        _Canceld = True
    End Sub

    ''' <summary>
    ''' Reads the resolved paths from txtSrc1 and txtDst1, which the TextChanged handlers fill in
    ''' from the placeholder text.
    ''' </summary>
    Private Sub DoCopyApplication()
        Dim sSrc As String = txtSrc1.Text
        Dim sDst As String = txtDst1.Text

        Dim diSrc As New DirectoryInfo(sSrc)
        Dim diDst As New DirectoryInfo(sDst)

        Try
            If diDst.Exists Then
                ' With KeepExisting off and AutoCleanApplicationFolder set to 1, the whole
                ' existing destination goes to the recycle bin, so no stale files from an earlier
                ' install remain.
                If KeepExisting = False Then
                    If Application.AutoCleanApplicationFolder = 1 Then
                        Application.Log("ucCopy", "AutoCleanApplicationFolder: " & diDst.FullName)
                        My.Computer.FileSystem.DeleteDirectory(diDst.FullName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                        Application.Log("ucCopy", "AutoCleanApplicationFolder: Trashed to recycle bin. ")
                    End If
                End If
            End If
            ' DirectoryInfo caches Exists, so it is refreshed after the delete and again after
            ' creation.
            diDst.Refresh()

            TB.FileSystem.CreateDirectories(diDst)
            diDst.Refresh()
        Catch ex As Exception
            Application.Log("ucCopy", "#Error in AutoCleanApplicationFolder: " & diDst.FullName & ", " & ex.Message)
        End Try

        ' Creates the destination and any missing parents; the first argument is used only in the
        ' log text.
        CreateDirectories(diSrc, diDst)

        ' The bar stays indeterminate until CheckEnd turns it off, even though AddProgress sets
        ' its value meanwhile.
        Progressbar1.IsIndeterminate = True
        Successfully = TB.Enumerations.ProcessEnum.Processing

        _diDst = diDst

        txtCurrentFile1.Text = "Processing"

        KeepExistingOverjumpCount = 0

        ' RekursiveCopy only starts asynchronous copies; if it throws, the run is marked Failed,
        ' but the end check still runs so that Finished is raised.
        Try
            RekursiveCopy(diSrc, diSrc, diDst)
        Catch ex As Exception
            Application.Log("#Error:ucCopy:DoCopyApplication:ex:", ex.Message)
            Successfully = TB.Enumerations.ProcessEnum.Failed
        End Try

        TimerCheckEnd.Start()
    End Sub

    ''' <summary>
    ''' Walks the list by index and steps back one after each removal, so the element that shifts
    ''' into slot i is not skipped. An entry is dropped when it is Nothing or when its source and
    ''' destination lengths are equal. For example, a 5000-byte source against a 4096-byte
    ''' destination stays in the list. Any exception, such as a destination that is not there yet,
    ''' keeps the entry.
    ''' </summary>
    Private Sub CleanLCopies()
        Dim i As Integer
        While (i <= LCopies.Count - 1)
            Dim Remove As Boolean = False
            If LCopies(i) Is Nothing Then Remove = True
            If Remove = False Then
                Try
                    CurrentFileName = "LOCK: " & LCopies(i)._fiDst.FullName
                    Application.Log("ucCopy:CleanLCopies:LOCK:", LCopies(i)._fiDst.FullName)
                    If LCopies(i)._fiSrc.Length = LCopies(i)._fiDst.Length Then
                        Application.Log("ucCopy:CleanLCopies:LOCK-REMOVE:", LCopies(i)._fiDst.Length.ToString & " BYTES")
                        Remove = True
                    End If
                Catch ex As Exception
                End Try
            End If

            If Remove = True Then
                LCopies.RemoveAt(i)
                i -= 1
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Runs on every TimerCheckEnd tick and finishes the run only once no copy is outstanding.
    ''' </summary>
    Private Sub CheckEnd()
        If _Canceld = True Then
            TimerCheckEnd.Stop()
            Exit Sub
        End If

        CleanLCopies()

        ' Copies are still pending, so polling continues and the final steps wait.
        If LCopies.Count > 0 Then
            TimerCheckEnd.Start()
            Exit Sub
        End If

        ' Only Processing becomes Successfully; an Exclamation or Failed set earlier by
        ' CheckFileAfter or DoCopyApplication is kept.
        If _Canceld = False Then
            If Successfully = TB.Enumerations.ProcessEnum.Processing Then Successfully = TB.Enumerations.ProcessEnum.Successfully
        Else
            Successfully = TB.Enumerations.ProcessEnum.Aborted
        End If

        Dim fiApp As FileInfo = Nothing
        Dim fi_mainstart As FileInfo = Nothing

        ' Only top-level destination files are scanned; each one moves the progress display and is
        ' a candidate shortcut target.
        For Each fi As FileInfo In _diDst.GetFiles()
            Progressbar1.Dispatcher.Invoke(New ProgressDelegate(AddressOf AddProgress), DispatcherPriority.Loaded, New Object() {fi})

            If MakeShortCut Then
                If fi.Name = Application.MainApplicationExeName Then fi_mainstart = fi
                ' The first .exe found is taken. A name containing "main" replaces a non-"main"
                ' choice or a smaller "main" one, and "start" works the same way. Traced in file
                ' order, setup.exe, main.exe, start.exe ends with start.exe. With app.exe then
                ' tool.exe, app.exe stays chosen.
                If fi.Extension.ToLower = ".exe" Then
                    Dim NewFiExe As Boolean = False
                    If fiApp Is Nothing Then
                        NewFiExe = True
                    End If

                    If fi.Name.ToLower.Contains("main") Then
                        If fiApp IsNot Nothing AndAlso fiApp.Name.ToLower.Contains("main") Then
                            If fiApp.Length < fi.Length Then NewFiExe = True
                        Else
                            NewFiExe = True
                        End If
                    End If
                    If fi.Name.ToLower.Contains("start") Then
                        If (fiApp IsNot Nothing) AndAlso (fiApp.Name.ToLower.Contains("start")) Then
                            If fiApp.Length < fi.Length Then NewFiExe = True
                        Else
                            NewFiExe = True
                        End If
                    End If

                    If NewFiExe Then fiApp = fi
                End If
            End If
        Next

        If MakeShortCut Then

            ' A file named exactly MainApplicationExeName overrides the name heuristic.
            If fi_mainstart IsNot Nothing Then fiApp = fi_mainstart


            ' MainApplicationExe is assigned only here; the two shortcuts differ only in their
            ' target folder, and AllUsersDestination > 0 selects the all-users variant.
            If Application.MainApplicationExeName IsNot Nothing AndAlso fiApp IsNot Nothing Then
                Application.MainApplicationExe = fiApp
                Dim ApplicationName As String = Application.ApplicationName
                Dim ApplicationDescription As String = Application.ApplicationDescription

                Dim fiCopy As FileInfo = TB.FileSystem.CreateShortCutFile(Application.MainApplicationExe, ApplicationName, TB.FileSystem.ShortCutEnum.toStartMenuProgramsFolder, ApplicationDescription, Application.AllUsersDestination > 0)
                Application.Log("ucCopy:MakeShortCut", "fiSrc: " & Application.MainApplicationExe.FullName & ", fiDst: " & fiCopy.FullName)

                fiCopy = TB.FileSystem.CreateShortCutFile(Application.MainApplicationExe, ApplicationName, TB.FileSystem.ShortCutEnum.toDesktop, ApplicationDescription, Application.AllUsersDestination > 0)
                Application.Log("ucCopy:MakeShortCut", "fiSrc: " & Application.MainApplicationExe.FullName & ", fiDst: " & fiCopy.FullName)
            End If

        End If

        ' Needs both the MakeUninstall property and CreateUninstaller = 1; the uninstaller is
        ' registered with the main executable's folder as the install location, and any error is
        ' logged with extra diagnostics.
        If MakeUninstall = True And Application.CreateUninstaller = 1 Then
            Try
                Application.Log("ucCopy:MakeUninstall", Application.ApplicationName & ", " & Application.MainApplicationExe.Directory.FullName)
                If Application.MainApplicationExe Is Nothing Then
                    Application.Log("Application.MainApplicationExe", "NOTHING")
                Else
                    Application.Log("Application.MainApplicationExe", Application.MainApplicationExe.FullName)
                End If
                Dim clsUninst As clsUninstaller = New clsUninstaller(Application.ApplicationName, Application.MainApplicationExe.Directory.FullName, Application.ApplicationVersion, Application.CompanyName, Application.MainApplicationExe.FullName, Application.ApplicationDescription, Application.Website)
                clsUninst.CreateUninstall()
            Catch ex As Exception
                Application.Log("ucCopy:MakeUninstall", "#ERROR 190:" & ex.Message)
                Application.Log("ucCopy:MakeUninstall", "#ERROR 191: ApplicationName" & String.IsNullOrEmpty(Application.ApplicationName).ToString)
                Application.Log("ucCopy:MakeUninstall", "#ERROR 192:" & CStr(Application.MainApplicationExe Is Nothing))
            End Try
        End If

        Progressbar1.IsIndeterminate = False
        Progressbar1.Value = 100
        txtCurrentFile1.Text = Count & " files copied"

        TimerCheckEnd.Stop()

        ' Exceptions thrown by Finished handlers are swallowed, breaking into the debugger only
        ' when one is attached.
        Try
            RaiseEvent Finished(Me, Successfully)
        Catch ex As Exception
            If Debugger.IsAttached Then Debugger.Break()
        End Try
    End Sub

    ''' <summary>
    ''' When _FileCount is 1 or less, the value just advances by one and wraps to 0 after 99.
    ''' Otherwise it is Count as a percentage of _FileCount: Count 30 with _FileCount 120 gives 30 /
    ''' 120 * 100 = 25, since "/" divides as Double.
    ''' </summary>
    Private Sub AddProgress(fi As FileInfo)
        Dim i As Double = Progressbar1.Value
        i += 1

        If i > 99 Then i = 0
        If _FileCount > 1 Then
            i = (Count / _FileCount) * 100
        End If

        Progressbar1.Value = i

        CurrentFileName = fi.FullName
    End Sub

    Dim _CurrentFileName As String = ""
    Public Property CurrentFileName As String
        Get
            Return _CurrentFileName
        End Get
        Set(value As String)
            If _CurrentFileName <> value Then
                _CurrentFileName = value
                RaisePropertyChanged("CurrentFileName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handles the files of diSrc first and then recurses into subfolders depth-first. The base
    ''' folders stay fixed, so each file keeps its relative path: base C:\a, file C:\a\b\x.dll and
    ''' destination D:\p give D:\p\b\x.dll.
    ''' </summary>
    Private Sub RekursiveCopy(diSrcBase As DirectoryInfo, diSrc As DirectoryInfo, diDstBase As DirectoryInfo)
        Dim i As Integer = 0
        Dim L() As FileInfo = diSrc.GetFiles()

        While i < L.Length
            Dim fiSrc As FileInfo = L(i)

            ' Copies are started on the UI thread, so the WinForms message pump is run
            ' periodically to keep the window responsive and let clicks such as cancel through.
            If Now.Subtract(DoEvDate).TotalSeconds > 1 Then
                DoEvDate = Now
                System.Windows.Forms.Application.DoEvents()
            End If

            Count += 1
            Progressbar1.Dispatcher.Invoke(New ProgressDelegate(AddressOf AddProgress), DispatcherPriority.Loaded, New Object() {fiSrc})

            Dim sName As String = fiSrc.FullName
            Dim sBase As String = diSrcBase.FullName
            Dim sDstBase As String = diDstBase.FullName
            Dim sDst As String = sDstBase & sName.Substring(sBase.Length)
            Dim fiDst As New FileInfo(sDst)

            ' Tilde extensions are mapped back to real ones, e.g. tool.~xe becomes tool.exe; other
            ' tilde extensions stay unchanged. Every replacement is four characters for four, so
            ' cutting sExt.Length characters removes exactly the original extension.
            If fiDst.Extension.Contains("~") = True Then
                Dim sExt As String = fiDst.Extension.ToLower
                sExt = sExt.Replace(".~xe", ".exe")
                sExt = sExt.Replace(".~ip", ".zip")
                sExt = sExt.Replace(".~at", ".bat")
                sExt = sExt.Replace(".~pg", ".jpg")
                sExt = sExt.Replace(".~ng", ".png")
                fiDst = New FileInfo(fiDst.FullName.Substring(0, fiDst.FullName.Length - sExt.Length) & sExt)
            End If

            fiDst.Refresh()
            ' With KeepExisting off, an existing target is deleted first. If that fails, the error
            ' is counted and shown, and clsFindAndKillProcess checks for a process using the file,
            ' killing it when AutoKillApplication is 1. The attributes are then reset and the
            ' delete retried, and a second failure is ignored.
            If fiDst.Exists And KeepExisting = False Then
                Try
                    If fiDst.Exists Then
                        fiDst.Delete()
                        Application.Log("ucCopy", "!Exclamation, File already exists (Overwriting): fiSrc: " & fiSrc.FullName & ", fiDst: " & fiDst.FullName)
                    End If
                Catch ex As Exception
                    ex = ex
                    AccessDeleteErrorCount += 1
                    txtCurrentFile1.Text = ex.Message

                    Dim sb As New StringBuilder
                    Dim ret As Boolean = clsFindAndKillProcess.IsCurrentProcessRunning(fiDst, sb, Application.AutoKillApplication = 1)
                    Try
                        fiDst.Refresh()
                        If fiDst.Exists Then
                            Try
                                System.IO.File.SetAttributes(fiDst.FullName, IO.FileAttributes.Normal)
                            Catch ex2 As Exception
                            End Try
                            fiDst.Delete()
                            Application.Log("ucCopy", "!Exclamation, File already exists (2) (Overwriting): fiSrc: " & fiSrc.FullName & ", fiDst: " & fiDst.FullName)
                        End If
                    Catch ex2 As Exception
                    End Try
                End Try
            End If

            fiDst.Refresh()
            ' AllowOverwrite is always True when KeepExisting is off, so a target whose earlier
            ' delete failed is sent to the recycle bin here before the copy.
            If fiDst.Exists = False Or AllowOverwrite(fiDst) Then
                Try
                    If fiDst.Exists Then My.Computer.FileSystem.DeleteFile(fiDst.FullName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                Catch ex As Exception
                End Try

                Try
                    ' Ensures the target's folder exists, including nested subfolders not made by
                    ' the first CreateDirectories call.
                    CreateDirectories(diSrcBase, fiDst.Directory)
                    Try
                        Dim fc As New Copy(fiSrc, fiDst, False)

                        fc.AllowWriteAttributes = (Application.CopyAttributes = 1)

                        ' Handlers are attached and the copy is listed in LCopies before StartNow,
                        ' so an early Completed or Failed still finds and removes its entry.
                        AddHandler fc.Completed, AddressOf fc_Completed
                        AddHandler fc.Failed, AddressOf fc_Failed

                        If fc Is Nothing = False Then
                            LCopies.Add(fc)
                            fc.StartNow()
                        Else
                            Dim Value1 As String = "NOTHING"
                            If fiSrc IsNot Nothing Then Value1 = fiSrc.FullName

                            Dim Value2 As String = "NOTHING"
                            If fiDst IsNot Nothing Then Value2 = fiDst.FullName

                            Application.Log("ucCopy1", "fc=NOTHING: " & Value1 & ", fiDst: " & Value2)
                        End If

                    Catch ex As Exception
                        Application.Log("ucCopy1", "fiSrc: " & fiSrc.FullName & ", fiDst: " & fiDst.FullName)
                    End Try
                Catch ex As Exception
                    Application.Log("ucCopy3", "!Exclamation, File copy error: fiSrc: " & fiSrc.FullName & ", Error: " & ex.Message)
                End Try
            Else
                ' Skipped files still count in Count and the progress display, but are tallied
                ' here and logged.
                KeepExistingOverjumpCount += 1
                Application.Log("ucCopy3", "!Exclamation, File copy exists already: fiSrc: " & fiDst.FullName & ", KeepExisting: " & KeepExisting.ToString)
            End If
            i += 1
        End While

        ' Subfolders come after the current folder's files, all mapped against the same base
        ' folders.
        Dim D() As DirectoryInfo = diSrc.GetDirectories()
        For Each dir As DirectoryInfo In D
            RekursiveCopy(diSrcBase, dir, diDstBase)
        Next
    End Sub

    ''' <summary>
    ''' Returns True whenever KeepExisting is off. Otherwise it returns True only if the file name
    ''' contains one of the semicolon-separated MustOverWrite entries, ignoring case: "config;.exe"
    ''' lets app.exe through but not data.db. Empty entries are skipped because Contains("") would
    ''' match every name.
    ''' </summary>
    Private Function AllowOverwrite(fi As FileInfo) As Boolean
        Dim i As Boolean = True

        ' A Nothing list is replaced by an empty string in Application itself, so Split always has
        ' a value.
        If Application.MustOverWrite Is Nothing Then Application.MustOverWrite = ""

        If KeepExisting = True Then
            i = False

            Dim LMoO() As String = Application.MustOverWrite.Split(";".ToCharArray)

            For Each s As String In LMoO
                If String.IsNullOrEmpty(s) = False Then
                    If fi.Name.ToLower.Contains(s.ToLower) Then
                        i = True
                    End If
                End If
            Next
        End If

        Return i
    End Function

    ''' <summary>
    ''' Removes the copy from LCopies at once, so CheckEnd can finish, and queues the post-copy
    ''' checks on the control's dispatcher.
    ''' </summary>
    Private Sub fc_Completed(sender As Object, fiSrc As System.IO.FileInfo, fiDst As System.IO.FileInfo)
        LCopies.Remove(CType(sender, FileCopy.Copy))

        Try
            Me.Dispatcher.BeginInvoke(Sub()
                                          Try
                                              CheckFileAfter(fiSrc, fiDst)
                                          Catch ex As Exception
                                              Application.Log("ucCopy:fc_Completed:Internal Error1:", ex.Message)
                                          End Try
                                          Application.Log("ucCopy:fc_Completed", "fiSrc: " & fiSrc.FullName & ", fiDst: " & fiDst.FullName)

                                      End Sub)
        Catch ex As Exception
            Application.Log("ucCopy:fc_Completed:Internal Error2:", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same path as fc_Completed; a failure only affects the status when CheckFileAfter
    ''' finds the destination missing.
    ''' </summary>
    Private Sub fc_Failed(sender As Object, fiSrc As System.IO.FileInfo, fiDst As System.IO.FileInfo)
        LCopies.Remove(CType(sender, FileCopy.Copy))
        Try

            Me.Dispatcher.BeginInvoke(Sub()
                                          Try
                                              CheckFileAfter(fiSrc, fiDst)
                                          Catch ex As Exception
                                              Application.Log("ucCopy:fc_Completed:Internal Error3:", ex.Message)
                                          End Try
                                          Application.Log("ucCopy:fc_Failed", "fiSrc: " & fiSrc.FullName & ", fiDst: " & fiDst.FullName)

                                      End Sub)
        Catch ex As Exception
            Application.Log("ucCopy:fc_Completed:Internal Error4:", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Installs .ttf files as fonts, copies the source attributes onto the target without checking
    ''' CopyAttributes, and ignores errors in both steps. A missing target moves Processing to
    ''' Exclamation, and a second missing one moves Exclamation to Failed. Successfully and Aborted
    ''' are left as they are.
    ''' </summary>
    Private Sub CheckFileAfter(fiSrc As FileInfo, fiDst As FileInfo)
        Try
            fiDst.Refresh()
            If fiDst.Exists Then
                Dim sExt = fiDst.Extension.ToLower
                If sExt = ".ttf" Then    'installing Fonts 
                    Dim fi As New clsFontInstaller
                    fi.InstallFont(fiDst)

                End If
            End If
        Catch ex As Exception
        End Try

        Try
            fiDst.Refresh()
            fiSrc.Refresh()
            fiDst.Attributes = fiSrc.Attributes
        Catch ex As Exception
        End Try


        fiDst.Refresh()
        If fiDst.Exists = False Then
            If Successfully = TB.Enumerations.ProcessEnum.Processing Then
                Successfully = TB.Enumerations.ProcessEnum.Exclamation
            ElseIf Successfully = TB.Enumerations.ProcessEnum.Exclamation Then
                Successfully = TB.Enumerations.ProcessEnum.Failed
            End If
        End If

    End Sub

    ''' <summary>
    ''' Recurses up through the missing parent folders first, so creation happens top-down. dBase
    ''' appears only in the log, and any exception makes the result False.
    ''' </summary>
    Private Function CreateDirectories(dBase As DirectoryInfo, Directory As DirectoryInfo) As Boolean
        Try
            If System.IO.Directory.Exists(Directory.Parent.FullName) = False Then
                CreateDirectories(dBase, Directory.Parent)
            End If
            If System.IO.Directory.Exists(Directory.FullName) = False Then
                Application.Log("ucCopy", "diSrc: " & dBase.FullName & ", diDst: " & Directory.FullName)
                Directory.Create()
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' All three Boolean options default to False; FromDirectory and ToDirectory default to
    ''' placeholder paths.
    ''' </summary>
    Public Shared ReadOnly MakeShortCutProperty As DependencyProperty = _
       DependencyProperty.Register("MakeShortCut", GetType(System.Boolean), GetType(ucCopy), New System.Windows.FrameworkPropertyMetadata(False))
    Public Shared ReadOnly MakeUninstallProperty As DependencyProperty = _
       DependencyProperty.Register("MakeUninstall", GetType(System.Boolean), GetType(ucCopy), New System.Windows.FrameworkPropertyMetadata(False))
    Public Shared ReadOnly KeepExistingProperty As DependencyProperty = _
   DependencyProperty.Register("KeepExisting", GetType(System.Boolean), GetType(ucCopy), New System.Windows.FrameworkPropertyMetadata(False))

    Public Shared ReadOnly FromDirectoryProperty As DependencyProperty = _
       DependencyProperty.Register("FromDirectory", GetType(System.String), GetType(ucCopy), New System.Windows.FrameworkPropertyMetadata("%CurrentDirectory%application"))

    Public Shared ReadOnly ToDirectoryProperty As DependencyProperty = _
       DependencyProperty.Register("ToDirectory", GetType(System.String), GetType(ucCopy), New System.Windows.FrameworkPropertyMetadata("%ProgramFiles%%InstallFolderName%"))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Notifies bindings on CurrentFileName and KeepExistingOverjumpCount, whose text elements get
    ''' this control as DataContext in the constructor.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Property MakeShortCut As Boolean
        Get
            Return CBool(GetValue(MakeShortCutProperty))
        End Get
        Set(value As Boolean)
            SetValue(MakeShortCutProperty, value)
        End Set
    End Property
    Public Property MakeUninstall As Boolean
        Get
            Return CBool(GetValue(MakeUninstallProperty))
        End Get
        Set(value As Boolean)
            SetValue(MakeUninstallProperty, value)
        End Set

    End Property

    Public Property KeepExisting As Boolean
        Get
            Return CBool(GetValue(KeepExistingProperty))
        End Get
        Set(value As Boolean)
            SetValue(KeepExistingProperty, value)
        End Set
    End Property

    Public Property FromDirectory As String
        Get
            Return CStr(GetValue(FromDirectoryProperty))
        End Get
        Set(value As String)
            SetValue(FromDirectoryProperty, value)
        End Set
    End Property

    Public Property ToDirectory As String
        Get
            Return CStr(GetValue(ToDirectoryProperty))
        End Get
        Set(value As String)
            SetValue(ToDirectoryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Both timers are created but not started; StartCopy and DoCopyApplication start them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        TimerStart = New Windows.Threading.DispatcherTimer
        TimerStart.Interval = TimeSpan.FromMilliseconds(1250)

        TimerCheckEnd = New Windows.Threading.DispatcherTimer
        TimerCheckEnd.Interval = TimeSpan.FromMilliseconds(1250)

        _MyLoad = False
        txtCurrentFile2Label.DataContext = Me
        txtCurrentFile2.DataContext = Me
    End Sub

    ''' <summary>
    ''' Resolves the three application placeholders, then passes the text through
    ''' TB.FileSystem.GetFileByKeyWordReplacer into txtSrc1, which DoCopyApplication reads. The
    ''' handler can fire while the XAML is still loading, so txtSrc1 is checked for Nothing, and
    ''' errors are ignored.
    ''' </summary>
    Private Sub txtSrc_TextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            Dim s As String = txtSrc.Text
            s = s.Replace("%ApplicationName%", Application.ApplicationName)
            s = s.Replace("%InstallFolderName%", Application.InstallFolderName)
            s = s.Replace("%UserFolderName%", Application.UserFolderName)
            s = TB.FileSystem.GetFileByKeyWordReplacer(s)
            If txtSrc1 IsNot Nothing Then
                txtSrc1.Text = s
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same resolution as the source path, written into txtDst1, with the original and resolved
    ''' text logged.
    ''' </summary>
    Private Sub txtDst_TextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            Dim s As String = txtDst.Text
            Dim so As String = s

            s = s.Replace("%ApplicationName%", Application.ApplicationName)
            s = s.Replace("%InstallFolderName%", Application.InstallFolderName)
            s = s.Replace("%UserFolderName%", Application.UserFolderName)
            s = TB.FileSystem.GetFileByKeyWordReplacer(s)
            Application.Log("*** Execute File in ucCopy - original: " & so & ", file: " & s, "")
            If txtDst1 IsNot Nothing Then
                txtDst1.Text = s
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click
        StartCopy()
    End Sub

    ''' <summary>
    ''' Stop followed by Start restarts the interval, so the copy begins about 1250 ms after the
    ''' last call even if a start was already pending.
    ''' </summary>
    Public Sub StartCopy()
        txtCanceled.Visibility = Visibility.Hidden
        _Canceld = False

        TimerStart.Stop()
        TimerStart.Start()
    End Sub

    ''' <summary>
    ''' Fires every 1250 ms until _MyLoad is True, then stops itself and runs the copy once,
    ''' reporting failure through Finished if it throws.
    ''' </summary>
    Private Sub TimerStart_Tick(sender As Object, e As EventArgs) Handles TimerStart.Tick
        If _MyLoad = False Then
            Application.Log("ucCopy:Start", "Waiting for Layout update")
            Exit Sub
        End If
        AccessDeleteErrorCount = 0
        TimerStart.Stop()
        Try
            Application.Log("*** COPY START ***", "")
            DoCopyApplication()
            Application.Log("*** COPY END ***", "")
        Catch ex As Exception
            Application.Log("ucCopy:Start:TimerStart:", "#Error: " & ex.Message)
            Successfully = TB.Enumerations.ProcessEnum.Failed
            RaiseEvent Finished(Me, Successfully)
        End Try
    End Sub



    ''' <summary>
    ''' Only the first layout pass after loading, or after an Unloaded reset, does anything: it
    ''' marks the control ready and resolves the paths again.
    ''' </summary>
    Private Sub ucCopy_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        If _MyLoad = True Then Exit Sub
        _MyLoad = True
        UserControl_Loaded(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Refreshes txtSrc1 and txtDst1 from the placeholder text and logs the settings used for the
    ''' run.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtSrc_TextChanged(Nothing, Nothing)
        txtDst_TextChanged(Nothing, Nothing)

        Application.Log("ucCopy:Start:txtSrc", txtSrc.Text)
        Application.Log("ucCopy:Start:txtSrc1", txtSrc1.Text)
        Application.Log("ucCopy:Start:txtDst", txtDst.Text)
        Application.Log("ucCopy:Start:txtDst1", txtDst1.Text)

        Application.Log("ucCopy:Start:MakeShortCut", MakeShortCut.ToString)
        Application.Log("ucCopy:Start:MakeUninstall", MakeUninstall.ToString)
    End Sub

    Private Sub ucCopy_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        _MyLoad = False
    End Sub

    Private Sub TimerCheckEnd_Tick(sender As Object, e As EventArgs) Handles TimerCheckEnd.Tick
        CheckEnd()
    End Sub

    ''' <summary>
    ''' Clicking the label swaps it for the bound current-file text.
    ''' </summary>
    Private Sub txtCurrentFile2Label_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtCurrentFile2Label.MouseLeftButtonDown
        txtCurrentFile2Label.Visibility = Visibility.Hidden
        txtCurrentFile2.Visibility = Visibility.Visible
    End Sub
End Class
