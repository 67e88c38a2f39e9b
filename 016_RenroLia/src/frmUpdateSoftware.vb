' A form that checks for updates to the running program and the files around it, shows the results
' in a grid, downloads the chosen files and restarts through an external renamer. TimerCheck
' drives a state machine over ProgressEnum, running one stage per tick: ping the server, gather
' device, computer and web info, list local files, query the update page per row, then filter.
' Each grid row carries a clsUpdateInfo in dgv_object. CheckOnlineFiles turns that object into a
' query string, and the download handlers use it to find the target path. Downloaded files are
' saved as ".new" beside the originals, and RestartSoftware hands them to FileRenamer.exe.
' _ActiveCalcFlag makes a tick that fires during DoEvents inside a running stage return at once.
Imports System.Text
Imports RenroLia.TB.String.modString
Imports RenroLia.TB.Imaging.modImaging
Imports RenroLia.TB.Math.modMath
Imports RenroLia.TB.FileSystem.modFileSystem
Imports RenroLia.TB.SystemMain.modSystem
Imports RenroLia.TB.Web.modWeb
Imports System.Drawing.Drawing2D
Imports RenroLia.TB.Enumerations.modEnumeration
Imports System.IO
Imports RenroLia.TB.FileSystem
Imports RenroLia.TB.String
Imports RenroLia.TB.Math


