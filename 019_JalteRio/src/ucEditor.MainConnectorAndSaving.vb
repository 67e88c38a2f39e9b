' Wires a central main connector plugin to every other operating plugin and saves the editor
' layout. Setting MainConnect to True first makes sure each other plugin has property connections
' from the connector's Connect output to its Connect and Run inputs. It then switches the
' connector on, reconnects everything, and writes parent and title data into the plugins'
' clsGuiInfo properties by reflection. Entries in _LPaintPlugins are matched to operating plugins
' by Guid, with a class-name fallback for the main connector. Saving writes plugins and
' connections through clsFileIo, then overwrites master values in the same file through XML, then
' records the path among the recent files.
Imports System.IO
Imports System.Reflection
Imports MAINInterface
Imports MAINInterface.TB.Canvas
Imports MAINInterface.TB.Projects.PluginManager
Imports JalteRio.PiaEditor
Imports JalteRio.TB
Imports JalteRio.TB.SystemMain
Imports JalteRio.TB.FrmMain
Imports JalteRio.TB.Log
Imports JalteRio.TB.Forms
Imports JalteRio.TB.Banal
Imports JalteRio.TB.PiaEditor
Imports JalteRio.Editor
Imports JalteRio.FrmMain

Partial Public Class ucEditor
    Inherits UserControl

    'Controls

    'Privates
    '    From File

    '    Misc

    'Public Events

