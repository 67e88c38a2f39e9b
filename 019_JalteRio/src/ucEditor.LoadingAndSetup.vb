' Loads a saved editor model (a .pip file) into the control, and sets the control up when it is
' constructed. A load starts by choosing a file: the parameterless-path overload picks
' LastSetting.pip or a .pip from the models folder. It then fills a ThreadLoadArgs and either
' starts a background thread or calls LoadSettingFromFileNow directly. That method pauses
' MainConnect, clears and reloads the plugin and connection lists through clsFileIo, and restores
' the view through LoadMainSettings, which marshals to the UI thread. Finally it records the file
' in the recent-files setting. FilterBasePropertyList decides which plugin properties are visible,
' and the constructor, Initialize and the plugin menu builder prepare the shared lists, folders
' and menus that loading relies on.
Imports MAINInterface
Imports System.Drawing.Imaging
Imports JalteRio.TB.Math
Imports System.IO
Imports JalteRio.TB.SystemMain
Imports JalteRio.TB.FileSystem

Partial Public Class ucEditor
    Inherits UserControl

#Region "Load Setting From File"

    ''' <summary>
    ''' Prefers LastSetting.pip in the application folder. If that file is missing, it falls back to
    ''' the last entry returned by GetAllSettings(False), in whatever order GetFiles listed the
    ''' models folder. The event is raised with the chosen path even when no file exists, but
    ''' loading happens only if the file is really there.
    ''' </summary>
    Public Sub LoadSettingFromFile(ByVal CreateNewPluginsAndConnectionsIfNeeded As Boolean)
        'Suche zuletzt verwendetes File und lade dieses
        Dim fi As New FileInfo(AppPath() & "LastSetting.pip")
        If fi.Exists = False Then
            Dim LAllSett As New List(Of FileInfo)
            LAllSett = GetAllSettings(False)
            If LAllSett IsNot Nothing Then
                If LAllSett.Count > 0 Then
                    fi = LAllSett.Item(LAllSett.Count - 1)
                End If
            End If
        End If

        Try
            ' Exceptions thrown by event handlers are swallowed, so a failing subscriber cannot
            ' stop the load below.
            RaiseEvent AvailablePluginLoaded(Nothing, False, fi.FullName)
        Catch ex As Exception

        End Try

        If fi IsNot Nothing AndAlso fi.Exists Then
            LoadSettingFromFile(fi, CreateNewPluginsAndConnectionsIfNeeded)
        End If
    End Sub

    ''' <summary>
    ''' Builds a throwaway connection that names the main connector's "Connect" property and reports
    ''' it with the connector's current Connect state, so listeners can redraw it like any other
    ''' connection change.
    ''' </summary>
    Private Sub MainConnector_PropertyChanged(ByVal ClassGuid As String)
        Dim Conn As New Editor.PropertyConnection
        Conn.GuidFrom = MainConnectorInstance.Guid
        Conn.PaintPluginFrom_SelectedPublicProperty = "Connect"

        RaiseEvent ConnectionChanged(Conn, MainConnectorInstance.Connect)
    End Sub

    ''' <summary>
    ''' With the flag set, every sibling folder of the system folder is searched for a "models"
    ''' subfolder. For example, a system folder of C:\Docs\_sys\ has the parent C:\Docs, so
    ''' C:\Docs\*\models\ is scanned. Without the flag only the system folder's own models folder is
    ''' used. The list is empty, never Nothing, when nothing is found.
    ''' </summary>
    Public Function GetAllSettings(ByVal UseParentFolderForSearchToo As Boolean) As List(Of FileInfo)
        Dim L As New List(Of FileInfo)
        Dim di As New DirectoryInfo(clsHelper.SysFolder)

        If UseParentFolderForSearchToo Then
            For Each SubDi As DirectoryInfo In di.Parent.GetDirectories
                Dim ModelsSubDir As New DirectoryInfo(Path.Combine(SubDi.FullName, "models\"))
                If ModelsSubDir.Exists Then
                    AddAllPipFileFromThisFolder(ModelsSubDir, L)
                End If
            Next
        Else
            ' The trailing backslash is trimmed so that "C:\Docs\_sys\" becomes
            ' "C:\Docs\_sys\models" and not a path with a doubled separator.
            Dim ModelsDir As New DirectoryInfo(clsHelper.SysFolder.TrimEnd("\"c) & "\models")
            AddAllPipFileFromThisFolder(ModelsDir, L)
        End If

        Return L
    End Function

    ''' <summary>
    ''' Only .pip files directly inside the folder are added; subfolders are not searched.
    ''' </summary>
    Private Sub AddAllPipFileFromThisFolder(ByVal di As DirectoryInfo, ByRef L As List(Of FileInfo))
        ' A models folder not yet created holds no models.
        If Not di.Exists Then Exit Sub
        For Each SubFi As FileInfo In di.GetFiles("*.pip")
            L.Add(SubFi)
        Next
    End Sub

    Public Function GetAllPlugins() As List(Of clsPiaPlugins.PluginInfoStructure)
        ' Returns Nothing, not an empty list, while the plugin manager does not exist yet, so
        ' callers must check for both.
        If cPiaPlugins Is Nothing Then Return Nothing
        Return cPiaPlugins.LOperatingPluginInfos
    End Function

    ''' <summary>
    ''' LoadSettingFromFileNow may run on a background thread, so this method re-invokes itself on
    ''' the UI thread before touching controls. Each value passes the control's current value as the
    ''' default. A new clsXmlBuilder replaces _cXml on every call.
    ''' </summary>
    Private Sub LoadMainSettings(ByVal fi As FileInfo)
        If Me.InvokeRequired Then
            Dim del As New FileArgsDelegate(AddressOf LoadMainSettings)
            Me.Invoke(del, New Object() {fi})
        Else
            Dim TextReadZoom As String = ""
            Dim TextReadHScroll As String = ""
            Dim TextReadVScroll As String = ""
            _cXml = New clsXmlBuilder
            _cXml.TimeForModificationSeconds = 60
            _cXml.SaveModifyFlagAfterReadSingleValue = True
            Dim d As Single

            'Lade Zoom
            If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "MasterInfo", "ZoomPercent", TextReadZoom, TrackBarZoomMain.Value) Then
                ' The control's range is widened instead of the value being limited. A saved zoom
                ' of 250 with a Maximum of 200 raises Maximum to 250, so that assigning Value
                ' cannot throw an out-of-range exception. The Single is converted to Integer on
                ' assignment.
                d = myVal(TextReadZoom)
                If TrackBarZoomMain.Minimum > d Then TrackBarZoomMain.Minimum = d
                If TrackBarZoomMain.Maximum < d Then TrackBarZoomMain.Maximum = d
                TrackBarZoomMain.Value = d
            End If

            'Lade Hori
            If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "MasterInfo", "HoricontalScroll", TextReadHScroll, HScrollBar1.Value) Then
                d = myVal(TextReadHScroll)
                If HScrollBar1.Minimum > d Then HScrollBar1.Minimum = d
                If HScrollBar1.Maximum < d Then HScrollBar1.Maximum = d
                HScrollBar1.Value = d
            End If

            'Lade Vertical
            If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "MasterInfo", "VerticalScroll", TextReadVScroll, VScrollBar1.Value) Then
                d = myVal(TextReadVScroll)
                If VScrollBar1.Minimum > d Then VScrollBar1.Minimum = d
                If VScrollBar1.Maximum < d Then VScrollBar1.Maximum = d
                VScrollBar1.Value = d
            End If

            'Lade Canvasgröße
            If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "MasterInfo", "CanvasSizeWidth", TextReadVScroll, CanvasSize.Width) Then
                ' The text buffer of the vertical scroll value is reused here. The width read is
                ' passed through myTrim with the bounds 100 and 20099, and the current height is
                ' kept.
                CanvasSize = New Size(myTrim(myVal(TextReadVScroll), 100, 20099), CanvasSize.Height)
            End If

            If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "MasterInfo", "CanvasSizeHeight", TextReadVScroll, CanvasSize.Height) Then
                ' Uses the width that was possibly just loaded above, so the two reads must stay
                ' in this order.
                CanvasSize = New Size(CanvasSize.Width, myTrim(myVal(TextReadVScroll), 100, 20099))
            End If

            RefreshUserControl()
        End If
    End Sub

    Public Sub LoadSettingFromFile(ByVal fi As FileInfo, ByVal CreateNewPluginsAndConnectionsIfNeeded As Boolean)
        ' Callers of this overload always get the disconnect-before-load step.
        LoadSettingFromFile(fi, CreateNewPluginsAndConnectionsIfNeeded, False)
    End Sub

    Public Sub LoadSettingFromFile(ByVal fi As FileInfo, ByVal CreateNewPluginsAndConnectionsIfNeeded As Boolean, ByVal SuppressConnectionDisconnector As Boolean)
        Dim args As New ThreadLoadArgs
        args.fi = fi
        args.CreateNewPluginsAndConnectionsIfNeeded = CreateNewPluginsAndConnectionsIfNeeded
        args.SuppressConnectionDisconnector = SuppressConnectionDisconnector
        ' LastLoadedFile is set before loading starts, so it names the file even if the load later
        ' fails or is still running on a thread.
        LastLoadedFile = fi

        ' _UseThreading is False after construction. When it is True, this method returns before
        ' the load has finished. The thread is a background thread, so it does not keep the
        ' process alive on exit.
        If _UseThreading Then
            Dim Thr As New Threading.Thread(AddressOf LoadSettingFromFileNow)
            Thr.Name = "ucEditor:LoadSettingFromFile"
            Thr.IsBackground = True
            Thr.Start(args)
        Else
            LoadSettingFromFileNow(args)
        End If
    End Sub

    ''' <summary>
    ''' The order of these steps matters. Connections are paused and disconnected first, the lists
    ''' are cleared, clsFileIo fills them, and only then are view settings and connection cleanup
    ''' applied. The view settings and CleanConnectionList run only in create-new mode.
    ''' </summary>
    Public Sub LoadSettingFromFileNow(ByVal args As ThreadLoadArgs)
        Dim LIo As New clsFileIo
        AddHandler LIo.SendMessage, AddressOf cPiaPlugins_SendMessage
        ' Holds the MainConnect state from before the load. It is restored afterwards even when
        ' the disconnect step is skipped.
        Dim BDBG_PauseProperty As Boolean = MainConnect
        If Not args.SuppressConnectionDisconnector Then
            MainConnect = False
            DisconnectAndOverwriteAllConnectionsAndRuns() 'Zu Save beendet vorhandene Runs, da der Sinn beim Laden dahin ist.
        End If

        If args.CreateNewPluginsAndConnectionsIfNeeded Then
            ClearAllPlugins()
            ClearAllConnections()
        End If

        LIo.Load(args.fi, _LPaintPlugins, _LConnections, cPiaPlugins, MainConnectorInstance, args.CreateNewPluginsAndConnectionsIfNeeded) 'MainConnector wird überschrieben
        If args.CreateNewPluginsAndConnectionsIfNeeded Then LoadMainSettings(args.fi)
        If args.CreateNewPluginsAndConnectionsIfNeeded Then CleanConnectionList()

        MainConnect = BDBG_PauseProperty

        ' RecentFiles is separated by ';'. Wrapping it in ';' makes Contains match whole entries
        ' only, so "a.pip" is not found inside "xa.pip". Starting from "", adding C:\x.pip gives
        ' "C:\x.pip;".
        Dim SettingList As String = ";" & My.MySettings.Default.RecentFiles & ";"
        If Not SettingList.Contains(";" & args.fi.FullName & ";") Then
            ' Prefixing with "" turns a Nothing setting into "". Trimming the ';' characters lets
            ' exactly one separator be added: "C:\a.pip;" becomes "C:\a.pip", then
            ' "C:\a.pip;C:\b.pip;".
            Dim ExistingList As String = ("" & My.MySettings.Default.RecentFiles).Trim(";"c)
            My.MySettings.Default.RecentFiles = If(ExistingList = "", "", ExistingList & ";") & args.fi.FullName & ";"
            My.MySettings.Default.Save()
            RefreshRecentLoadedFiles()
        End If

        RefreshUserControl()
    End Sub

    ''' <summary>
    ''' Runs two passes. The first walks the list backwards and pushes each source property with the
    ''' flag False. Connections from the main connector that end at a "Connect" property are skipped
    ''' in that pass. After sorting, the second pass walks forwards and pushes every connection
    ''' again with the flag True.
    ''' </summary>
    Public Sub ReconnectAllConnectionsToPlugins() 'Verbindet die Verbindungsliste mit den *geladenen Plugins*
        Dim Conn As Editor.PropertyConnection
        Dim I As Integer

        'MainReconnect (clsMainConnector)
        For I = _LConnections.Count - 1 To 0 Step -1 'I kehrt die Reihenfolge der Verbindungen um, damit die Ebenen korrekt gruppiert werden (auf die erste Ebene wird nun der letzten Verbindung hergestellt)
            Conn = _LConnections.Item(I)

            Dim bolRetValue As Boolean

            If Conn.PaintPluginFrom IsNot Nothing Then bolRetValue = True
            ' The flag is reset each iteration, so only the checks below decide whether the first
            ' pass uses this connection.
            bolRetValue = True
            If Conn.GuidFrom = MainConnectorInstance.Guid Then 'Klassen Initialisierung durch den Benutzer mit der Klasse clsMainConnector ist scheinbar nicht Nothing (vielleicht da immer Memory in Class1 vorhanden ist)
                If Conn.PaintPluginTo_SelectedPublicProperty = "Connect" Then bolRetValue = False
            End If
            If bolRetValue AndAlso Conn.PaintPluginFrom Is Nothing Then bolRetValue = False
            ' AndAlso stops at the previous check, so a missing PaintPluginFrom never reaches the
            ' .Plugin access.
            If bolRetValue AndAlso Conn.PaintPluginFrom.Plugin Is Nothing Then bolRetValue = False

            If bolRetValue Then
                SetPropertyValue(Conn.PaintPluginFrom.Plugin.Guid, Conn.PaintPluginFrom.Plugin.ClassName, Conn.PaintPluginFrom_SelectedPublicProperty, False)
                RaiseEvent ConnectionChanged(Conn, False) 'Zeichne ggf. Plugins neu und ignoriere Change-Event (daher False) (Ignoriert auch bei der Sortierung den Letzterzeugt-Status)
            End If
        Next

        'PluginReconnect (clsPlugins)
        clsFileIo.SortConnections(_LConnections) 'WICHTIG
        If ShowConnections Then fConnections.SetConnectionList(_LConnections)
        I = 0
        Do While I <= _LConnections.Count - 1 'I  kehrt die Reihenfolge nicht um, damit Z.B. ein TB.Audio.Recorder beim Laden eines Properties mit dem Status von
            Conn = _LConnections.Item(I)
            If Conn.PaintPluginFrom IsNot Nothing Then
                ' A source paint plugin without a loaded plugin cannot be reconnected, so a
                ' diagnostic text is built instead. Answering No sets _SeeErrorAgain to False.
                ' Nothing in this file sets it back, so later errors of this kind stay silent.
                If Conn.PaintPluginFrom.Plugin Is Nothing Then
                    Dim A1 As String = "#Error #542 in ucEditor: Error while Reconnecting to plugins!" & vbNewLine
                    If Conn.PaintPluginFrom IsNot Nothing Then A1 &= "Conn.PaintPluginFrom: " & Conn.PaintPluginFrom.PluginClassName & ", GUID: " & Conn.PaintPluginFrom.RecommendedGuid & ", Pugin: NOTHING" & vbNewLine
                    If Conn.PaintPluginTo IsNot Nothing Then
                        If Conn.PaintPluginTo.Plugin IsNot Nothing Then
                            A1 &= "Conn.PaintPluginTo: " & Conn.PaintPluginTo.PluginClassName & ", GUID: " & Conn.PaintPluginTo.RecommendedGuid & ", Plugin: OK" & vbNewLine
                        Else
                            A1 &= "Conn.PaintPluginTo: " & Conn.PaintPluginTo.PluginClassName & ", GUID: " & Conn.PaintPluginTo.RecommendedGuid & ", Plugin: NOTHING" & vbNewLine
                        End If
                    End If
                    If _SeeErrorAgain Then
                        If MessageBox.Show("Stop again on error?" & vbNewLine & vbNewLine & A1, "Error", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then _SeeErrorAgain = False
                    End If
                Else
                    SetPropertyValue(Conn.PaintPluginFrom.Plugin.Guid, Conn.PaintPluginFrom.Plugin.ClassName, Conn.PaintPluginFrom_SelectedPublicProperty, True)
                    RaiseEvent ConnectionChanged(Conn, True) 'Zeichne ggf. Plugins neu und ignoriere Change-Event
                End If
            End If
            I += 1
        Loop
    End Sub

    Public Sub RefreshPluginInfosFromDirectory()
        cPiaPlugins.RefreshPluginInfosFromDirectory()
    End Sub

    Private Sub ucEditor_OnError(ByVal ex As Exception)
        RaiseEvent OnError(Me, ex)
    End Sub

#End Region

    ''' <summary>
    ''' Field defaults are set before InitializeComponent. Initialize runs after it because
    ''' Initialize uses designer-created controls such as the file dialogs. An index of -1 means
    ''' that no plugin, connection or moving object is selected.
    ''' </summary>
    Public Sub New()
        UseMouseScroll = True
        UseForwardProperty = True
        UseMonitorProperty = False
        _LPaintPlugins = New List(Of clsPaintPlugin)
        _ObjectMovingIndex = -1
        _LastSelectedPluginIndex = -1
        _LastSelectedConnectionIndex = -1
        _ObjectsCountHoricontalVertical = 100
        _cArrow = New clsArrow(clsArrow.SimpleObjectEnum.Arrow)
        _strMainConnector = "clsMainConnector"
        _SnapToGridActive = True
        _ZoomDoubleClickDate = Now
        fMessageBox = New frmMessageBox
        _SeeErrorAgain = True
        _MeasurePropertyProcessingTime = True
        ListSyncer = New Object
        _UseThreading = False
        LRecent = New List(Of FileInfo)
        PropBrush1 = New SolidBrush(Color.FromArgb(170, 230, 80, 0))
        PropBrush2 = New SolidBrush(Color.FromArgb(255, 230, 80, 0))
        cPropCache = New clsPropCache
        _DrawLines = True
        _ExtendedViewMode = False
        _ShowGuiObjects = True
        _ShowImages = False
        _SelectedPaintPluginIndex = -1
        CanvasSize = New Size(1500, 1200)
        ' _PauseStart is set one day in the past, so it lies well before any time measured from
        ' now.
        _PauseStart = DateTime.Now.Subtract(TimeSpan.FromDays(1))
        dlgbmSave = Nothing

        InitializeComponent()
        Initialize()
        If IsInDesignMode(Me) Then
            lblLocked.Visible = True
            lblLocked.Text = "Designmode"
        End If
        ' The drawing surface is sent behind the other child controls so they stay visible on top
        ' of it.
        pic.SendToBack()
    End Sub

    ''' <summary>
    ''' The names of the IBase properties are collected here; FilterBasePropertyList uses them to
    ''' hide base properties outside extended view. KeyDown handlers are attached only to direct
    ''' child controls, not to nested ones.
    ''' </summary>
    Private Sub Initialize()
        _FntSmall = New Font("Arial", 2.6F, FontStyle.Regular, GraphicsUnit.Pixel)
        _Fnt = New Font("Arial", 6.0F, FontStyle.Bold, GraphicsUnit.Pixel)
        _CurrentConnection = New Editor.PropertyConnection
        _LConnections = New List(Of Editor.PropertyConnection)
        _LBaseProperties = New List(Of String)
        Dim di As DirectoryInfo
        Dim fi As FileInfo
        Dim Value As String
        Dim ModelsDir As DirectoryInfo

        For Each PropInfo As Reflection.PropertyInfo In GetType(MAINInterface.TB.Projects.PluginManager.IBase).GetProperties
            _LBaseProperties.Add(PropInfo.Name)
        Next

        cPluginFinder = New clsPluginFinder
        cFindConnection = New clsFindConnection

        di = New DirectoryInfo(DocumentPath() & "_sys\")
        CreateDirectories(di)

        cPiaPlugins = New clsPiaPlugins
        RefreshUserControlNow()

        For Each Ctrl As Control In Me.Controls
            AddHandler Ctrl.KeyDown, AddressOf pic_KeyDown
        Next

        fi = New FileInfo(AppPath() & "application.ini")
        Value = "1"
        ' "1" is the default when the key is missing. Any value other than "0" leaves time
        ' measuring switched on.
        Value = IniFileReadSingleValue(fi.FullName, "Error handling", "MeasurePropertyProcessingTime", Value)
        If Value = "0" Then _MeasurePropertyProcessingTime = False

        ModelsDir = New DirectoryInfo(DocumentPath() & "_sys\models")
        OpenFileDialog1.InitialDirectory = ModelsDir.FullName
        OpenFileDialog2.InitialDirectory = ModelsDir.FullName
        SaveFileDialog1.InitialDirectory = ModelsDir.FullName
    End Sub

    ''' <summary>
    ''' Rebuilds the plugin menus from scratch. Each button's Tag carries its PluginInfoStructure,
    ''' which the click handlers read back. Menus left without entries are disabled, not hidden.
    ''' </summary>
    Private Sub ReloadPluginContextMenuList()
        INPUTToolStripMenuItem.DropDownItems.Clear()
        DSPToolStripMenuItem.DropDownItems.Clear()
        OUTPUTToolStripMenuItem.DropDownItems.Clear()
        UnknownPluginToolStripMenuItem.DropDownItems.Clear()
        Dim Btn As ToolStripButton

        For Each PluginInfo As clsPiaPlugins.PluginInfoStructure In cPiaPlugins.LAvailablePluginInfos.Values
            Btn = New ToolStripButton(PluginInfo.ClassName, PluginInfo.Icon48x48, AddressOf LoadPluginDll_Click)
            Btn.Tag = PluginInfo
            Select Case PluginInfo.PlugInType
                Case clsPiaPlugins.PluginTypeEnum.Input
                    INPUTToolStripMenuItem.DropDownItems.Add(Btn)
                Case clsPiaPlugins.PluginTypeEnum.Dsp
                    DSPToolStripMenuItem.DropDownItems.Add(Btn)
                Case clsPiaPlugins.PluginTypeEnum.Output
                    OUTPUTToolStripMenuItem.DropDownItems.Add(Btn)
                Case Else
                    UnknownPluginToolStripMenuItem.DropDownItems.Add(Btn)
            End Select
        Next

        ErrorToolStripMenuItem.DropDownItems.Clear()
        For Each ErrorInfo As clsPiaPlugins.PluginInfoStructure In cPiaPlugins.LErrorPluginInfos.Values
            Btn = New ToolStripButton(ErrorInfo.File.Name, ErrorInfo.Icon48x48, AddressOf LoadPluginDllError_Click)
            Btn.Tag = ErrorInfo
            ErrorToolStripMenuItem.DropDownItems.Add(Btn)
        Next

        INPUTToolStripMenuItem.Enabled = INPUTToolStripMenuItem.DropDownItems.Count > 0
        DSPToolStripMenuItem.Enabled = DSPToolStripMenuItem.DropDownItems.Count > 0
        OUTPUTToolStripMenuItem.Enabled = OUTPUTToolStripMenuItem.DropDownItems.Count > 0
        UnknownPluginToolStripMenuItem.Enabled = UnknownPluginToolStripMenuItem.DropDownItems.Count > 0
        ErrorToolStripMenuItem.Enabled = ErrorToolStripMenuItem.DropDownItems.Count > 0
    End Sub

    Private Sub LoadPluginDllError_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim PluginInfo As clsPiaPlugins.PluginInfoStructure = CType(DirectCast(sender, ToolStripButton).Tag, clsPiaPlugins.PluginInfoStructure)
        Try
            ' The explorer arguments open the containing folder with the faulty plugin file
            ' highlighted. A failure to start explorer is ignored.
            Process.Start("explorer.exe", "/e, /select,""" & PluginInfo.File.FullName & """")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadPluginDll_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim PluginInfo As clsPiaPlugins.PluginInfoStructure = CType(DirectCast(sender, ToolStripButton).Tag, clsPiaPlugins.PluginInfoStructure)
        LoadPiaDll(PluginInfo)
    End Sub

    ''' <summary>
    ''' Adds the plugin and, if it was created, places its paint plugin at the last recorded mouse
    ''' position. That position is snapped to the grid first and then scaled.
    ''' </summary>
    Private Sub LoadPiaDll(ByVal PluginInfo As clsPiaPlugins.PluginInfoStructure)
        If PluginInfo.ClassName IsNot Nothing Then
            cPiaPlugins.AddNewOperatingPlugin(PluginInfo, Nothing, -1)
            If PluginInfo.Plugin IsNot Nothing Then
                Dim PaintPlugin As clsPaintPlugin = cPluginFinder.GetPaintPluginByGuid(PluginInfo.Plugin.Guid, _LPaintPlugins)
                PaintPlugin.Position = MousePosScaled(PosToGridPos(_OldMousePos))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each coordinate is rounded to the nearest grid multiple. With a 10x10 grid, (23.4, 37)
    ''' becomes (20, 40). Math.Round rounds halves to even, so X = 25 gives 25/10 = 2.5, which
    ''' becomes 2, and the result is 20.
    ''' </summary>
    Private Function PosToGridPos(ByVal Pos As PointF) As PointF
        If Not _SnapToGridActive Then
            Return Pos
        Else
            Return New Point(CInt(Math.Round(Pos.X / _Grid.Width) * _Grid.Width), CInt(Math.Round(Pos.Y / _Grid.Height) * _Grid.Height))
        End If
    End Function

    Private Function PosToGridPos(ByVal Pos As Point) As Point
        ' Both branches already produce whole numbers for integer input, so Truncate loses
        ' nothing.
        Return Point.Truncate(PosToGridPos(New PointF(Pos.X, Pos.Y)))
    End Function

    ''' <summary>
    ''' Counts only the properties kept by FilterBasePropertyList, so angular positions follow the
    ''' visible properties, not all public ones.
    ''' </summary>
    Private Function IndexToAnglePos(ByVal Index As Integer, ByVal PaintProp As clsPaintPlugin) As PointF
        If PaintProp.Plugin Is Nothing Then
            Return Point.Empty
        Else
            Dim PropCount As Integer
            Dim LProps As List(Of String) = Nothing
            If PaintProp IsNot Nothing AndAlso PaintProp.Plugin IsNot Nothing Then
                FilterBasePropertyList(LProps, PaintProp.Plugin.Guid)
                PropCount = LProps.Count
            Else
                PropCount = PaintProp.PublicProperties.Count
            End If
            Return IndexToAnglePos(Index, PropCount, PaintProp)
        End If
    End Function

    ''' <summary>
    ''' Builds the visible property list of one plugin in its original key order. Names starting
    ''' with "REM" are dropped, and so are IBase names unless extended view is on; GroupName comes
    ''' back while GUI objects are shown. Any property used by a connection is re-added, except
    ''' standard or GUI connections that the current mode hides. Example: keys [Volume, REMNote,
    ''' GuiColor, Gain], none of them IBase names, GUI hidden, one connection on REMNote. This gives
    ''' [Volume, REMNote, Gain].
    ''' </summary>
    Private Sub FilterBasePropertyList(ByRef LToUse As List(Of String), ByVal PluginGuid As String)
        Dim LConnected As New List(Of String)
        Dim LRem As New List(Of String)
        Dim LRemove As New List(Of String)
        LToUse = New List(Of String)
        Dim LOrdered As New List(Of String)
        Dim PropName As String
        Dim I As Integer
        Dim Conn As Editor.PropertyConnection

        For Each PaintPlugin As clsPaintPlugin In _LPaintPlugins
            If PaintPlugin IsNot Nothing AndAlso PaintPlugin.Plugin IsNot Nothing Then
                If PaintPlugin.Plugin.Guid = PluginGuid Then
                    LToUse.AddRange(PaintPlugin.PublicProperties.Keys)
                    LOrdered.AddRange(PaintPlugin.PublicProperties.Keys)
                End If
            End If
        Next

        For Each PropName In LToUse
            If PropName.StartsWith("REM") Then LRem.Add(PropName)
        Next

        If Not _ExtendedViewMode Then
            For Each PropName In _LBaseProperties
                LToUse.Remove(PropName)
                If _ShowGuiObjects And PropName.ToLower = "groupname" Then LToUse.Add(PropName)
            Next
        End If

        If Not _ShowGuiObjects Then
            For Each PropName In LToUse
                ' Matches "gui" without "guid", case-insensitively, so "GuiColor" is hidden but
                ' "PluginGuid" is kept.
                If PropName.ToLower.Contains("gui") And Not PropName.ToLower.Contains("guid") Then LRemove.Add(PropName)
            Next
        End If

        I = 0
        Do While I <= _LConnections.Count - 1
            Conn = _LConnections.Item(I)
            If Conn.PaintPluginFrom IsNot Nothing AndAlso Conn.PaintPluginFrom.Plugin IsNot Nothing Then
                If Conn.PaintPluginFrom.Plugin.Guid = PluginGuid Then
                    If Not _ExtendedViewMode AndAlso IsStandardConnection(Conn) Then LRemove.Add(Conn.PaintPluginFrom_SelectedPublicProperty)
                    If Not _ShowGuiObjects AndAlso IsGuiConnection(Conn) Then LRemove.Add(Conn.PaintPluginFrom_SelectedPublicProperty)
                    LConnected.Add(Conn.PaintPluginFrom_SelectedPublicProperty)
                End If
            End If
            If Conn.PaintPluginTo IsNot Nothing AndAlso Conn.PaintPluginTo.Plugin IsNot Nothing Then
                If Conn.PaintPluginTo.Plugin.Guid = PluginGuid Then
                    If Not _ExtendedViewMode AndAlso IsStandardConnection(Conn) Then LRemove.Add(Conn.PaintPluginTo_SelectedPublicProperty)
                    If Not _ShowGuiObjects AndAlso IsGuiConnection(Conn) Then LRemove.Add(Conn.PaintPluginTo_SelectedPublicProperty)
                    LConnected.Add(Conn.PaintPluginTo_SelectedPublicProperty)
                End If
            End If
            I += 1
        Loop

        ' These three steps run in this order, so being connected overrides the REM rule, while
        ' LRemove overrides both.
        For Each PropName In LRem
            If LToUse.Contains(PropName) Then LToUse.Remove(PropName)
        Next

        For Each PropName In LConnected
            If Not LToUse.Contains(PropName) Then LToUse.Add(PropName)
        Next

        For Each PropName In LRemove
            If LToUse.Contains(PropName) Then LToUse.Remove(PropName)
        Next

        I = 0
        Do While I <= LOrdered.Count - 1
            PropName = LOrdered.Item(I)
            If Not LToUse.Contains(PropName) Then
                LOrdered.Remove(PropName)
                I -= 1
            End If
            I += 1
        Loop

        LToUse = LOrdered
    End Sub

    ''' <summary>
    ''' Judges only the source property: "SetGuiValue" counts, "TargetGuid" does not. A connection
    ''' without a source plugin is never treated as a GUI connection.
    ''' </summary>
    Private Function IsGuiConnection(ByVal Conn As Editor.PropertyConnection) As Boolean
        Dim Valid As Boolean = True
        Dim IsGui As Boolean = False
        If Valid AndAlso Conn.PaintPluginFrom Is Nothing Then Valid = False
        If Valid AndAlso Conn.PaintPluginFrom.Plugin Is Nothing Then Valid = False
        If Valid Then
            If Conn.PaintPluginFrom_SelectedPublicProperty.ToLower.Contains("gui") And Not Conn.PaintPluginFrom_SelectedPublicProperty.ToLower.Contains("guid") Then IsGui = True
        End If
        Return IsGui
    End Function

    ''' <summary>
    ''' Returns True only when the main connector's "Connect" property feeds the "Connect" or "Run"
    ''' property of a different plugin. Each check is guarded by Valid, so missing ends are never
    ''' dereferenced and simply give False.
    ''' </summary>
    Private Function IsStandardConnection(ByVal Conn As Editor.PropertyConnection) As Boolean
        Dim Valid As Boolean = True
        If Valid AndAlso Conn.PaintPluginFrom Is Nothing Then Valid = False
        If Valid AndAlso Conn.PaintPluginFrom.Plugin Is Nothing Then Valid = False
        If Valid AndAlso Conn.PaintPluginFrom.Plugin.Guid <> MainConnectorInstance.Guid Then Valid = False
        If Valid AndAlso Conn.PaintPluginFrom_SelectedPublicProperty <> "Connect" Then Valid = False
        If Valid AndAlso Conn.PaintPluginTo Is Nothing Then Valid = False
        If Valid AndAlso Conn.PaintPluginTo.Plugin Is Nothing Then Valid = False
        If Valid AndAlso Conn.PaintPluginTo.Plugin.Guid = MainConnectorInstance.Guid Then Valid = False
        Dim IsStandard As Boolean
        If Valid Then
            IsStandard = False
            If Conn.PaintPluginTo_SelectedPublicProperty = "Connect" Then IsStandard = True
            If Conn.PaintPluginTo_SelectedPublicProperty = "Run" Then IsStandard = True
        End If
        Return Valid And IsStandard
    End Function

End Class