Public Class frmUpdateSoftware

    ''' <summary>
    ''' Rolling log of timestamped lines. Log caps it at 10000 entries, and ResetSettings replaces
    ''' it on every check.
    ''' </summary>
    Private _liLog As List(Of String)
    ''' <summary>
    ''' Guards Initialize so that only its first call runs; both the constructor and Load call it.
    ''' </summary>
    Private _Init As InitializeEnum = InitializeEnum.NotInitialized

    ''' <summary>
    ''' Update endpoint that every row query is appended to. The Domain setter and Initialize
    ''' rebuild it from _Domain.
    ''' </summary>
    Private _Url As Uri
    ''' <summary>
    ''' Current stage of the timer state machine. Stages advance with += 1, so they rely on
    ''' ProgressEnum members being consecutive.
    ''' </summary>
    Private _Progress As ProgressEnum
    ''' <summary>
    ''' Shared device, computer, web and software info. FillRowWithData combines it into each row's
    ''' own clsUpdateInfo.
    ''' </summary>
    Private _UpdateInfo As clsUpdateInfo = New clsUpdateInfo
    Private cWindowsControl As clsWindowsControl = New clsWindowsControl
    Private cUpdateFunctions As clsUpdateFunctions = New clsUpdateFunctions
    ''' <summary>
    ''' True while a stage body runs, so a Tick re-entered through DoEvents exits without starting
    ''' another stage.
    ''' </summary>
    Private _ActiveCalcFlag As Boolean
    ''' <summary>
    ''' Counts rows offered for download, including equal or older versions when
    ''' chkAllowOlderVersions is set.
    ''' </summary>
    Private _NewFileCount As Integer
    ''' <summary>
    ''' Counts only rows whose online version is strictly newer; this alone decides UpdateAvailable.
    ''' </summary>
    Private _NewImportantFileCount As Integer
    ''' <summary>
    ''' Incremented only by cDownloader_FileDownloaded after a file is written and passes the hash
    ''' check; DownloadFiles reads it to offer a restart.
    ''' </summary>
    Private _NewDownloadedCount As Integer
    Private _UpdateAvailable As Boolean
    Private _UpdateCheckActive As Boolean
    ''' <summary>
    ''' Reports back by grid row index through FileDownloaded and Progress, so rows must not be
    ''' removed or reordered while downloads run.
    ''' </summary>
    Private WithEvents cDownloader As clsFileDownloader = New clsFileDownloader
    ''' <summary>
    ''' Inserted before a file extension to name beta variants, e.g. "Tool.exe" becomes
    ''' "Tool_BETA.exe". A download link containing it is also treated as beta.
    ''' </summary>
    Private _BetaWord As String = "_BETA"
    Private _Domain As String = "www.updates.example/product"
    ''' <summary>
    ''' Marker file in the temp folder. Its LastWriteTime records the last check, and
    ''' UpdateCheckActive uses it to allow at most one hidden check per day.
    ''' </summary>
    Private _fiTempTodayCheck As IO.FileInfo


    Public Event OnUpdateCheck(ByVal CheckActive As Boolean)
    Public Event OnUpdateAvailable(ByVal Available As Boolean)
    ''' <summary>
    ''' The handler fills the ByRef strings. DeviceRequestSub passes its DeviceNumber variable in
    ''' the Version slot and parses it as a version.
    ''' </summary>
    Public Event OnDeviceRequest(ByRef PersonalCode As String, ByRef DeviceName As String, ByRef Version As String)
    Public Event OnRestartRequest()

    Public Property Domain As String
        Set(value As String)
            _Domain = value
            _Url = New Uri("http://" & _Domain & "/update.aspx")
        End Set
        Get
            Return _Domain
        End Get
    End Property

    Public Property UpdateCheckActive As Boolean
        Get
            Return _UpdateCheckActive
        End Get
        Set(value As Boolean)
            ' The early exit means the event fires only on real changes. The timer assigns True on
            ' every running tick, and this check keeps those repeats from restarting the check.
            If _UpdateCheckActive = value Then Exit Property

            _UpdateCheckActive = value
            RaiseEvent OnUpdateCheck(value)

            ' When hidden, a check runs only if the marker is missing or more than a day old. For
            ' example, a marker written 20 hours ago gives TotalDays 0.83, so no check runs and
            ' the flag falls back to False. When visible, a check always starts.
            If value = True Then
                If Me.Visible = False Then
                    chkChildUpdates.Checked = False

                    If _fiTempTodayCheck.Exists = False OrElse Now.Subtract(_fiTempTodayCheck.LastWriteTime).TotalDays > 1 Then
                        StartCheck()
                    Else
                        _UpdateCheckActive = False
                        RaiseEvent OnUpdateCheck(False)
                    End If

                Else
                    StartCheck()
                End If
            End If
        End Set
    End Property

    Public Property UpdateAvailable As Boolean
        Get
            Return _UpdateAvailable
        End Get
        Set(value As Boolean)
            If _UpdateAvailable = value Then Exit Property

            _UpdateAvailable = value
            RaiseEvent OnUpdateAvailable(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the form to its pre-check state and stops the timer. It must run before
    ''' UpdateCheckActive reads _fiTempTodayCheck, which is first created here.
    ''' </summary>
    Private Sub ResetSettings()
        _Progress = ProgressEnum.None
        _liLog = New List(Of String)
        chkDownload.Checked = False
        chkDownload.Enabled = False
        dgv.Rows.Clear()
        TimerCheck.Enabled = False
        rtbLog.Text = ""
        _ActiveCalcFlag = False
        prgBarStep.Value = 0
        prgBarAll.Value = 0
        btnRestart.Enabled = False

        _NewFileCount = 0
        _NewImportantFileCount = 0
        _NewDownloadedCount = 0

        ' The marker is named after the product name, so each product keeps its own daily
        ' throttle.
        _fiTempTodayCheck = New FileInfo(IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "updatecheck_" & My.Application.Info.ProductName & ".txt"))
    End Sub

    ''' <summary>
    ''' Builds window handles by showing the form fully transparent and outside the taskbar, then
    ''' hides it and configures the controls. TimerMakeVisibleAtStartUp later restores opacity and
    ''' the taskbar entry but does not show the form.
    ''' </summary>
    Private Sub Initialize()
        If _Init <> InitializeEnum.NotInitialized Then Exit Sub
        _Init = InitializeEnum.IsInitializing

        ResetSettings()

        dgv.Dock = DockStyle.None
        Opacity = 0
        ShowInTaskbar = False
        Try
            ' Any failure to show is ignored, and setup continues with the form hidden.
            Me.Show()
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
        End Try

        Visible = False
        WebBrowser1.Visible = False
        ' Re-enables the restart button that ResetSettings just disabled, so a restart is possible
        ' before any download.
        btnRestart.Enabled = True
        chkDownload.Enabled = False

        _Url = New Uri("http://" & _Domain & "/update.aspx")

        With dgv
            .Dock = DockStyle.Fill
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            .Columns("dgv_description").DefaultCellStyle.WrapMode = DataGridViewTriState.True
            .MultiSelect = True
        End With

        With rtbLog
            .Cursor = System.Windows.Forms.Cursors.Arrow
            .BorderStyle = BorderStyle.None
            .Multiline = True
            .Dock = DockStyle.Fill
            .BackColor = Panel5.BackColor
            .ForeColor = Color.SteelBlue
        End With

        TabPageLog.BackColor = Panel5.BackColor
        TabPageBrowser.BackColor = Panel5.BackColor

        prgBarStep.Dock = DockStyle.Fill
        prgBarAll.Dock = DockStyle.Fill

        chkLog.Checked = False
        chkChildUpdates.Checked = False
        dgv.Dock = DockStyle.Fill

        btnCheck.BackgroundImage = imgInfo.Images("InfoIcon.png")

        PanelLogo.BackgroundImage = imgLogo.Images(0)

        _Init = InitializeEnum.Initialized
        TimerMakeVisibleAtStartUp.Enabled = True
    End Sub

    ''' <summary>
    ''' Only the last nine lines are written to rtbLog, and only while chkLog is checked. For
    ''' example, with 20 entries the start index is max(20-1-8,0)=11, so entries 11 to 19 are shown.
    ''' </summary>
    Private Sub Log(ByVal Wort As String)
        Dim Ziel As String = ""
        Wort = Now.ToShortTimeString & "| " & Wort
        _liLog.Add(Wort)

        ' Drops the oldest entry once the count passes 9999, keeping the list at 10000 at most.
        If _liLog.Count > 9999 Then _liLog.RemoveAt(0)

        If chkLog.Checked = False Then Exit Sub

        For x As Integer = Math.Max(_liLog.Count - 1 - 8, 0) To _liLog.Count - 1
            Ziel = Ziel & _liLog(x) & vbNewLine
        Next

        rtbLog.SuspendLayout()
        rtbLog.Text = Ziel
        rtbLog.ResumeLayout()
        ' Keeps the UI painting during long stages, but lets timer ticks and button clicks run in
        ' the middle of a stage.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Closing a visible form only hides it and cancels the close, so the form and its state
    ''' survive for later checks. A close goes through only while the form is already hidden.
    ''' </summary>
    Private Sub frmUpdateSoftware_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.Visible = True Then
            Me.Visible = False
            e.Cancel = True
        End If
    End Sub

    Private Sub frmUpdateSoftware_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If _Init = InitializeEnum.Initialized = False Then
            Opacity = 0.0
        Else
            Opacity = 1.0
        End If

        Initialize()
    End Sub

    ''' <summary>
    ''' Resets everything, sets the Start stage and enables the timer, then rewrites the marker file
    ''' to record today's check.
    ''' </summary>
    Private Sub StartCheck()
        If Visible = True Then Cursor.Current = Cursors.WaitCursor

        TimerCheck.Enabled = False
        ResetSettings()

        Log("Start update check")
        _Progress = ProgressEnum.Start
        TimerCheck.Enabled = True

        If _fiTempTodayCheck.Exists Then
            Try : _fiTempTodayCheck.Delete() : Catch ex As Exception : End Try
        End If

        ' Write errors are swallowed. If the temp file cannot be written, the marker stays missing
        ' and every hidden check runs.
        Try : My.Computer.FileSystem.WriteAllText(_fiTempTodayCheck.FullName, My.Application.Info.ProductName, False) : Catch ex As Exception : End Try
        ' FileInfo caches Exists and LastWriteTime, so it must be refreshed for the daily check to
        ' see the new write.
        Try : _fiTempTodayCheck.Refresh() : Catch ex As Exception : End Try

    End Sub

    Private Sub btnCheck_Click(sender As Object, e As EventArgs) Handles btnCheck.Click
        StartCheck()
    End Sub

    Private Sub TimerCheck_Tick(sender As Object, e As EventArgs) Handles TimerCheck.Tick
        If _ActiveCalcFlag = True Then Exit Sub

        ' First mirrors the stage into UpdateCheckActive and the cursor: idle stages report False,
        ' all others True.
        Select Case _Progress
            Case ProgressEnum.None, ProgressEnum.Finished
                If Visible = True Then Cursor.Current = Cursors.Default
                UpdateCheckActive = False

            Case Else
                If Visible = True Then Cursor.Current = Cursors.WaitCursor
                UpdateCheckActive = True
        End Select

        ' Runs exactly one stage per tick. Each stage sets the flag, does its work, then either
        ' advances _Progress by one or jumps to Finished.
        Select Case _Progress
            Case ProgressEnum.Start
                _ActiveCalcFlag = True
                prgBarAll.Value = 5
                Log("Update software will check updates for" & System.Windows.Forms.Application.ProductName)

                _Progress += 1
                _ActiveCalcFlag = False

            Case ProgressEnum.ServerCheck
                _ActiveCalcFlag = True
                prgBarAll.Value = 10
                Log("Connecting to server: " & _Url.Host)

                Try
                    ' Pings the host of _Url with a 5000 ms timeout. A False result or an
                    ' exception, such as no network, ends the check at Finished.
                    If My.Computer.Network.Ping(_Url, 5000) = True Then
                        Log("Server = ONLINE")

                        _Progress += 1
                        _ActiveCalcFlag = False

                    Else
                        Log("Server = OFFLINE (" & _Url.ToString & ")")
                        Log("Try again later")
                        _Progress = ProgressEnum.Finished
                        Msg("Server does not response. Try again later.")
                    End If

                Catch ex As Exception
                    Log("No internet connection (No Ping)!")
                    Log("Connect to the internet and try again!")
                    _Progress = ProgressEnum.Finished
                    Msg("No internet connection. Connect to the internet and try again.")
                End Try

                _ActiveCalcFlag = False

            Case ProgressEnum.CreatingMainUpdateLog
                _ActiveCalcFlag = True
                prgBarAll.Value = 15
                Log("Creating main update informations (device)")

                prgBarAll.Value = 20

                ' The device class is fixed text. The host supplies the rest through
                ' OnDeviceRequest.
                _UpdateInfo.DeviceInfo.Class = "Frequency generator"
                DeviceRequestSub()

                prgBarAll.Value = 25
                Log("Creating main update informations (computer)")
                cWindowsControl.GetInfoFromComputer(_UpdateInfo.ComputerInfo)

                prgBarAll.Value = 30
                Log("Creating main update informations (web)")
                cWindowsControl.GetInfoFromWeb(_UpdateInfo.WebInfo)

                _Progress += 1
                _ActiveCalcFlag = False

            Case ProgressEnum.CreatingModuleList
                _ActiveCalcFlag = True
                prgBarAll.Value = 35
                Log("Creating main software info for " & System.Windows.Forms.Application.ProductName)
                dgv.Rows.Clear()

                ' The child-file search runs only when chkChildUpdates is checked, and
                ' UpdateCheckActive clears that box for hidden checks.
                SearchLocalFiles(chkChildUpdates.Checked)

                dgv.ClearSelection()

                _Progress += 1
                _ActiveCalcFlag = False

            Case ProgressEnum.CheckForWebVersion
                _ActiveCalcFlag = True
                prgBarAll.Value = 50
                ' Blocks this tick until every row has been queried. Re-entrant ticks during its
                ' DoEvents calls return early on _ActiveCalcFlag.
                CheckOnlineFiles()
                Log("Getting moduleinformatin from web")

                _Progress += 1
                _ActiveCalcFlag = False

            Case ProgressEnum.FilterResult
                _ActiveCalcFlag = True
                prgBarAll.Value = 90
                Log("Filtering result")
                FilterResult()

                ' Only strictly newer files raise UpdateAvailable. Rows offered as equal, older or
                ' beta-only leave it False when no newer file exists.
                If _NewImportantFileCount > 0 Then UpdateAvailable = True Else UpdateAvailable = False

                If _NewFileCount > 0 Then
                    chkDownload.Enabled = True
                    Msg("Click the download button to download newer files.")
                Else
                    Msg("You are already up to date")
                End If

                _Progress += 1
                _ActiveCalcFlag = False

            ' Final stage: stops the timer and returns to None. The first Select has already
            ' reported UpdateCheckActive False on this tick.
            Case ProgressEnum.None, ProgressEnum.Finished
                _ActiveCalcFlag = True
                prgBarAll.Value = 100
                Log("Finished")
                TimerCheck.Enabled = False

                _Progress = ProgressEnum.None

                _ActiveCalcFlag = False

        End Select
    End Sub

    ''' <summary>
    ''' Lets the host fill the device data, then normalizes it through cUpdateFunctions. Without a
    ''' handler, all three strings stay empty.
    ''' </summary>
    Private Sub DeviceRequestSub()
        Dim PersonalCode As String = ""
        Dim DeviceNumber As String = ""
        Dim DeviceName As String = ""

        RaiseEvent OnDeviceRequest(PersonalCode, DeviceName, DeviceNumber)
        _UpdateInfo.DeviceInfo.PersonalCode = cUpdateFunctions.PP(PersonalCode)
        _UpdateInfo.DeviceInfo.Version = cUpdateFunctions.VersionParser(DeviceNumber)
        _UpdateInfo.DeviceInfo.Name = cUpdateFunctions.PP(DeviceName)
    End Sub

    ''' <summary>
    ''' Messages appear only while the form is visible, so hidden background checks are silent.
    ''' </summary>
    Private Sub Msg(ByVal Text As String)
        If Me.Visible = True Then
            MessageBox.Show(Text)
        End If
    End Sub

    ''' <summary>
    ''' Removes rows with no online link, which CheckOnlineFiles leaves unset for files not offered.
    ''' The filter is skipped while chkLog is checked, so logging shows every row.
    ''' </summary>
    Private Sub FilterResult()
        If chkLog.Checked = True Then Exit Sub

        Dim x As Integer = 0

        While True
            If x > dgv.Rows.Count - 1 Then Exit While

            If String.IsNullOrEmpty(dgv.Rows(x).Cells("dgv_onlinelink").Value) = True Then
                ' After RemoveAt the next row shifts into index x, so x is stepped back first. For
                ' example, with rows A (no link) and B (link): x=0 removes A, x becomes -1 then 0,
                ' and B is checked and kept.
                dgv.Rows.RemoveAt(x)
                x -= 1

                System.Windows.Forms.Application.DoEvents()
            End If

            x += 1
        End While
    End Sub

    ''' <summary>
    ''' For each row, serializes that row's clsUpdateInfo into a query string and reads the update
    ''' page. It then parses "Key=value;" fields from the reply and decides whether the row is
    ''' offered, setting its link, size, hash, state icon and the counters.
    ''' </summary>
    Private Sub CheckOnlineFiles()
        Dim counter As Integer
        Dim ui As clsUpdateInfo = New clsUpdateInfo
        Dim _kType As Dictionary(Of String, Object)
        Dim sb As StringBuilder
        Dim uptest As Uri
        Dim url As String
        Dim Key, Value As String
        ' Starts non-empty so the first row is processed. Each processed row leaves it non-empty
        ' again: the reply plus a space, or "error".
        Dim Inhalt As String = "dummy"
        Dim tTimeOut As DateTime = Now
        Const TimeOutAfter As Double = 10  'Alle 10 Sekunden TimeOut Prüfen
        Dim blnFlag As Boolean = True
        Dim blnDebug As Boolean = False
        Dim Version, OnlineVersion As System.Version
        Dim OnlineLink As String = ""
        Dim OnlineFileSize As Integer
        Dim OnlineHash As String
        Dim fiLog As FileInfo
        Dim blnAllowHere As Boolean
        Dim ImgKeyName As String = "NoInfoIcon.png"

        counter = 0
        While True
            If counter > dgv.Rows.Count - 1 Then Exit While

            dgv.ClearSelection()
            dgv.FirstDisplayedScrollingRowIndex = Math.Max(0, counter - 3)
            dgv.Rows(counter).Selected = True

            ' After TimeOutAfter seconds from the start of the loop, it is set to "timeout" before
            ' each row.
            If Now.Subtract(tTimeOut).TotalSeconds > TimeOutAfter Then
                Inhalt = "timeout"
            End If

            If Inhalt.Length > 0 Then
                Inhalt = ""
                Try
                    sb = New StringBuilder
                    ui = dgv.Rows(counter).Cells("dgv_object").Value
                    _kType = cWindowsControl.CreateDictionaryOfClass(ui)
                    sb.Append("?update=1&")
                    ' blnFlag is always True here, so the server is told ENCODER=BASE64T, and
                    ' every value goes through ToBase64String with '=' replaced by '_' to keep it
                    ' usable in the query.
                    If blnFlag = True Then sb.Append("ENCODER=BASE64T&")
                    If blnDebug = True Then sb.Append("debug=1&")
                    For Each Key In _kType.Keys
                        Try
                            ' A property whose value is Nothing throws on ToString; the inner
                            ' Catch drops just that key.
                            Value = _kType.Item(Key).ToString
                            If Value Is Nothing = False Then
                                If blnFlag = True Then
                                    Value = ToBase64String(Value)
                                    Value = Value.Replace("=", "_")
                                End If
                                sb.Append(Key & "=" & Value & "&")
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                    ' Produces a query such as "update.aspx?update=1&ENCODER=BASE64T&Key=Value&",
                    ' ending in a trailing ampersand.
                    uptest = New Uri(_Url.AbsoluteUri & sb.ToString)
                    Try : Log("Reading online information: " & New FileInfo(ui.ModuleInfo.FileName).Name) : Catch ex As Exception : Stop
                    End Try
                    ' The appended space keeps Inhalt non-empty even when the reply is empty.
                    Inhalt = ReadWebSite(uptest.AbsoluteUri) & " "

                    ' While logging, the query and reply are saved under AppPath's log folder,
                    ' mirroring the file's path below the base directory. For example, base
                    ' "C:\App" becomes "C:\App\" (7 characters), so "C:\App\lib\x.dll" gives
                    ' "log\lib\x.dll.log".
                    If chkLog.Checked = True Then
                        url = ui.ModuleInfo.BaseDirectory
                        If url.EndsWith("\") = False Then url = url & "\"
                        fiLog = New FileInfo(AppPath() & "log\" & New FileInfo(ui.ModuleInfo.FileName).FullName.Substring(url.Length) & ".log")
                        CreateDirectories(fiLog.Directory)
                        SaveFile(fiLog.FullName, (uptest.AbsoluteUri & vbNewLine & vbNewLine & Inhalt), True)
                    End If

                    ' A reply shorter than 10 characters, including the added space, counts as no
                    ' information for this file.
                    If Inhalt.Length < 10 Then
                        dgv.Rows(counter).Cells("dgv_stateimage").Value = imgInfo.Images("NoInfoIcon.png")
                    Else
                        OnlineVersion = cUpdateFunctions.VersionParser(ExtractStringFromString(Inhalt, 0, "Online_Version=", ";"))
                        OnlineLink = ExtractStringFromString(Inhalt, 0, "Online_Link=", ";")
                        OnlineFileSize = myVal(ExtractStringFromString(Inhalt, 0, "Online_FileSize=", ";"))
                        OnlineHash = ExtractStringFromString(Inhalt, 0, "Online_Hash=", ";")

                        Try
                            dgv.Rows(counter).Cells("dgv_onlineversion").Value = OnlineVersion
                            Version = cUpdateFunctions.VersionParser(dgv.Rows(counter).Cells("dgv_localversion").Value)

                            ' A row is offered unless one of these holds: the link is empty, the
                            ' size is zero or less, the link is beta while chkBeta is off, or the
                            ' local version is at least the online one while older versions are
                            ' not allowed.
                            blnAllowHere = True
                            If OnlineLink.Length <= 0 Then blnAllowHere = False : ImgKeyName = "NoInfoIcon.png"
                            If OnlineFileSize <= 0 Then blnAllowHere = False : ImgKeyName = "NoInfoIcon.png"

                            If OnlineLink.Contains(_BetaWord) = True And chkBeta.Checked = False Then blnAllowHere = False
                            If Version >= OnlineVersion And chkAllowOlderVersions.Checked = False Then blnAllowHere = False : ImgKeyName = "OkIcon.png"
                            If blnAllowHere = True Then
                                If Version <= New System.Version(0, 0, 0, 0) And OnlineVersion <= New System.Version(0, 0, 0, 0) Then blnAllowHere = True
                            End If

                            If blnAllowHere = True Then
                                ' FilterResult keeps the row because of this link, and
                                ' DownloadFiles reads it. The Tag holds the raw byte count for the
                                ' downloader, and the hash is checked after download.
                                dgv.Rows(counter).Cells("dgv_onlinelink").Value = OnlineLink
                                dgv.Rows(counter).Cells("dgv_progress").ToolTipText = OnlineLink
                                dgv.Rows(counter).Cells("dgv_filesize").Value = BytesToKbMbGb(OnlineFileSize)
                                dgv.Rows(counter).Cells("dgv_filesize").Tag = OnlineFileSize
                                dgv.Rows(counter).Cells("dgv_onlinehash").Value = OnlineHash

                                If Version < OnlineVersion Then
                                    _NewImportantFileCount += 1
                                    ImgKeyName = "DownloadIcon.png"
                                Else
                                    ImgKeyName = "InfoIcon.png"
                                End If

                                ' The beta icon overrides both the download and info icons.
                                If OnlineLink.Contains(_BetaWord) Then ImgKeyName = "BetaIcon.png"

                                _NewFileCount += 1
                            Else
                                ' Unticking dgv_use makes DownloadFiles skip the row even if the
                                ' filter is bypassed while logging.
                                dgv.Rows(counter).Cells("dgv_use").Value = False
                                If OnlineLink.Length <= 0 OrElse OnlineFileSize <= 0 Then ImgKeyName = "NoInfoIcon.png" Else ImgKeyName = "OkIcon.png"
                            End If

                            dgv.Rows(counter).Cells("dgv_stateimage").Value = imgInfo.Images(ImgKeyName)
                        Catch ex As Exception
                        End Try
                    End If

                    If chkLog.Checked = True Then
                        WebBrowser1.DocumentText = Inhalt
                        WebBrowser1.Visible = True
                    End If
                Catch ex As Exception
                    Inhalt = "error"
                    Log("Error while reading online information: " & ex.Message)
                    Try : dgv.Rows(counter).Cells("dgv_stateimage").Value = imgInfo.Images("ErrorIcon.png") : Catch exx As Exception : End Try
                End Try

                counter += 1
            End If
            Try : System.Windows.Forms.Application.DoEvents() : Catch ex As Exception : End Try
            ' Pauses 50 ms after each row so the grid can repaint and the scrolled selection stays
            ' visible.
            Threading.Thread.Sleep(50)
        End While

        dgv.FirstDisplayedScrollingRowIndex = 0
        dgv.ClearSelection()
    End Sub


    ''' <summary>
    ''' Adds rows in groups, each with its own background colour. The order is: the entry assembly,
    ''' other loaded modules, DLLs found recursively under the entry folder, all other files when
    ''' SearchForChildFiles is set, and beta variants of listed executables when chkBeta is checked.
    ''' AlleDateien holds lower-cased full paths, so a file met in an earlier group is not added
    ''' again.
    ''' </summary>
    Private Sub SearchLocalFiles(ByVal SearchForChildFiles As Boolean)
        Dim BetaListe As List(Of String)
        Dim AlleDateien As New List(Of String)
        Dim AlleInfos As List(Of clsUpdateInfo.SoftwareInfoClass)
        Dim fi As System.IO.FileInfo

        Log("Creating executing assembly list")

        AlleInfos = New List(Of clsUpdateInfo.SoftwareInfoClass)
        ' CodeBase is a URI, and LocalPath turns it into a file system path.
        Dim uri As New Uri(System.Reflection.Assembly.GetEntryAssembly.CodeBase)
        Dim fiEntry As New FileInfo(uri.LocalPath)

        cWindowsControl.GetInfoFromFile(fiEntry.Directory, fiEntry, _UpdateInfo.SoftwareInfo)

        Dim x As Integer, ix As Integer
        AlleInfos.Add(_UpdateInfo.SoftwareInfo)
        AlleDateien.Add(fiEntry.FullName.ToLower)

        For x = 0 To AlleInfos.Count - 1
            Dim info As clsUpdateInfo.SoftwareInfoClass = AlleInfos(x)
            ' Fills the step bar as a percentage. For example, row 2 of 4 gives (1+1)/4*100 = 50.
            prgBarStep.Value = (x + 1) / AlleInfos.Count * 100
            ix = dgv.Rows.Add
            FillRowWithData(dgv, ix, Drawing.Color.FromArgb(255, 255, 50), info, True)
        Next
        Log("Creating main module list")

        AlleInfos = New List(Of clsUpdateInfo.SoftwareInfoClass)

        ' Loaded modules report their owning assembly's file; a path already in AlleDateien is
        ' skipped.
        Dim c As Integer = Reflection.Assembly.GetEntryAssembly.GetLoadedModules(False).Length - 1
        For x = 0 To c
            Dim ModuleData As System.Reflection.Module = Reflection.Assembly.GetEntryAssembly.GetLoadedModules(False)(x)
            prgBarStep.Value = (x + 1) / (c + 1) * 100
            Dim info As New clsUpdateInfo.SoftwareInfoClass
            uri = New Uri(ModuleData.Assembly.CodeBase)

            fi = New FileInfo(uri.LocalPath)

            If AlleDateien.Contains(fi.FullName.ToLower) = False Then
                cWindowsControl.GetInfoFromFile(fiEntry.Directory, fi, info)
                AlleInfos.Add(info)
                AlleDateien.Add(fi.FullName.ToLower)
            End If
        Next

        For x = 0 To AlleInfos.Count - 1
            Dim info As clsUpdateInfo.SoftwareInfoClass = AlleInfos(x)
            prgBarStep.Value = (x + 1) / AlleInfos.Count * 100
            ix = dgv.Rows.Add
            FillRowWithData(dgv, ix, Drawing.Color.FromArgb(255, 255, 100), info, True)
        Next

        Log("Creating folder module list")

        AlleInfos = New List(Of clsUpdateInfo.SoftwareInfoClass)

        ' Searches every subfolder of the entry folder for "*.dll".
        For x = 0 To fiEntry.Directory.GetFiles("*.dll", SearchOption.AllDirectories).Length - 1
            fi = fiEntry.Directory.GetFiles("*.dll", SearchOption.AllDirectories)(x)
            prgBarStep.Value = (x + 1) / (fiEntry.Directory.GetFiles("*.dll", SearchOption.AllDirectories).Length) * 100
            If AlleDateien.Contains(fi.FullName.ToLower) = False Then
                Dim info As New clsUpdateInfo.SoftwareInfoClass
                cWindowsControl.GetInfoFromFile(fiEntry.Directory, fi, info)
                AlleInfos.Add(info)
                AlleDateien.Add(fi.FullName.ToLower)
            End If
        Next

        dgv.SuspendLayout()

        For x = 0 To AlleInfos.Count - 1
            Dim info As clsUpdateInfo.SoftwareInfoClass = AlleInfos(x)
            prgBarStep.Value = (x + 1) / AlleInfos.Count * 100
            ix = dgv.Rows.Add
            FillRowWithData(dgv, ix, Drawing.Color.FromArgb(255, 255, 160), info, True)
        Next

        dgv.ResumeLayout()

        If SearchForChildFiles = True Then
            Log("Creating folder file list")
            AlleInfos = New List(Of clsUpdateInfo.SoftwareInfoClass)

            For x = 0 To fiEntry.Directory.GetFiles("*.*", SearchOption.AllDirectories).Length - 1
                fi = fiEntry.Directory.GetFiles("*.*", SearchOption.AllDirectories)(x)
                prgBarStep.Value = (x + 1) / (fiEntry.Directory.GetFiles("*.*", SearchOption.AllDirectories).Length) * 100
                ' The extension is looked up as a substring of this list. Files with no extension
                ' are therefore skipped, since an empty string is always contained. Any ".db" file
                ' is also skipped, because ".db" appears inside ".thumbs.db".
                If ".log;.new;.tmp;.bak;.thumbs.db;".Contains(fi.Extension.ToLower) = False Then
                    If AlleDateien.Contains(fi.FullName.ToLower) = False Then
                        Dim info As New clsUpdateInfo.SoftwareInfoClass
                        cWindowsControl.GetInfoFromFile(fiEntry.Directory, fi, info)
                        AlleInfos.Add(info)
                        AlleDateien.Add(fi.FullName.ToLower)
                        Log("Creating folder file list: " & fi.Name)
                    End If
                End If
            Next

            dgv.SuspendLayout()

            For x = 0 To AlleInfos.Count - 1
                Dim info As clsUpdateInfo.SoftwareInfoClass = AlleInfos(x)
                prgBarStep.Value = (x + 1) / AlleInfos.Count * 100
                ix = dgv.Rows.Add
                ' Child files are added unticked, so they are downloaded only if the user selects
                ' them.
                FillRowWithData(dgv, ix, Drawing.Color.FromArgb(240, 240, 220), info, False)
            Next

            dgv.ResumeLayout()
        End If

        If chkBeta.Checked = True Then
            Log("Creating Beta file list")
            AlleInfos = New List(Of clsUpdateInfo.SoftwareInfoClass)
            BetaListe = New List(Of String)
            ' Works on a copy because the loop adds to AlleDateien, and changing a List while
            ' enumerating it throws.
            BetaListe.AddRange(AlleDateien.ToArray)

            For Each item As String In BetaListe
                If item.ToLower.EndsWith(".exe") = True Then
                    fi = New System.IO.FileInfo(item)
                    Dim info As New clsUpdateInfo.SoftwareInfoClass
                    cWindowsControl.GetInfoFromFile(fiEntry.Directory, fi, info)
                    ' The info is read from the existing file, and only FileName changes. For
                    ' example, "c:\app\tool.exe" becomes "c:\app\tool_BETA.exe", lower-cased like
                    ' the AlleDateien entries.
                    info.FileName = item.Substring(0, item.Length - fi.Extension.Length) & _BetaWord & fi.Extension
                    AlleInfos.Add(info)
                    AlleDateien.Add(fi.FullName.ToLower)
                    Log("Creating beta file list: " & fi.Name)
                End If
            Next

            dgv.SuspendLayout()

            For x = 0 To AlleInfos.Count - 1
                Dim info As clsUpdateInfo.SoftwareInfoClass = AlleInfos(x)
                prgBarStep.Value = (x + 1) / AlleInfos.Count * 100
                ix = dgv.Rows.Add
                FillRowWithData(dgv, ix, Drawing.Color.FromArgb(240, 240, 220), info, False)
            Next

            dgv.ResumeLayout()
        End If


        prgBarStep.Value = 100
    End Sub

    ''' <summary>
    ''' Builds the row's clsUpdateInfo from the software, web, computer and device parts of
    ''' _UpdateInfo, with ChildInfo as ModuleInfo. It then colours the row and fills its cells,
    ''' starting with the "?" state icon and an empty progress bar.
    ''' </summary>
    Private Sub FillRowWithData(ByRef dgv As DataGridView, ByVal RowIndex As Integer, ByVal Col As Drawing.Color, ByVal ChildInfo As clsUpdateInfo.SoftwareInfoClass, ByVal Activate As Boolean)
        Dim i As Integer = RowIndex
        Dim bmp As Bitmap
        Dim FileTitel As String = ""
        Dim ui As New clsUpdateInfo
        ui.SoftwareInfo = _UpdateInfo.SoftwareInfo
        ui.ModuleInfo = ChildInfo
        ui.WebInfo = _UpdateInfo.WebInfo
        ui.ComputerInfo = _UpdateInfo.ComputerInfo
        ui.DeviceInfo = _UpdateInfo.DeviceInfo

        DoColorRow(i, Col, Me.dgv)
        bmp = TB.Imaging.modImaging.ImageFromAssociatedFile(New IO.FileInfo(ChildInfo.FileName), New Drawing.Size(24, 24))
        Me.dgv.Rows(i).Cells("dgv_object").Value = ui
        ' dgv_number is the 1-based row position.
        Me.dgv.Rows(i).Cells("dgv_number").Value = i + 1
        Me.dgv.Rows(i).Cells("dgv_use").Value = Activate
        Me.dgv.Rows(i).Cells("dgv_icon").Value = bmp
        Me.dgv.Rows(i).Cells("dgv_stateimage").Value = imgInfo.Images("QuestionIcon.png")
        If ChildInfo.Title.Length > 0 Then
            FileTitel = ChildInfo.Title
        Else
            ' Without a title, the name after the last backslash is shown. For example,
            ' "C:\App\x.dll" shows as "x.dll".
            If ChildInfo.FileName.Contains("\") = True Then
                FileTitel = ChildInfo.FileName.Substring(ChildInfo.FileName.LastIndexOf("\") + 1)
            Else
                FileTitel = ChildInfo.FileName
            End If
        End If
        Me.dgv.Rows(i).Cells("dgv_title").Value = FileTitel
        Me.dgv.Rows(i).Cells("dgv_description").Value = ChildInfo.Comments
        Me.dgv.Rows(i).Cells("dgv_localversion").Value = ChildInfo.ProductVersion.ToString
        Me.dgv.Rows(i).Cells("dgv_onlineversion").Value = ""
        Me.dgv.Rows(i).Cells("dgv_progress").Value = ProgressImage(0)
        Log("Reading data: " & FileTitel)
    End Sub

    Private Sub DoColorRow(ByVal RowIndex As Integer, ByVal Col As Drawing.Color, ByRef dgv As DataGridView)
        For Each zw As DataGridViewCell In dgv.Rows(RowIndex).Cells
            zw.Style.BackColor = Col
        Next
    End Sub

    ''' <summary>
    ''' Draws a 90x18 bitmap after limiting the value through myTrim with bounds 0 and 100. Below
    ''' 100 it shows grey with a green bar and centred translucent percent text, omitting the text
    ''' at 0; at 100 it is solid green. The caller owns the returned bitmap.
    ''' </summary>
    Private Function ProgressImage(ByVal Progress As Single) As Bitmap
        Dim bmp As Bitmap
        Dim bildgröße As Size = New Drawing.Size(90, 18)
        Dim PWidth As Integer
        Dim sf As Drawing.Font = New Drawing.Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim StringGroesse As Size
        Dim DrawText As String
        Dim transBrush As System.Drawing.SolidBrush = New SolidBrush(Color.FromArgb(120, 0, 0, 0))

        Progress = myTrim(Progress, 0, 100)

        bmp = New Bitmap(bildgröße.Width, bildgröße.Height)

        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            If Progress < 100 Then
                g.Clear(Color.FromArgb(180, 180, 180))
                ' For example, 42.5 gives CInt(90/100*42.5) = CInt(38.25) = 38 pixels of bar.
                PWidth = CInt(bildgröße.Width / 100 * Progress)
                g.FillRectangle(Brushes.Green, New Rectangle(0, 0, PWidth, bildgröße.Height))

                ' Uses the current culture, so the decimal separator can be a comma, e.g. "42,5%".
                DrawText = String.Format("{0:0.0}", Progress) & "%"
                StringGroesse = g.MeasureString(DrawText, sf).ToSize

                If Progress > 0 Then g.DrawString(DrawText, sf, transBrush, (bildgröße.Width - StringGroesse.Width) / 2, (bildgröße.Height - StringGroesse.Height) / 2)
            Else
                g.Clear(Color.Green)
            End If
        End Using

        sf.Dispose()
        transBrush.Dispose()

        Return bmp
    End Function

    ''' <summary>
    ''' Ticks dgv_use on every selected row; btnUncheckSelected_Click below does the reverse.
    ''' </summary>
    Private Sub btnCheckSelected_Click(sender As Object, e As EventArgs) Handles btnCheckSelected.Click
        Dim x As Integer

        For x = 0 To dgv.Rows.Count - 1
            If dgv.Rows(x).Selected = True Then dgv.Rows(x).Cells("dgv_use").Value = True
        Next
    End Sub

    Private Sub btnUncheckSelected_Click(sender As Object, e As EventArgs) Handles btnUncheckSelected.Click
        Dim x As Integer

        For x = 0 To dgv.Rows.Count - 1
            If dgv.Rows(x).Selected = True Then dgv.Rows(x).Cells("dgv_use").Value = False
        Next
    End Sub

    ''' <summary>
    ''' DownloadFiles unchecks the box when it finishes. That raises this event again, but the early
    ''' exit ignores it.
    ''' </summary>
    Private Sub chkDownload_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkDownload.CheckedChanged
        If chkDownload.Checked = False Then Exit Sub
        DownloadFiles()
    End Sub

    ''' <summary>
    ''' For each ticked row, splits the link cell on "|" so one row can hold several links, and
    ''' passes each to the downloader with the row index and expected size. A row with an empty link
    ''' cell throws on ToString and is skipped by the outer Try. Afterwards, _NewDownloadedCount
    ''' decides whether a restart is offered.
    ''' </summary>
    Private Sub DownloadFiles()
        Dim c As Integer
        Dim Liste As List(Of String)
        Dim Link As String
        Dim FileSize As Integer
        Dim cc As Cursor = Cursor.Current

        If Visible = True Then Cursor.Current = Cursors.WaitCursor

        For c = 0 To dgv.Rows.Count - 1
            Try
                dgv.ClearSelection()
                dgv.FirstDisplayedScrollingRowIndex = Math.Max(0, c - 3)
                dgv.Rows(c).Selected = True
                FileSize = dgv.Rows(c).Cells("dgv_filesize").Tag
                Liste = New List(Of String)

                If dgv.Rows(c).Cells("dgv_use").Value = True Then
                    Liste.AddRange(dgv.Rows(c).Cells("dgv_onlinelink").Value.ToString.Split("|"))
                    For Each Link In Liste
                        Try
                            cDownloader.ReadFileFromWebSite(c, Link, FileSize)
                            ' The log keeps the slash, e.g. a link ending in "/a.dll" logs
                            ' "/a.dll".
                            Log("Downloading file: " & Link.Substring(Link.LastIndexOf("/")))
                        Catch ex As Exception
                        End Try
                    Next
                End If
            Catch ex As Exception

            End Try
        Next

        Cursor.Current = cc

        dgv.ClearSelection()
        dgv.FirstDisplayedScrollingRowIndex = 0

        chkDownload.Checked = False

        If _NewDownloadedCount > 0 Then
            btnRestart.Enabled = True
            Msg("Click the restart button to restart the software.")
        Else
            Msg("Download with unknown errors!" & vbNewLine & "Perhaps you are not logged in as admin!")
        End If

    End Sub

    ''' <summary>
    ''' Writes the received bytes to "&lt;FileName&gt;.new" beside the target and computes its MD5.
    ''' When the row has a server hash, the two are compared ignoring case, and a mismatch deletes
    ''' the file and reports an error. With no server hash the file is accepted unchecked.
    ''' </summary>
    Private Sub cDownloader_FileDownloaded(ByVal Index As Integer, ByVal Url As String, ByVal Data() As Byte) Handles cDownloader.FileDownloaded
        Dim i As Integer = Index
        Dim ui As clsUpdateInfo
        Dim fi As FileInfo
        Dim Hash As String

        Try
            ui = dgv.Rows(i).Cells("dgv_object").Value
            fi = New FileInfo(ui.ModuleInfo.FileName & ".new")

            Try
                If fi.Exists Then fi.Delete()
                My.Computer.FileSystem.WriteAllBytes(fi.FullName, Data, False)
                Hash = GetMD5Hash(fi)
                dgv.Rows(i).Cells("dgv_downloadedhash").Value = Hash
                If Not String.IsNullOrEmpty(CStr(dgv.Rows(i).Cells("dgv_onlinehash").Value)) AndAlso String.Equals(Hash, CStr(dgv.Rows(i).Cells("dgv_onlinehash").Value), StringComparison.OrdinalIgnoreCase) = False Then
                    fi.Delete()
                    Throw New IOException("Downloaded file does not match the server hash: " & fi.Name)
                End If
                dgv.Rows(i).Cells("dgv_stateimage").Value = imgInfo.Images("OkDownloadIcon.png")
                dgv.Rows(i).Cells("dgv_progress").Value = ProgressImage(100)
                Log("File successful downloaded: " & fi.Name)
                _NewDownloadedCount += 1
            Catch ex As Exception
                dgv.Rows(i).Cells("dgv_stateimage").Value = imgInfo.Images("ErrorIcon.png")
                Log("Error while saving file: " & fi.Name & " " & ex.Message)
            End Try

        Catch ex As Exception
            Try
                dgv.Rows(i).Cells("dgv_stateimage").Value = imgInfo.Images("ErrorIcon.png")
                Log("Errow while downloading file: " & ex.Message)
            Catch exx As Exception
            End Try

        End Try
    End Sub

    ''' <summary>
    ''' Redraws the row's progress bar. Errors, such as a missing row, are ignored.
    ''' </summary>
    Private Sub cDownloader_Progress(ByVal Index As Integer, ByVal Url As String, ByVal Value As Single) Handles cDownloader.Progress
        Try
            Dim i As Integer = Index
            dgv.Rows(i).Cells("dgv_progress").Value = ProgressImage(Value)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The download button's icon follows its Enabled state; btnRestart_EnabledChanged does the
    ''' same for restart.
    ''' </summary>
    Private Sub chkDownload_EnabledChanged(sender As Object, e As EventArgs) Handles chkDownload.EnabledChanged
        If chkDownload.Enabled = True Then
            chkDownload.BackgroundImage = imgInfo.Images("DownloadIcon.png")
        Else
            chkDownload.BackgroundImage = imgInfo.Images("DownloadIcon_off.png")
        End If
    End Sub

    Private Sub btnRestart_EnabledChanged(sender As Object, e As EventArgs) Handles btnRestart.EnabledChanged
        If btnRestart.Enabled = True Then
            btnRestart.BackgroundImage = imgInfo.Images("RestartIcon.png")
        Else
            btnRestart.BackgroundImage = imgInfo.Images("RestartIcon_off.png")
        End If
    End Sub

    Private Sub btnRestart_Click(sender As Object, e As EventArgs) Handles btnRestart.Click
        RestartSoftware()
    End Sub

    ''' <summary>
    ''' Looks for FileRenamer.exe first under AppPath, then beside the executable, and requires its
    ''' version info to carry a fixed company name. It then starts it with arguments to rename the
    ''' "*.new" files and run the entry program, and raises OnRestartRequest so the host can exit.
    ''' </summary>
    Private Sub RestartSoftware()
        Dim fiRename As FileInfo = New FileInfo(AppPath() & "FileRenamer.exe")
        Dim fiEntry As FileInfo
        Dim fileversion As FileVersionInfo
        Dim Comment As String

        If fiRename.Exists = False Then
            fiRename = New FileInfo(New FileInfo(System.Windows.Forms.Application.ExecutablePath).DirectoryName & "\FileRenamer.exe")
        End If

        If fiRename.Exists = False Then
            Msg("File renamer not found!Please rename the .new files in the application folder without the .new extension." & vbNewLine & fiRename.FullName)
            Exit Sub
        End If

        fileversion = FileVersionInfo.GetVersionInfo(fiRename.FullName)

        If fileversion.CompanyName <> "MIVEFEN" Then
            Msg("Bad file" & vbNewLine & fiRename.FullName)
            Exit Sub
        End If

        fiEntry = New FileInfo(New Uri(System.Reflection.Assembly.GetEntryAssembly.CodeBase).LocalPath)
        If chkBeta.Checked = True Then
            ' For example, "C:\App\app.exe" becomes "C:\App\app_BETA.exe". The beta entry is used
            ' only if that file exists.
            Dim fiBetaEntry As FileInfo = New FileInfo(fiEntry.FullName.Replace(fiEntry.Extension, _BetaWord & fiEntry.Extension))
            If fiBetaEntry.Exists = True Then fiEntry = fiBetaEntry
        End If

        ' Each value is quoted. The folder is the renamer's own directory, and mask1 selects the
        ' downloaded ".new" files.
        Comment = "folder=""" & fiRename.DirectoryName & """ autorun=1 autoclose=1 run=""" & fiEntry.FullName & """ mask1=""*.new"" mask2="""" autoexe=0"

        Try
            Process.Start(fiRename.FullName, Comment)
            ' The host is asked to restart only after the renamer process has started.
            RaiseEvent OnRestartRequest()
        Catch ex As Exception
            Log("File renamer could not be started: " & ex.Message)
            Msg("File renamer could not be started!" & vbNewLine & fiRename.FullName & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Initialize runs right after designer setup, so the form is created hidden and transparent.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialize()
    End Sub

    ''' <summary>
    ''' Turning beta on needs confirmation. Declining unchecks the box, which re-raises this event
    ''' but skips the block. Accepting creates a desktop shortcut to the "_BETA" variant of the
    ''' executable.
    ''' </summary>
    Private Sub chkBeta_CheckedChanged(sender As Object, e As EventArgs) Handles chkBeta.CheckedChanged

        If chkBeta.Checked = True Then
            If MsgBox("By checking this beta-option you recognize that this versions can be buggy and it is possible to destroy your data!" & vbNewLine & "Accept?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                chkBeta.Checked = False
                Exit Sub
            End If

            Dim fi As FileInfo = New FileInfo(System.Windows.Forms.Application.ExecutablePath)
            fi = New FileInfo(fi.FullName.Substring(0, fi.FullName.Length - fi.Extension.Length) & _BetaWord & fi.Extension)
            CreateShortCutFile(fi, Nothing, ShortCutEnum.toDesktop, False)
        End If

    End Sub

    ''' <summary>
    ''' One-shot timer: it disables itself, then restores opacity and the taskbar entry.
    ''' </summary>
    Private Sub TimerMakeVisibleAtStartUp_Tick(sender As Object, e As EventArgs) Handles TimerMakeVisibleAtStartUp.Tick
        TimerMakeVisibleAtStartUp.Enabled = False

        Me.ShowInTaskbar = True
        Me.Opacity = 1.0
    End Sub

    ''' <summary>
    ''' Stages in run order, starting at 1. TimerCheck_Tick advances with += 1, so inserting or
    ''' reordering members changes the stage sequence.
    ''' </summary>
    Private Enum ProgressEnum
        None = 1
        Start
        ServerCheck
        CreatingMainUpdateLog
        CreatingModuleList
        CheckForWebVersion
        FilterResult
        Finished
    End Enum
End Class
