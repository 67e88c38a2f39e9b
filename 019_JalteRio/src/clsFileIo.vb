' Saves and loads a plugin-manager layout as sections of an XML settings file through
' clsXmlBuilder, and writes a plain-text plugin list beside it. The layout is the plugin nodes,
' their public property values and the property connections between them. Save clones the caller's
' lists, and SaveAsync writes three passes (node properties, public properties, connections) into
' a temporary file, lets every operating plugin add its own settings to it, then moves it over the
' target. Load reads the same sections back in the same order, matching each section to an
' existing node through the SendMessage event or creating one, then restores connections and
' public property values and finally asks each operating plugin to load its settings. _cXml is
' shared by both directions, and progress and errors go to one frmMessageBox.
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Reflection

Public Class clsFileIo

    ''' <summary>
    ''' Used only by Load to ask the host for a paint plugin: Command "GetPaintPluginByGuid", Param1
    ''' "Guid", Param2 the guid string, with the match returned through the ByRef Result argument.
    ''' </summary>
    Public Event SendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)

    ''' <summary>
    ''' Builder for the file being written or read; SaveAsync always replaces it, while Load creates
    ''' one only when it is still Nothing and otherwise keeps using the existing instance.
    ''' </summary>
    Private _cXml As clsXmlBuilder
    ''' <summary>
    ''' Property names of clsPaintPlugin that the reflection passes in SaveAsync and Load both skip;
    ''' both passes share this list, so keys written by one are the keys read by the other.
    ''' </summary>
    Private LNoSaveProperties As New List(Of String)

    ''' <summary>
    ''' One form created in the constructor and reused for save progress and for every error message
    ''' of this instance.
    ''' </summary>
    Private fMessageBox As frmMessageBox

    ''' <summary>
    ''' Time of the last throttled progress update, compared in SaveProgress.
    ''' </summary>
    Private LastMsg As DateTime = Date.Now
    Sub New()
        LNoSaveProperties.Add("PrivateProperties")
        LNoSaveProperties.Add("PublicProperties")
        LNoSaveProperties.Add("Plugin")
        LNoSaveProperties.Add("DataBaseFolder")  'Property DataBaseFolder wird beim Initialisieren neu gesetzt.

        fMessageBox = New frmMessageBox
    End Sub
    ''' <summary>
    ''' Takes four completion fractions from 0 to 1 (plugins, public properties, connections, plugin
    ''' settings) and shows them through SaveProgressAsync, which runs synchronously on the calling
    ''' thread despite its name.
    ''' </summary>
    Private Sub SaveProgress(ByVal Msg As String, ByVal V1 As Single, ByVal V2 As Single, ByVal V3 As Single, ByVal V4 As Single)
        Dim args As New SaveProgressArgs(Msg, V1, V2, V3, V4)

        ' Intermediate updates (any of the first three stages below 1) are dropped when less than
        ' a millisecond has passed since the last one; V4 is not checked, so the plugin-settings
        ' stage, which passes 1, 1, 1, is never dropped, nor is the final 1, 1, 1, 1 report.
        If V1 < 1 Or V2 < 1 Or V3 < 1 Then
            Dim ts As TimeSpan = Date.Now.Subtract(LastMsg)
            If ts.TotalMilliseconds < 1 Then
                Exit Sub
            End If
            LastMsg = Date.Now
        End If

        Dim d As SaveProgressDelegate
        d = AddressOf SaveProgressAsync
        d.Invoke(args)
        ' The save runs on the calling UI thread, so this lets pending window messages, such as
        ' repainting the message box, run between steps.
        Application.DoEvents()
    End Sub
    Private Sub SaveProgressAsync(args As SaveProgressArgs)
        Dim sb As New System.Text.StringBuilder

        ' Fractions become percentages with one decimal: 0.25 is shown as "25.0%".
        args.V1 = args.V1 * 100
        args.V2 = args.V2 * 100
        args.V3 = args.V3 * 100
        args.V4 = args.V4 * 100

        sb.AppendLine("Saving: " & args.Msg)
        sb.AppendLine("Plugins: " & args.V1.ToString("0.0") & "%")
        sb.AppendLine("Public Properties: " & args.V2.ToString("0.0") & "%")
        sb.AppendLine("Connections: " & args.V3.ToString("0.0") & "%")
        sb.AppendLine("Property values: " & args.V4.ToString("0.0") & "%")

        fMessageBox.ShowMessage(sb.ToString, 10)

    End Sub

    ''' <summary>
    ''' Carries one progress report from SaveProgress to SaveProgressAsync, which scales its values
    ''' in place.
    ''' </summary>
    Private Class SaveProgressArgs
        Inherits System.EventArgs
        Public Msg As String
        Public V1 As Single
        Public V2 As Single
        Public V3 As Single
        Public V4 As Single

        Sub New(ByVal Msg As String, ByVal V1 As Single, ByVal V2 As Single, ByVal V3 As Single, ByVal V4 As Single)
            Me.Msg = Msg
            Me.V1 = V1
            Me.V2 = V2
            Me.V3 = V3
            Me.V4 = V4
        End Sub
    End Class
    ''' <summary>
    ''' Bundles the cloned lists and options that Save hands to SaveAsync.
    ''' </summary>
    Private Class SaveArgs
        Inherits System.EventArgs
        Public fiDst As IO.FileInfo
        Public LPlugins As List(Of clsPaintPlugin)
        Public LConnections As List(Of Editor.PropertyConnection)
        Public cPiaPlugins As clsPiaPlugins
        Public SavePluginPropertyValues As Boolean
        Sub New(ByVal fiDst As IO.FileInfo, ByVal LPlugins As List(Of clsPaintPlugin), ByVal LConnections As List(Of Editor.PropertyConnection), ByVal cPiaPlugins As clsPiaPlugins, ByVal SavePluginPropertyValues As Boolean)
            Me.fiDst = fiDst
            Me.LPlugins = LPlugins
            Me.LConnections = LConnections
            Me.cPiaPlugins = cPiaPlugins

            Me.SavePluginPropertyValues = SavePluginPropertyValues
        End Sub
    End Class
    Private Delegate Sub SaveDelegate(ByVal args As SaveArgs)
    Private Delegate Sub SaveProgressDelegate(ByVal args As SaveProgressArgs)
    ''' <summary>
    ''' Clones every plugin and connection so the XML passes work on copies, writes the layout, then
    ''' rewrites the hidden plugin list file in the system folder. A failure writing that list is
    ''' swallowed, but an exception inside SaveAsync reaches the caller before the list is written.
    ''' </summary>
    Public Sub Save(ByVal fiDst As IO.FileInfo, ByVal LPlugins As List(Of clsPaintPlugin), ByVal LConnections As List(Of Editor.PropertyConnection), ByVal cPiaPlugins As clsPiaPlugins, ByVal SavePluginPropertyValues As Boolean)
        Dim fiList As New IO.FileInfo(MAINInterface.clsHelper.SysFolder & "PluginManagerPList.cfg")
        Dim sb As New Text.StringBuilder

        Dim LPluginsClone As New List(Of clsPaintPlugin)
        If LPlugins IsNot Nothing Then
            For Each Plugin As clsPaintPlugin In LPlugins
                If Plugin.Plugin IsNot Nothing Then
                    ' Each node with a loaded plugin gives one line
                    ' "guid;PLUGIN=title;TITLE=title;CLASS=class", with the title written for both
                    ' PLUGIN and TITLE; nodes without a plugin are left out of the list but still
                    ' cloned and saved.
                    sb.AppendLine(Plugin.Plugin.Guid & ";PLUGIN=" & Plugin.Plugin.Title & ";TITLE=" & Plugin.Plugin.Title & ";CLASS=" & Plugin.PluginClassName)
                End If
                LPluginsClone.Add(Plugin.Clone)
            Next

        End If
        Dim LConnectionsClone As New List(Of Editor.PropertyConnection)
        If LConnections IsNot Nothing Then
            For Each Conn As Editor.PropertyConnection In LConnections
                LConnectionsClone.Add(Conn.Clone)
            Next
        End If

        Dim saveargs As New SaveArgs(fiDst, LPluginsClone, LConnectionsClone, cPiaPlugins, SavePluginPropertyValues)
        ' Called directly, so the whole XML write and every plugin SaveSetting call finish before
        ' the list file below is written.
        SaveAsync(saveargs)

        Try
            My.Computer.FileSystem.WriteAllText(fiList.FullName, sb.ToString, False, System.Text.Encoding.UTF8)
            IO.File.SetAttributes(fiList.FullName, IO.FileAttributes.Hidden)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Writes into a temporary file and replaces the target only at the end, so the previous target
    ''' stays untouched until the sections and the plugins' own settings are complete.
    ''' </summary>
    Private Sub SaveAsync(ByVal args As SaveArgs)
        Dim ii As Integer
        Dim ij As Integer

        Dim Plugin As clsPaintPlugin
        Dim Conn As Editor.PropertyConnection
        Dim Key As String
        Dim Value As Object
        Dim ChangesBefore As Boolean

        Dim sw1 As New Stopwatch
        Dim sw2 As New Stopwatch
        Dim sw3 As New Stopwatch

        ' Strips the extension and appends "_Tmp.xml": a target "proj.pm" gives "proj_Tmp.xml" in
        ' the same folder, and a name without extension is kept whole.
        Dim FileName As String = args.fiDst.FullName.Substring(0, args.fiDst.FullName.Length - args.fiDst.Extension.Length)
        Dim fiDst_Tmp As New IO.FileInfo(FileName & "_Tmp.xml")

        SaveProgress(args.fiDst.Name, 0, 0, 0, 0)

        ' A leftover temporary file from an earlier run is removed; if deletion fails the error is
        ' ignored and saving carries on.
        If fiDst_Tmp.Exists Then
            Try
                fiDst_Tmp.Delete()
            Catch ex As Exception

            End Try
        End If

        _cXml = New clsXmlBuilder
        _cXml.TimeForModificationSeconds = 5
        _cXml.SaveModifyFlagAfterReadSingleValue = True
        _cXml.StartSaveSettings(fiDst_Tmp.FullName, True)
        _cXml.HideError = True

        'Settings have to saved so, that read is fast
        'so first save PiaPlugins, saved in Editor.Plugin.x
        sw1.Start()
        ij = 0
        ' Section Property_ij gets the node's Title plus every public property of clsPaintPlugin
        ' not in LNoSaveProperties, each turned into text by TypeToString.
        For ii = 0 To args.LPlugins.Count - 1
            Plugin = args.LPlugins(ii)
            ChangesBefore = False
            '################
            'Save Plugin.x
            'Saved in Editor.PluginX.Property_x.xxxxx
            _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Property_" & ij.ToString, "Title", Plugin.Title)
            For Each PropInfo In GetType(clsPaintPlugin).GetProperties
                If LNoSaveProperties.Contains(PropInfo.Name) Then
                Else
                    _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Property_" & ij.ToString, PropInfo.Name, MAINInterface.TB.Controls.modControls.TypeToString(PropInfo.GetValue(Plugin, Nothing)))
                    ChangesBefore = True
                End If
            Next
            '################

            If ChangesBefore Then
                ij += 1
            End If
            ' Progress reaches (Count - 1) / Count at most here, e.g. 0.75 for four nodes; the
            ' next pass reports this stage as 1.
            SaveProgress(args.fiDst.Name & vbNewLine & Plugin.PluginClassName, (ii / args.LPlugins.Count), 0, 0, 0)

        Next
        sw1.Stop()
        sw2.Start()
        'Then save public properties
        For ii = 0 To args.LPlugins.Count - 1
            Plugin = args.LPlugins(ii)
            '################
            'Save Public Properties
            'Saved in Editor.PluginX.Property_x.Z_xxxxx
            If Plugin.PublicProperties IsNot Nothing Then
                For Each Key In Plugin.PublicProperties.Keys
                    Value = args.cPiaPlugins.GetPropertyValue(Plugin.Plugin.Guid, Key)
                    _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Property_" & ii.ToString, "PublicProperty_" & Key, MAINInterface.TB.Controls.modControls.TypeToString(Value))
                Next
            End If
            '################

            SaveProgress(args.fiDst.Name & vbNewLine & Plugin.PluginClassName, 1, (ii / args.LPlugins.Count), 0, 0)

        Next
        sw2.Stop()
        sw3.Start()
        'Then the connections
        ij = 0

        ' Section Connection_ij holds the from end and the to end; an end is written only when its
        ' node and that node's plugin both exist, and ij advances only if at least one end was
        ' written, so connections with neither end leave no gap in the numbering.
        For ii = 0 To args.LConnections.Count - 1
            Conn = args.LConnections(ii)
            ChangesBefore = False
            '################
            'Save Connections
            'Saved in Editor.Connection_x.xxxxx
            If Conn.PaintPluginFrom IsNot Nothing AndAlso Conn.PaintPluginFrom.Plugin IsNot Nothing Then
                _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Connection_" & ij.ToString, "PaintPluginFrom_SelectedPublicProperty", Conn.PaintPluginFrom_SelectedPublicProperty)
                _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Connection_" & ij.ToString, "PaintPluginFrom.Plugin.ClassName", Conn.PaintPluginFrom.Plugin.ClassName)
                _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Connection_" & ij.ToString, "PaintPluginFrom.Plugin.Guid", Conn.PaintPluginFrom.Plugin.Guid)
                ChangesBefore = True
            End If
            If Conn.PaintPluginTo IsNot Nothing AndAlso Conn.PaintPluginTo.Plugin IsNot Nothing Then
                _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Connection_" & ij.ToString, "PaintPluginTo_SelectedPublicProperty", Conn.PaintPluginTo_SelectedPublicProperty)
                _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Connection_" & ij.ToString, "PaintPluginTo.Plugin.ClassName", Conn.PaintPluginTo.Plugin.ClassName)
                ' The to-end guid key carries a "Conn." prefix, unlike the from-end key; Load
                ' reads it under the same name, so both must change together.
                _cXml.Modify(fiDst_Tmp.FullName, "PluginManager", "Connection_" & ij.ToString, "Conn.PaintPluginTo.Plugin.Guid", Conn.PaintPluginTo.Plugin.Guid)
                ChangesBefore = True
            End If
            '################

            If ChangesBefore Then
                ij += 1
            End If
            SaveProgress(args.fiDst.Name & vbNewLine & Conn.ToString, 1, 1, (ii / args.LConnections.Count), 0)

        Next
        sw3.Stop()
        ' The XML sections are finished before the plugins are asked to save, so each plugin's
        ' SaveSetting receives the completed temporary file.
        _cXml.EndSaveSettings(fiDst_Tmp.FullName)

        If args.SavePluginPropertyValues Then
            SendSaveEventToAllLoadedPlugins(fiDst_Tmp, args.cPiaPlugins)
        End If

        ' Refresh makes Exists reflect the disk now rather than when the FileInfo was created.
        args.fiDst.Refresh()
        If args.fiDst.Exists Then args.fiDst.Delete()
        ' Refreshed too: Mono's MoveTo tests the cached Exists, which was read before the file was
        ' written.
        fiDst_Tmp.Refresh()
        fiDst_Tmp.MoveTo(args.fiDst.FullName)

        ' Final report with every stage at 1, showing the timing of the three passes.
        SaveProgress(args.fiDst.Name & vbNewLine & "1: " & sw1.ElapsedMilliseconds & "ms" & vbNewLine &
                     "2: " & sw2.ElapsedMilliseconds & "ms" & vbNewLine &
                     "3: " & sw3.ElapsedMilliseconds & "ms", 1, 1, 1, 1)

    End Sub

    ''' <summary>
    ''' Reads a file written by Save into the existing node and connection lists in three passes:
    ''' node properties, connections (only when CreateNewPluginsAndConnectionsIfNeeded is set), then
    ''' public property values, followed by each operating plugin's own LoadSetting. With the flag
    ''' off no nodes or connections are created, and only a narrow set of public properties is
    ''' applied to existing nodes.
    ''' </summary>
    Public Sub Load(ByVal fi As IO.FileInfo, ByVal LPlugins As List(Of clsPaintPlugin), ByVal LConnections As List(Of Editor.PropertyConnection), ByVal cPiaPlugins As clsPiaPlugins, ByRef MainConnector As IBase, ByVal CreateNewPluginsAndConnectionsIfNeeded As Boolean)
        Dim NewPluginCreated As Boolean
        Dim Plugin As clsPaintPlugin = Nothing
        Dim Conn As Editor.PropertyConnection
        Dim strTemp As String = ""
        Dim Key As String, Value As Object
        Dim PluginClass As String = ""
        Dim ChangesBefore As Boolean
        Dim PublicProperties As List(Of String)
        Dim ValueString As String
        Dim ValueObject As Object
        Dim Sections As New List(Of clsPaintPlugin)

        Dim xi As Integer = 0
        Dim dtStart As DateTime = Date.Now
        Dim sw1 As New Stopwatch
        sw1.Start()
        ' When a builder is left from an earlier Save or Load of this instance, it is reused
        ' without calling StartLoadSettings.
        Dim chc As Boolean = _cXml Is Nothing
        If chc Then
            _cXml = New clsXmlBuilder
            _cXml.TimeForModificationSeconds = 60
            _cXml.SaveModifyFlagAfterReadSingleValue = False
            _cXml.StartLoadSettings(fi.FullName)
        End If
        _cXml.HideError = True

        Debug.WriteLine("sw1: " & CStr(sw1.ElapsedMilliseconds) & "ms, file: " & fi.FullName)


        'Count 
        _cXml.ReadSingleValue(fi.FullName, "PluginManager", "MasterInfo", "OperatingPluginCount", strTemp, "0")
        Integer.TryParse(strTemp, xi)

        Dim ii As Integer = 0
        ' Walks Property_0, Property_1, ... and stops at the first section lacking PluginClassName
        ' or RecommendedGuid, so sections must be numbered without gaps.
        Do
            '###########
            'Plugin
            'Plugin Connector
            If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Property_" & ii.ToString, "PluginClassName", PluginClass, "") = False Then
                Exit Do
            End If
            If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Property_" & ii.ToString, "RecommendedGuid", strTemp, "") = False Then
                Exit Do
            End If

            ' The handler hands the node back through the ByRef Result argument; the recommended
            ' guid from the file is tried first.
            RaiseEvent SendMessage(Me, "GetPaintPluginByGuid", "Guid", strTemp, Plugin)

            ' Unmatched sections: one of the main connector's class is mapped onto the running
            ' main connector by its guid; one with a guid is looked up once more and, if still
            ' unmatched and creation is allowed, gets a fresh node; one without a guid gets a
            ' fresh node only when creation is allowed.
            If Plugin Is Nothing Then
                If PluginClass = MainConnector.ClassName Then
                    RaiseEvent SendMessage(Me, "GetPaintPluginByGuid", "Guid", MainConnector.Guid, Plugin)
                    NewPluginCreated = False
                ElseIf Not String.IsNullOrEmpty(strTemp) Then
                    RaiseEvent SendMessage(Me, "GetPaintPluginByGuid", "Guid", strTemp, Plugin)
                    If Plugin Is Nothing And CreateNewPluginsAndConnectionsIfNeeded Then
                        Plugin = New clsPaintPlugin(Nothing, Point.Empty)
                        NewPluginCreated = True
                    Else
                        NewPluginCreated = False
                    End If
                ElseIf CreateNewPluginsAndConnectionsIfNeeded Then
                    Plugin = New clsPaintPlugin(Nothing, Point.Empty)
                    NewPluginCreated = True
                End If
            Else
                NewPluginCreated = False
            End If

            If Plugin IsNot Nothing Then
                ' Every saved property is read back with the node's current value, as text, as the
                ' default, so a missing key leaves the property unchanged.
                For Each PropInfo As PropertyInfo In GetType(clsPaintPlugin).GetProperties
                    If LNoSaveProperties.Contains(PropInfo.Name) = False Then
                        Dim cv As String = String.Empty
                        cv = MAINInterface.TB.Controls.modControls.TypeToString(PropInfo.GetValue(Plugin, Nothing))
                        _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Property_" & ii.ToString, PropInfo.Name, ValueString, cv)
                        ValueObject = PropInfo.GetValue(Plugin, Nothing)

                        ' A Nothing value is replaced by an empty string so StringToType has an
                        ' object to convert into.
                        If ValueObject Is Nothing Then ValueObject = String.Empty
                        If ValueObject IsNot Nothing Then
                            MAINInterface.TB.Controls.modControls.StringToType(ValueString, ValueObject)
                            ' A property that cannot be set is skipped; with a debugger attached,
                            ' execution breaks here first.
                            Try
                                PropInfo.SetValue(Plugin, ValueObject, Nothing)
                            Catch ex As Exception
                                If Debugger.IsAttached Then Debugger.Break()
                            End Try
                        End If
                    End If
                Next
            Else
                ValueObject = fi.FullName
                ' ValueObject holds the file path only for this message.
                fMessageBox.ShowMessage("Error while loading: " & PluginClass & vbNewLine & ValueObject.ToString & vbNewLine & vbNewLine & "Perhaps error is fixed automatically or file is damaged")
            End If


            '################

            Dim GTA As Boolean = True

            ' Only created nodes are added to LPlugins and registered with cPiaPlugins, and a
            ' created node of the main connector's class is not added.
            If NewPluginCreated Then
                If Plugin.PluginClassName = MainConnector.ClassName Then
                    GTA = False
                End If

                If GTA Then
                    LPlugins.Add(Plugin)
                    cPiaPlugins.AddNewOperatingPlugin(Plugin.PluginClassName, Plugin.RecommendedGuid, True, xi)
                End If
            End If
            ' Added even when Nothing, so Sections(ii) stays aligned with section Property_ii for
            ' the public-property pass.
            Sections.Add(Plugin)

            ii += 1
        Loop

        Debug.WriteLine("sw5: " & CStr(sw1.ElapsedMilliseconds) & "ms, file: " & fi.FullName)

        ' A connection section counts as present while its from-end class name exists, so a
        ' section written with only a to end also ends the loop. Each end is resolved like a node:
        ' by stored guid, then by the main connector's guid when the stored class is the main
        ' connector's.
        If CreateNewPluginsAndConnectionsIfNeeded Then
            ii = 0
            Do

                If _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Connection_" & ii.ToString, "PaintPluginFrom.Plugin.ClassName", strTemp, "") = False Then
                    Exit Do
                End If
                Conn = New Editor.PropertyConnection
                '###########
                'Connection
                'PluginFrom
                _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Connection_" & ii.ToString, "PaintPluginFrom.Plugin.ClassName", PluginClass, "")
                _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Connection_" & ii.ToString, "PaintPluginFrom.Plugin.Guid", strTemp, "")
                RaiseEvent SendMessage(Me, "GetPaintPluginByGuid", "Guid", strTemp, Conn.PaintPluginFrom)
                If Conn.PaintPluginFrom Is Nothing Then
                    If PluginClass = MainConnector.ClassName Then
                        RaiseEvent SendMessage(Me, "GetPaintPluginByGuid", "Guid", MainConnector.Guid, Conn.PaintPluginFrom)
                    End If
                End If
                _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Connection_" & ii.ToString, "PaintPluginFrom_SelectedPublicProperty", strTemp, "")
                Conn.PaintPluginFrom_SelectedPublicProperty = strTemp

                '###########
                'Connection
                'PluginTo
                _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Connection_" & ii.ToString, "PaintPluginTo.Plugin.ClassName", PluginClass, "")
                _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Connection_" & ii.ToString, "Conn.PaintPluginTo.Plugin.Guid", strTemp, "")
                RaiseEvent SendMessage(Me, "GetPaintPluginByGuid", "Guid", strTemp, Conn.PaintPluginTo)
                If Conn.PaintPluginTo Is Nothing Then
                    If PluginClass = MainConnector.ClassName Then
                        RaiseEvent SendMessage(Me, "GetPaintPluginByGuid", "Guid", MainConnector.Guid, Conn.PaintPluginTo)
                    End If
                End If

                _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Connection_" & ii.ToString, "PaintPluginTo_SelectedPublicProperty", strTemp)
                Conn.PaintPluginTo_SelectedPublicProperty = strTemp

                LConnections.Add(Conn)

                ii += 1
            Loop
            Debug.WriteLine("sw6: " & CStr(sw1.ElapsedMilliseconds) & "ms, file: " & fi.FullName)
            SortConnections(LConnections)
        End If

        Debug.WriteLine("sw7: " & CStr(sw1.ElapsedMilliseconds) & "ms, file: " & fi.FullName)
        ' Section Property_ii is read for the node the first pass matched or created for it.
        ii = 0
        Do
            If ii > Sections.Count - 1 Then
                Exit Do
            Else
                Plugin = Sections(ii)
            End If
            ' Keys are copied first because the loop below assigns into PublicProperties, which
            ' may invalidate an enumeration over its own keys.
            PublicProperties = New List(Of String)
            If Plugin IsNot Nothing AndAlso Plugin.PublicProperties IsNot Nothing Then
                For Each Key In Plugin.PublicProperties.Keys
                    PublicProperties.Add(Key)
                Next
            End If

            For Each Key In PublicProperties
                ChangesBefore = True
                Value = Plugin.PublicProperties(Key)

                ' ReadSingleValue returns False for a missing key, as the section loops above rely
                ' on, and then nothing is applied for that key.
                ChangesBefore = _cXml.ReadSingleValue(fi.FullName, "PluginManager", "Property_" & ii.ToString, "PublicProperty_" & Key, ValueString, MAINInterface.TB.Controls.modControls.TypeToString(Value))
                If ChangesBefore Then
                    Value = MAINInterface.TB.Controls.modControls.StringToType(ValueString, Value)
                    ' Each following check can veto applying the value: image keys that convert to
                    ' Nothing, Connect and Run on the main connector, DataBaseFolder, empty text,
                    ' and plugins whose group name contains "[notload]".
                    If Key = "Icon64x64" And Value Is Nothing Then ChangesBefore = False
                    If Key = "ImageInfo" And Value Is Nothing Then ChangesBefore = False

                    If Plugin.Plugin IsNot Nothing AndAlso Plugin.Plugin.ClassName = MainConnector.ClassName Then
                        If Key = "Connect" Then ChangesBefore = False
                        If Key = "Run" Then ChangesBefore = False
                    End If

                    ' Without creation the load only merges: keys containing "gui" but not "guid"
                    ' and everything on the main connector are skipped, and other plugins accept
                    ' only keys containing "image" unless their class name contains
                    ' "NumericUpDown". For example, "ImageSize" passes on any plugin other than
                    ' the main connector, while "Text" passes only on a NumericUpDown one.
                    If CreateNewPluginsAndConnectionsIfNeeded = False Then
                        If Key.ToLower.Contains("gui") And Not Key.ToLower.Contains("guid") Then ChangesBefore = False
                        If Plugin.Plugin IsNot Nothing AndAlso Plugin.Plugin.ClassName = MainConnector.ClassName Then ChangesBefore = False
                        If Plugin.Plugin IsNot Nothing AndAlso Not Plugin.Plugin.ClassName.Contains("NumericUpDown") AndAlso Not Key.ToLower.Contains("image") Then ChangesBefore = False
                    End If

                    If Key = "DataBaseFolder" Then
                        'Property DataBaseFolder wird beim Initialisieren neu gesetzt.
                        ChangesBefore = False
                    End If

                    If String.IsNullOrEmpty(ValueString) Then
                        ChangesBefore = False
                    End If
                    If Plugin.Plugin IsNot Nothing Then
                        If Plugin.Plugin.GroupName.ToLower.Contains("[notload]") Then ChangesBefore = False
                    End If
                    ' Title is applied from the node's Title as restored by the first pass, not
                    ' from the public property text.
                    If Key = "Title" Then
                        Value = Plugin.Title
                    End If
                    If ChangesBefore Then
                        Try
                            ' The value goes to the live plugin first; if that throws, including
                            ' for a node without a plugin, the error is shown and the dictionary
                            ' below is still updated.
                            cPiaPlugins.SetPropertyValue(Plugin.Plugin.Guid, Key, Value)
                        Catch ex As Exception
                            fMessageBox.ShowMessage("Error in ucEditor:LoadSettingFromFile: " & vbNewLine &
                                                    "ClassName: " & Plugin.PluginClassName & vbNewLine &
                                                    "Key=" & Key & vbNewLine &
                                                    "Value=" & Value & vbNewLine &
                                                    vbNewLine & ex.Message)
                        End Try

                        Plugin.PublicProperties(Key) = MAINInterface.TB.Controls.modControls.StringToType(ValueString, Value)
                    End If
                End If
            Next
            ii += 1
        Loop

        _cXml.EndLoadSettings(fi.FullName)

        Debug.WriteLine("sw8: " & CStr(sw1.ElapsedMilliseconds) & "ms, file: " & fi.FullName)

        'Call LoadSetting of painter
        SendLoadEventToAllLoadedPlugins(fi, cPiaPlugins)
        Debug.WriteLine("sw9: " & CStr(sw1.ElapsedMilliseconds) & "ms, file: " & fi.FullName)

    End Sub
    ''' <summary>
    ''' Lets every operating plugin write its own settings into the given file in cPiaPlugins order,
    ''' each with its own FileInfo for the same path; exceptions from SaveSetting are not caught
    ''' here. Stage four of the progress shows i / count.
    ''' </summary>
    Private Sub SendSaveEventToAllLoadedPlugins(ByRef fiOriginal As IO.FileInfo, ByVal cPiaPlugins As clsPiaPlugins)
        Dim i As Integer
        Dim PluginInfo As New clsPiaPlugins.PluginInfoStructure
        For i = 0 To cPiaPlugins.OperatingPluginCount - 1
            Dim fi As New IO.FileInfo(fiOriginal.FullName)
            PluginInfo = cPiaPlugins.LOperatingPluginInfos(i)
            If PluginInfo.Plugin IsNot Nothing Then
                PluginInfo.Plugin.SaveSetting(fi, Nothing)
                SaveProgress(fi.Name & vbNewLine & PluginInfo.Plugin.Title.ToString, 1, 1, 1, i / cPiaPlugins.OperatingPluginCount)
            Else
                SaveProgress(fi.Name & vbNewLine & "NOTHING", 1, 1, 1, i / cPiaPlugins.OperatingPluginCount)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of SendSaveEventToAllLoadedPlugins; a plugin whose LoadSetting throws is
    ''' reported and does not stop the remaining plugins.
    ''' </summary>
    Private Sub SendLoadEventToAllLoadedPlugins(ByRef fiOriginal As IO.FileInfo, ByVal cPiaPlugins As clsPiaPlugins)
        Dim i As Integer
        Dim PluginInfo As New clsPiaPlugins.PluginInfoStructure
        For i = 0 To cPiaPlugins.OperatingPluginCount - 1
            PluginInfo = cPiaPlugins.LOperatingPluginInfos(i)
            If PluginInfo.Plugin IsNot Nothing Then
                Try
                    Dim fi As New IO.FileInfo(fiOriginal.FullName)
                    PluginInfo.Plugin.LoadSetting(fi, Nothing)
                    Debug.WriteLine("Loaded: " & fi.FullName)
                Catch ex As Exception
                    ' The report is built step by step, each addition in its own Try, so a failure
                    ' reading the code base or the messages still leaves the rest of the text.
                    Dim text As String = "SendLoadEventToAllLoadedPlugins: #Error while loading plugin: " & PluginInfo.AsseblyFullName & ", fi: " & fiOriginal.FullName
                    Try
                        text &= vbNewLine & PluginInfo.AssemblyCodeBase
                    Catch ex2 As Exception

                    End Try
                    Try
                        text &= vbNewLine & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            text &= vbNewLine & ex.InnerException.Message
                        End If
                    Catch ex2 As Exception

                    End Try
                    Try
                        ' The report is appended to error_pluginmanager.log under the document
                        ' path, whose directories are created first; a logging failure is ignored
                        ' and the message is shown regardless.
                        MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(New IO.DirectoryInfo(MAINInterface.TB.SystemMain.modSystem.DocumentPath))
                        My.Computer.FileSystem.WriteAllText(MAINInterface.TB.SystemMain.modSystem.DocumentPath & "error_pluginmanager.log", Date.Now.ToString & ": " & text & vbNewLine & vbNewLine, True)
                    Catch ex2 As Exception

                    End Try
                    fMessageBox.ShowMessage(text)
                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reorders connections in two passes and hands a new list back through the ByRef parameter;
    ''' the list object originally passed in is not modified. The first pass matches by property
    ''' name and plugin class name, the second by node identity.
    ''' </summary>
    Public Shared Sub SortConnections(ByRef LConnections As List(Of Editor.PropertyConnection))
        Dim LConnectionsNew As New List(Of Editor.PropertyConnection)

        Dim ii, jj As Integer
        Dim Conn As Editor.PropertyConnection
        Dim Restart As Boolean

        'Sort1: The Input Value always last
        ii = 0
        ' Each connection is placed relative to the first already placed connection whose from
        ' property name equals its to property name, with all ends and plugins present: at the
        ' front when its to class equals that connection's from class, otherwise right after it.
        ' Example: B.Value to C.In is placed first; A.Out to B.Value then matches it on "Value"
        ' and class B and goes to the front, so the writer precedes the reader. Unmatched
        ' connections go to the end.
        Do
            If ii > LConnections.Count - 1 Then
                Exit Do
            Else
                Conn = LConnections(ii)
            End If
            jj = 0
            Restart = False

            Do
                If jj > LConnectionsNew.Count - 1 Then
                    Exit Do
                End If

                If Restart Then Exit Do
                If Conn.PaintPluginTo_SelectedPublicProperty = LConnectionsNew(jj).PaintPluginFrom_SelectedPublicProperty Then
                    If Conn.PaintPluginFrom IsNot Nothing And Conn.PaintPluginTo IsNot Nothing And LConnectionsNew(jj).PaintPluginFrom IsNot Nothing Then
                        If Conn.PaintPluginTo.Plugin IsNot Nothing Then
                            If LConnectionsNew(jj).PaintPluginFrom.Plugin IsNot Nothing Then
                                If Conn.PaintPluginFrom.Plugin IsNot Nothing AndAlso LConnectionsNew(jj).PaintPluginFrom.Plugin IsNot Nothing Then
                                    If Conn.PaintPluginTo.Plugin.ClassName = LConnectionsNew(jj).PaintPluginFrom.Plugin.ClassName Then
                                        LConnectionsNew.Insert(0, Conn)
                                    Else
                                        LConnectionsNew.Insert(jj + 1, Conn)
                                    End If
                                Else
                                    ' Reached when the connection's own from plugin is missing; it
                                    ' is then put at the front.
                                    LConnectionsNew.Insert(0, Conn)
                                End If
                                Restart = True
                                Exit Do
                            End If
                        End If
                    End If
                End If
                jj += 1
            Loop

            If Not Restart Then
                'PaintPluginTo_SelectedPublicProperty not found in New List, connection added to End
                LConnectionsNew.Add(Conn)
            End If

            ii += 1
        Loop


        LConnections = LConnectionsNew
        LConnectionsNew = New List(Of Editor.PropertyConnection)
        'Sort2: The Connect before Run
        ii = 0
        ' A connection into "Connect" is inserted just before the first already placed "Run"
        ' connection on the same target node (jj - 0 leaves jj), so for one node [Run, Connect]
        ' becomes [Connect, Run]; a Run placed later is appended after it and needs no move.
        Do
            If ii > LConnections.Count - 1 Then
                Exit Do
            Else
                Conn = LConnections(ii)
            End If
            jj = 0
            Restart = False

            If Conn.PaintPluginTo_SelectedPublicProperty = "Connect" Then
                Do
                    If jj > LConnectionsNew.Count - 1 Then
                        Exit Do
                    End If

                    If Restart Then Exit Do
                    If Conn.PaintPluginTo Is LConnectionsNew(jj).PaintPluginTo Then
                        If LConnectionsNew(jj).PaintPluginTo_SelectedPublicProperty = "Run" Then
                            LConnectionsNew.Insert(Math.Max(0, jj - 0), Conn)
                            Restart = True
                            Exit Do
                        End If
                    End If
                    jj += 1
                Loop
            End If

            If Not Restart Then LConnectionsNew.Add(Conn)
            ii += 1
        Loop
        LConnections = LConnectionsNew
    End Sub


End Class