#Region "Main Connector"

    ''' <summary>
    ''' The getter reports False when there is no main connector instance.
    ''' </summary>
    Public Property MainConnect() As Boolean
        Get
            If MainConnectorInstance() IsNot Nothing Then
                Return MainConnectorInstance().Connect
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Leaving early when the state already matches means that setting True twice neither
            ' adds connections nor raises ReceivingMessage a second time.
            If MainConnect = value Then Exit Property

            ' Connections are created before the connector's Connect flag is set and before
            ' ReconnectAllConnectionsToPlugins runs, so the reconnect already sees the new
            ' entries. GUI info is completed last, once connections are in place.
            If value Then
                MainConnectConnect()
                MainConnectRun()
                MainConnectorInstance().Connect = True
                ReconnectAllConnectionsToPlugins()
                CompleteGuiObjectInfo()
                RaiseEvent ReceivingMessage(Me, "MainConnect", value, Nothing, Nothing)
            Else
                ' Switching off only clears the connector's flag; connections added by earlier
                ' connects stay in _LConnections.
                MainConnectorInstance().Connect = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets Run and Connect to False on each paint plugin that implements IBase, except the entry
    ''' whose Title equals the main connector's title. Entries without a loaded plugin are skipped,
    ''' and a Nothing list does nothing.
    ''' </summary>
    Public Sub DisconnectAndOverwriteAllConnectionsAndRuns()
        If _LPaintPlugins IsNot Nothing Then
            For Each PaintPlugin As clsPaintPlugin In _LPaintPlugins
                If PaintPlugin.Plugin IsNot Nothing Then
                    If MainConnectorInstance().Title <> PaintPlugin.Title Then
                        If TypeOf PaintPlugin.Plugin Is IBase Then
                            Dim Plugin As IBase = PaintPlugin.Plugin
                            Plugin.Run = False
                            Plugin.Connect = False
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each paint plugin other than the connector (told apart by equal Title), scans
    ''' _LConnections for a connection whose target Guid matches and whose target property is
    ''' "Connect", adding one if none exists. Example: with the connector, A and B, where A already
    ''' has such a connection, only B gets a new one. Broken connections raise OnError, but the scan
    ''' goes on.
    ''' </summary>
    Private Sub MainConnectConnect()
        Dim I As Integer
        For Each PaintPlugin As clsPaintPlugin In _LPaintPlugins
            If PaintPlugin.Plugin IsNot Nothing Then
                If MainConnectorInstance().Title <> PaintPlugin.Title Then
                    Dim Found As Boolean = False
                    For I = 0 To _LConnections.Count - 1
                        Dim conn As PropertyConnection = _LConnections(I)
                        If conn.PaintPluginTo IsNot Nothing Then
                            If conn.PaintPluginTo.Plugin IsNot Nothing Then
                                If conn.PaintPluginTo.Plugin.Guid = PaintPlugin.Plugin.Guid AndAlso conn.PaintPluginTo_SelectedPublicProperty = "Connect" Then
                                    Found = True
                                    Exit For
                                End If
                            Else
                                RaiseEvent OnError(Me, New Exception("ucEditor:MainConnect:PluginTo [Connect]: Plugin not found: GUID=" & conn.PaintPluginTo.RecommendedGuid))
                            End If
                        Else
                            RaiseEvent OnError(Me, New Exception("ucEditor:MainConnect:PluginTo [Connect]: Plugin is NOTHING conn.PaintPluginTo = NOTHING."))
                        End If
                    Next
                    If Not Found Then AddConnection(MainConnectorInstance().Guid, MainConnectorInstance().ClassName, "Connect", PaintPlugin.Plugin.Guid, PaintPlugin.Plugin.ClassName, "Connect")
                End If
            Else
                RaiseEvent OnError(Me, New Exception("ucEditor:MainConnect:PaintPlugin.Plugin [Connect]: Plugin not found: GUID=" & PaintPlugin.RecommendedGuid))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same search as MainConnectConnect, but for target property "Run". The source is still the
    ''' connector's "Connect" property, so one connector flag drives both inputs of every plugin.
    ''' </summary>
    Private Sub MainConnectRun()
        For Each PaintPlugin As clsPaintPlugin In _LPaintPlugins
            If PaintPlugin.Plugin IsNot Nothing Then
                If MainConnectorInstance().Title <> PaintPlugin.Title Then
                    Dim Found As Boolean = False
                    For I As Integer = 0 To _LConnections.Count - 1
                        Dim conn As PropertyConnection = _LConnections(I)
                        If conn.PaintPluginTo IsNot Nothing Then
                            If conn.PaintPluginTo.Plugin IsNot Nothing Then
                                If conn.PaintPluginTo.Plugin.Guid = PaintPlugin.Plugin.Guid AndAlso conn.PaintPluginTo_SelectedPublicProperty = "Run" Then
                                    Found = True
                                    Exit For
                                End If
                            Else
                                RaiseEvent OnError(Me, New Exception("ucEditor:MainConnect:PluginTo [Run]: Plugin not found: GUID=" & conn.PaintPluginTo.RecommendedGuid))
                            End If
                        Else
                            RaiseEvent OnError(Me, New Exception("ucEditor:MainConnect:PluginTo [Run]: Plugin is NOTHING conn.PaintPluginTo = NOTHING."))
                        End If
                    Next
                    If Not Found Then AddConnection(MainConnectorInstance().Guid, MainConnectorInstance().ClassName, "Connect", PaintPlugin.Plugin.Guid, PaintPlugin.Plugin.ClassName, "Run")
                End If
            Else
                RaiseEvent OnError(Me, New Exception("ucEditor:MainConnect:PaintPlugin.Plugin [Run]: Plugin not found: GUID=" & PaintPlugin.RecommendedGuid))
            End If
        Next
    End Sub

#End Region

#Region "Paint Plugins"

    ''' <summary>
    ''' Always removes index 0 until the list is empty. The loop ends only if each RemovePaintPlugin
    ''' call actually takes that entry out of _LPaintPlugins.
    ''' </summary>
    Private Sub RemoveAllPaintPlugins()
        Do While _LPaintPlugins.Count > 0
            RemovePaintPlugin(_LPaintPlugins(0))
        Loop
    End Sub

    ''' <summary>
    ''' For each operating plugin, finds its paint entry and sets every public clsGuiInfo property
    ''' to Parent = that entry's plugin object and Title = the entry's title. When no entry is
    ''' found, it uses Nothing and an empty title instead. A value is written back only when it
    ''' changed.
    ''' </summary>
    Private Sub CompleteGuiObjectInfo()
        Dim Changed As Boolean
        Dim GuiParent As Object
        Dim GuiTitle As String

        ' When called from a non-UI thread, the method re-enters itself through Invoke so the body
        ' always runs on the control's own thread.
        If Me.InvokeRequired Then
            Dim d As New NoArgDelegate(AddressOf CompleteGuiObjectInfo)
            Me.Invoke(d)
        Else
            ' ListIsUpdating stays True for the whole pass over the plugin list.
            ListIsUpdating = True

            Dim PluginInfos As List(Of clsPiaPlugins.PluginInfoStructure) = cPiaPlugins.LOperatingPluginInfos
            For I As Integer = 0 To PluginInfos.Count - 1
                Dim PluginInfo As clsPiaPlugins.PluginInfoStructure = PluginInfos(I)
                If PluginInfo.Plugin IsNot Nothing Then
                    Dim PaintPlugin As clsPaintPlugin = cPluginFinder.GetPaintPluginByGuid(PluginInfo.Plugin.Guid, _LPaintPlugins)
                    If PaintPlugin Is Nothing Then
                        ' Fallback for the main connector: the operating plugin is matched by
                        ' class name, and its paint entry is then found by the connector's own
                        ' Guid.
                        If MainConnectorInstance() IsNot Nothing AndAlso PluginInfo.ClassName = MainConnectorInstance().ClassName Then
                            PaintPlugin = cPluginFinder.GetPaintPluginByGuid(MainConnectorInstance().Guid, _LPaintPlugins)
                        End If
                    End If

                    If PluginInfo.Plugin IsNot Nothing Then
                        If TypeOf PluginInfo.Plugin Is IBase Then
                            Dim Plugin As IBase = PluginInfo.Plugin
                            For Each Pi As PropertyInfo In Plugin.GetType().GetProperties()
                                If Pi.PropertyType Is GetType(clsGuiInfo) Then
                                    Dim GuiInfo As clsGuiInfo = CType(Pi.GetValue(Plugin, Nothing), clsGuiInfo)
                                    ' A Nothing value is replaced by a new clsGuiInfo; it is
                                    ' stored back only if its fields differ from the computed
                                    ' parent and title.
                                    If GuiInfo Is Nothing Then GuiInfo = New clsGuiInfo

                                    Changed = False
                                    If PaintPlugin IsNot Nothing Then
                                        GuiParent = PaintPlugin.Plugin
                                        GuiTitle = PaintPlugin.Title
                                    Else
                                        GuiParent = Nothing
                                        GuiTitle = String.Empty
                                    End If

                                    ' Parent is compared by reference; Title uses VB string
                                    ' comparison, where Nothing and an empty string count as
                                    ' equal.
                                    If GuiInfo.Parent IsNot GuiParent Then
                                        GuiInfo.Parent = GuiParent
                                        Changed = True
                                    End If
                                    If GuiInfo.Title <> GuiTitle Then
                                        GuiInfo.Title = GuiTitle
                                        Changed = True
                                    End If

                                    If Changed Then
                                        Try
                                            ' A failing setter only shows a message; the remaining
                                            ' properties and plugins are still processed.
                                            Pi.SetValue(Plugin, GuiInfo, Nothing)
                                        Catch ex As Exception
                                            fMessageBox.ShowMessage("Error in ucEditor: CompleteGuiObjectInfo: GuiInfo.Title = " & GuiInfo.Title & vbCrLf & ex.Message)
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ListIsUpdating = False
        End If
    End Sub

    ''' <summary>
    ''' Reuses the paint entry with the same Guid or, for class names ending in _strMainConnector,
    ''' the entry with that class name. Otherwise it creates a new entry at (60,60), copying title,
    ''' description and class name from the plugin. Either way, it rebuilds the entry's snapshot of
    ''' all public property values.
    ''' </summary>
    Private Sub AddOrCompletePaintPlugin(ByVal PluginInfo As clsPiaPlugins.PluginInfoStructure)
        If PluginInfo.Plugin Is Nothing Then Exit Sub

        Dim PublicProperties As Dictionary(Of String, Object)
        Dim PaintPlugin As clsPaintPlugin = cPluginFinder.GetPaintPluginByGuid(PluginInfo.Plugin.Guid, _LPaintPlugins)
        If PaintPlugin Is Nothing Then
            If PluginInfo.ClassName.EndsWith(_strMainConnector) Then PaintPlugin = cPluginFinder.GetPaintPlugin(FindFlag.ClassName, _strMainConnector, _LPaintPlugins)
        End If

        If PaintPlugin Is Nothing Then
            PaintPlugin = New clsPaintPlugin(PluginInfo.Plugin, New Point(60, 60))
            PaintPlugin.Title = PaintPlugin.Plugin.Title
            PaintPlugin.Description = PaintPlugin.Plugin.ClassDescription
            PaintPlugin.PluginClassName = PaintPlugin.Plugin.ClassName
            _LPaintPlugins.Add(PaintPlugin)
        Else
            PaintPlugin.Plugin = PluginInfo.Plugin
            ' For an existing entry, the title flows from the entry to the plugin, so a stored
            ' title overrides the plugin's own.
            PluginInfo.Plugin.Title = PaintPlugin.Title
        End If

        ' The dictionary is rebuilt on every call. A getter that throws shows a message, and that
        ' name is left out of the snapshot.
        PublicProperties = New Dictionary(Of String, Object)
        For Each Pi As PropertyInfo In PaintPlugin.Plugin.GetType().GetProperties()
            Try
                PublicProperties.Add(Pi.Name, Pi.GetValue(PaintPlugin.Plugin, Nothing))
            Catch ex As Exception
                fMessageBox.ShowMessage("Error in ucEditor:AddOrCompletePaintPlugin: Pi.Name=" & Pi.Name & vbCrLf & "ClassName: " & PluginInfo.ClassName & vbCrLf & vbCrLf & ex.Message)
            End Try
        Next
        PaintPlugin.PublicProperties = PublicProperties
    End Sub

    Private Sub RemovePaintPlugin(ByVal PluginInfo As clsPiaPlugins.PluginInfoStructure)
        If PluginInfo.Plugin Is Nothing Then Exit Sub
        ' The entry is located by the plugin's Guid before removal.
        Dim PaintPlugin As clsPaintPlugin = cPluginFinder.GetPaintPluginByGuid(PluginInfo.Plugin.Guid, _LPaintPlugins)
        _LPaintPlugins.Remove(PaintPlugin)
    End Sub

#End Region

#Region "Properties"

#Region "Settings: Life"

    Public Property ExtendedViewMode() As Boolean
        Get
            Return _ExtendedViewMode
        End Get
        Set(ByVal value As Boolean)
            ' Each display toggle calls RefreshUserControlNow first and RefreshUserControl after
            ' it; the same pair follows in ShowGuiObjects and ShowImages.
            _ExtendedViewMode = value
            RefreshUserControlNow()
            RefreshUserControl()
        End Set
    End Property

    Public Property ShowGuiObjects() As Boolean
        Get
            Return _ShowGuiObjects
        End Get
        Set(ByVal value As Boolean)
            _ShowGuiObjects = value
            RefreshUserControlNow()
            RefreshUserControl()
        End Set
    End Property

    Public Property ShowImages() As Boolean
        Get
            Return _ShowImages
        End Get
        Set(ByVal value As Boolean)
            _ShowImages = value
            RefreshUserControlNow()
            RefreshUserControl()
        End Set
    End Property

    ''' <summary>
    ''' Shows info for the operating plugin whose Guid matches the last selected paint entry. Any
    ''' exception, for example when no entry was ever selected and the index is -1, is swallowed and
    ''' nothing is shown.
    ''' </summary>
    Public Sub ShowPluginInfo()
        Try
            For Each PluginInfo As clsPiaPlugins.PluginInfoStructure In cPiaPlugins.LOperatingPluginInfos
                If PluginInfo.Plugin.Guid = _LPaintPlugins(_LastSelectedPluginIndex).Plugin.Guid Then
                    cPiaPlugins.ShowPluginInfo(PluginInfo)
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Sub AddPlugin(ByVal PluginClassName As String, ByVal Guid As String, ByVal UseAsync As Boolean, ByVal TotalPluginCount As Integer)
        cPiaPlugins.AddNewOperatingPlugin(PluginClassName, Guid, UseAsync, TotalPluginCount)
    End Sub

    ''' <summary>
    ''' Run is only an alias for MainConnect, so it drives the whole connect sequence.
    ''' </summary>
    Public WriteOnly Property Run() As Boolean
        Set(ByVal value As Boolean)
            MainConnect = value
        End Set
    End Property

    Public WriteOnly Property Connect() As Boolean
        Set(ByVal value As Boolean)
            ' Only True has an effect: the plugin infos are reloaded from the directory, and False
            ' is ignored.
            If value Then cPiaPlugins.RefreshPluginInfosFromDirectory()
        End Set
    End Property

    Public Property Quality() As QualityStyle
        Get
            Return _Quality
        End Get
        Set(ByVal value As QualityStyle)
            _Quality = value
            RefreshUserControl()
        End Set
    End Property

#End Region

#Region "Settings: Plugin"

    Public Property SelectedPaintPluginIndex() As Integer
        Get
            Return _SelectedPaintPluginIndex
        End Get
        Set(ByVal value As Integer)
            ' The early exit stops PaintPropertySelected and the refresh from repeating for an
            ' unchanged index.
            If _SelectedPaintPluginIndex = value Then Exit Property

            _SelectedPaintPluginIndex = value

            ' Setting -1 clears the selection without an event but keeps _LastSelectedPluginIndex.
            ' Example: select 2, then -1, and SelectedProperty still returns entry 2.
            If _SelectedPaintPluginIndex > -1 Then
                RaiseEvent PaintPropertySelected(_LPaintPlugins(_SelectedPaintPluginIndex))
                _LastSelectedPluginIndex = value
            End If

            RefreshUserControl()
        End Set
    End Property

    Public Property SelectedProperty() As clsPaintPlugin
        Get
            If _LastSelectedPluginIndex = -1 Then Return Nothing
            ' Guards against an index left stale after entries were removed.
            If _LastSelectedPluginIndex > _LPaintPlugins.Count - 1 Then Return Nothing
            Return _LPaintPlugins(_LastSelectedPluginIndex)
        End Get
        Set(ByVal value As clsPaintPlugin)
            ' Matching is by reference, and a value that is not in the list leaves the selection
            ' unchanged.
            For I As Integer = 0 To _LPaintPlugins.Count - 1
                If _LPaintPlugins(I) Is value Then Me.SelectedPaintPluginIndex = I
            Next
            RefreshUserControl()
        End Set
    End Property


    Public Sub SaveSettingToFile(ByVal SavePluginPropertyValues As Boolean)
        ' The default target is LastSetting.pip in the application path.
        Me.SaveSettingToFile(New IO.FileInfo(AppPath() & "LastSetting.pip"), SavePluginPropertyValues)
    End Sub

    ''' <summary>
    ''' A new XML builder is used on each save. Each Modify writes one value under
    ''' PluginManager/MasterInfo, and OperatingPluginCount is the number of paint entries.
    ''' </summary>
    Private Sub SaveMainSettings(ByVal fi As FileInfo)
        Me._cXml = New clsXmlBuilder
        _cXml.SaveModifyFlagAfterReadSingleValue = False
        _cXml.Modify(fi.FullName, "PluginManager", "MasterInfo", "CanvasSizeWidth", Me.CanvasSize.Width)
        _cXml.Modify(fi.FullName, "PluginManager", "MasterInfo", "CanvasSizeHeight", Me.CanvasSize.Height)
        _cXml.Modify(fi.FullName, "PluginManager", "MasterInfo", "OperatingPluginCount", Me._LPaintPlugins.Count)
        _cXml.Modify(fi.FullName, "PluginManager", "MasterInfo", "ZoomPercent", Me.TrackBarZoomMain.Value)
        _cXml.Modify(fi.FullName, "PluginManager", "MasterInfo", "HoricontalScroll", Me.HScrollBar1.Value)
        _cXml.Modify(fi.FullName, "PluginManager", "MasterInfo", "VerticalScroll", Me.VScrollBar1.Value)

    End Sub

    ''' <summary>
    ''' The order matters: connections are cleaned before they are written, and clsFileIo creates
    ''' the file before the XML master values are written into it.
    ''' </summary>
    Public Sub SaveSettingToFile(ByVal fi As FileInfo, ByVal SavePluginPropertyValues As Boolean)
        'Test connections
        CleanUnusedOrBadConnections(False)

        'Save Plugins
        Dim fio As New clsFileIo
        fio.Save(fi, _LPaintPlugins, _LConnections, cPiaPlugins, SavePluginPropertyValues)

        'Save main settings
        fi.Refresh()
        SaveMainSettings(fi)

        'Add to recent files
        Dim t As String = ";" & My.MySettings.Default.RecentFiles & ";"
        If t.Contains(";" & fi.FullName & ";") = False Then
            My.MySettings.Default.RecentFiles = If(t.Trim(";"c) = String.Empty, String.Empty, t.Trim(";"c) & ";") & fi.FullName & ";"
            My.MySettings.Default.Save()
            Me.RefreshRecentLoadedFiles()
        End If

    End Sub

#End Region

#End Region

End Class
