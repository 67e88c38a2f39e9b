' Menu commands, plugin-manager event forwarding, mouse and timer handling, and clipboard
' copy/paste for the editor control. File commands open a dialog and pass the chosen file to
' SaveSettingToFile or LoadSettingFromFile. Events from cPiaPlugins update the editor's own state
' in _LPaintPlugins, then are re-raised as the editor's events. Connection cleanup works on
' _LConnections, checking each connection against _LPaintPlugins. Copy, paste and duplicate copy
' the selected plugin's property values by reflection. Most handlers end with RefreshUserControl
' so the canvas is redrawn after any change to the shared lists.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports System.Windows.Forms.VisualStyles

Imports JalteRio.TB.Drawing.modDrawing
Imports JalteRio.TB.mySystem
Imports JalteRio.PiaCommand.modPia
Imports JalteRio.PiaPlugin.modPlugins
Imports JalteRio.TB.Math.modMath
Imports JalteRio.TB.Controls.Sub_Form
Imports JalteRio.TB
Imports JalteRio.TB.Controls


Partial Public Class ucEditor
    Inherits System.Windows.Forms.UserControl

    Private Sub SaveToFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToFileToolStripMenuItem.Click
        ' Cancelling the dialog exits before any file is touched.
        If Not SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then Exit Sub
        Dim RoF As New IO.FileInfo(SaveFileDialog1.FileName)
        ' The False flag is the only difference from the save-with-property-values command below,
        ' which passes True.
        SaveSettingToFile(RoF, False)
    End Sub

    Private Sub SaveSettingAndPropertyValuesAsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveSettingAndPropertyValuesAsToolStripMenuItem.Click
        If Not SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then Exit Sub
        Dim RoF As New IO.FileInfo(SaveFileDialog1.FileName)
        SaveSettingToFile(RoF, True)
    End Sub

    Private Sub LoadFromFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadFromFileToolStripMenuItem.Click
        If Not OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then Exit Sub
        Dim RoF As New IO.FileInfo(OpenFileDialog1.FileName)
        ' The True flag is the only difference from the load-property-values command further down,
        ' which passes False and uses OpenFileDialog2.
        LoadSettingFromFile(RoF, True)

        RefreshUserControl()
    End Sub

    Private Sub ClearAllPluginsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearAllPluginsToolStripMenuItem.Click
        ' Button2 (No) is the default, so pressing Enter cancels and nothing is cleared.
        If (MessageBox.Show("Clear all plugins?", "New plugin area",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No) Then
            'cancel
        Else
            ClearAllPlugins()
        End If
    End Sub

    ''' <summary>
    ''' Clears in a fixed order: the paint list is emptied first, connections and runs are dropped,
    ''' selections reset, then every operating plugin is removed from cPiaPlugins, and the main
    ''' connector is disposed last, followed by a redraw.
    ''' </summary>
    Public Sub ClearAllPlugins()
        _LPaintPlugins.Clear()
        DisconnectAndOverwriteAllConnectionsAndRuns()
        ' Index -1 marks that no paint plugin or public property is selected.
        _SelectedPaintPluginIndex = -1
        _SelectedPublicPropertyIndexWithoutFilter = -1

        'remove all active plugins
        While cPiaPlugins.LOperatingPluginInfos.Count > 0
            ' The count before each removal lets the Catch block tell whether the failed removal
            ' still shrank the list.
            Dim CountBefore As Integer = cPiaPlugins.LOperatingPluginInfos.Count
            Try
                Dim Guid As String = cPiaPlugins.LOperatingPluginInfos(0).Plugin.Guid
                cPiaPlugins.RemoveOperatingPlugin(Guid)
            Catch ex As Exception
                Debug.WriteLine("Error in JalteRio\Editor\ucEditor:ClearAllPlugins: " & ex.Message)
                ' A short pause follows each failed removal before the loop tries again.
                Thread.Sleep(50)
                ' An entry the removal left in the list (no plugin, or its Guid cannot be read) is
                ' dropped, so the loop goes on with the next one instead of retrying forever.
                If cPiaPlugins.LOperatingPluginInfos.Count = CountBefore Then cPiaPlugins.LOperatingPluginInfos.RemoveAt(0)
            End Try
        End While

        ' The main connector is disposed only after all plugins are gone, and the field is set to
        ' Nothing so later code sees no connector.
        If _MainConnector IsNot Nothing Then _MainConnector.Dispose()
        _MainConnector = Nothing

        RefreshUserControl()
    End Sub

    Private Sub SaveAsDefaultToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAsDefaultToolStripMenuItem.Click
        ' This calls the SaveSettingToFile overload that takes no file argument.
        SaveSettingToFile(False)
    End Sub

    Private Sub LoadDefaultToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadDefaultToolStripMenuItem.Click
        LoadSettingFromFile(True)
    End Sub

    Private Sub cPiaPlugins_OperatingPluginLoading(ByVal PluginInfo As clsPiaPlugins.PluginInfoStructure, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByRef cancel As Boolean) Handles cPiaPlugins.OperatingPluginLoading
        ' Entries without a plugin instance are not forwarded, so OperatingPluginLoading
        ' subscribers always receive a non-null plugin; cancel is ByRef, so a subscriber's choice
        ' flows back to cPiaPlugins.
        If PluginInfo.Plugin Is Nothing Then Exit Sub
        RaiseEvent OperatingPluginLoading(PluginInfo.Plugin, OperatingCount, OperatingCountTotal, cancel)
    End Sub

    Private Sub cPiaPlugins_AvailablePluginLoaded(ByVal PluginInfo As clsPiaPlugins.PluginInfoStructure, ByVal Active As Boolean) Handles cPiaPlugins.AvailablePluginLoaded
        ' Forwarded without a null check, unlike the loading event above, so Plugin may be Nothing
        ' here.
        RaiseEvent AvailablePluginLoaded(PluginInfo.Plugin, Active, PluginInfo.AssemblyCodeBase)
    End Sub

    Private Sub cPiaPlugins_PropertyLoaded(ByVal PluginInfo As clsPiaPlugins.PluginInfoStructure, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByVal Active As Boolean) Handles cPiaPlugins.OperatingPluginLoaded
        ' An active plugin is added to or completed in the paint list, and an inactive one is
        ' removed. CompleteGuiObjectInfo runs in both cases before the event is raised, so
        ' subscribers see an editor that is already updated.
        If Active Then
            AddOrCompletePaintPlugin(PluginInfo)
        Else
            RemovePaintPlugin(PluginInfo)
        End If
        CompleteGuiObjectInfo()
        RaiseEvent OperatingPluginLoaded(PluginInfo.Plugin, OperatingCount, OperatingCountTotal, Active)
    End Sub

    Private Sub cPiaPlugins_AvailablePluginsLoaded() Handles cPiaPlugins.AvailablePluginsLoaded
        ' The plugin context menu is rebuilt before subscribers are told that loading has
        ' finished.
        ReloadPluginContextMenuList()
        RaiseEvent AvailablePluginsLoaded()
    End Sub

    Private Sub cPiaPlugins_SetPropertyValue(ByVal ClassGuid As String, ByVal ClassName As String, ByVal PropName As String) Handles cPiaPlugins.SetPluginValue
        ' Under Option Strict the Boolean True cannot narrow to String, so this call binds to the
        ' Object overload and passes the value True.
        If UseForwardProperty Then SetPropertyValue(ClassGuid, ClassName, PropName, True)
    End Sub

    Public Sub SetPropertyValue(ByVal ClassGuid As String, ByVal ClassName As String, ByVal PropName As String, ByVal Value As String)
        ' The string value goes through SetPropertyValueFromString, while the Object overload
        ' below passes the value as it is.
        cPiaPlugins.SetPropertyValueFromString(ClassGuid, PropName, Value)
    End Sub

    Public Sub SetPropertyValue(ByVal ClassGuid As String, ByVal ClassName As String, ByVal PropName As String, ByVal Value As Object)
        cPiaPlugins.SetPropertyValue(ClassGuid, PropName, Value)
    End Sub

    ''' <summary>
    ''' Setting Pause to True puts _PauseStart 60 seconds after the moment of setting. If it is set
    ''' at time T, _PauseStart becomes T plus 60 s. Setting False leaves _PauseStart unchanged.
    ''' </summary>
    Public Property Pause As Boolean
        Get
            Return _Pause
        End Get
        Set(ByVal value As Boolean)
            _Pause = value
            If _Pause = True Then
                _PauseStart = Now.Add(TimeSpan.FromSeconds(60))
            End If
        End Set
    End Property

    Private Sub EnabledToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnabledToolStripMenuItem.Click
        ' The menu check mark is toggled by hand and copied into the snap flag, which the rest of
        ' the editor reads.
        EnabledToolStripMenuItem.Checked = Not EnabledToolStripMenuItem.Checked
        _SnapToGridActive = EnabledToolStripMenuItem.Checked
    End Sub

    Private Sub SnapToGridToolStripMenuItem_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles SnapToGridToolStripMenuItem.Paint
        ' Each time the parent menu is painted, the check mark is synced to the flag, so a change
        ' made to _SnapToGridActive elsewhere shows when the menu opens.
        EnabledToolStripMenuItem.Checked = _SnapToGridActive
    End Sub

    Private Sub ResnapToGridToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResnapToGridToolStripMenuItem.Click
        Dim i As Integer
        ' The snap flag is forced True only for the loop and then restored, so the user's snap
        ' setting is the same after a resnap.
        Dim Enabled As Boolean = _SnapToGridActive
        _SnapToGridActive = True
        For i = 0 To _LPaintPlugins.Count - 1
            _LPaintPlugins(i).Position = PosToGridPos(_LPaintPlugins(i).Position)
        Next
        _SnapToGridActive = Enabled
        RefreshUserControl()
    End Sub

    Private Sub CleanUnusedOrBadConnectionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CleanUnusedOrBadConnectionsToolStripMenuItem.Click
        CleanUnusedOrBadConnections()
        CompleteGuiObjectInfo()
    End Sub

    Private Sub CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem.Click
        ' True lets the scan also delete paint-list entries that have no plugin instance.
        CleanUnusedOrBadConnections(True)
        CompleteGuiObjectInfo()
    End Sub

    ''' <summary>
    ''' Checks each connection in four stages: both Guids must match plugins in the paint list, both
    ''' ends must expose the named property, a main-connector exception may keep it, and a failing
    ''' one is marked with a "!DEL_" prefix. It is not removed inside the loop, so indexes i and j
    ''' keep pointing at the same entries. sb0 logs connections and sb1 logs plugins.
    ''' </summary>
    Private Sub CleanUnusedOrBadConnections(Optional ByVal AllowRemoveBadPlugins As Boolean = False)
        Dim R As Boolean = False
        Dim RPlugin As Boolean = False
        Dim sb0 As New Text.StringBuilder
        Dim sb1 As New Text.StringBuilder

        sb0.AppendLine("ConnectionList before: " & _LConnections.Count)
        sb1.AppendLine("PluginList before: " & _LPaintPlugins.Count)

        Dim PC As JalteRio.Editor.PropertyConnection

        ' CleanConnectionList runs once before the scan and again after all marking is done.
        CleanConnectionList()

        Dim i As Integer
        Dim j As Integer
        Dim GuidFrom As String
        Dim GuidTo As String
        Dim Valid As Boolean

        i = 0
        While i <= _LConnections.Count - 1
            GuidFrom = _LConnections(i).GuidFrom
            GuidTo = _LConnections(i).GuidTo

            Valid = True
            If Valid = True Then
                ' N counts matches of either end across the whole paint list. From on plugin 3 and
                ' To on plugin 5 give N = 2, which is valid. If only From is found, N = 1 and the
                ' connection is invalid. A connection whose two Guids are equal reaches 2 from a
                ' single plugin.
                Dim N As Integer = 0
                j = 0
                While j <= _LPaintPlugins.Count - 1
                    If _LPaintPlugins(j).Plugin IsNot Nothing Then
                        If _LPaintPlugins(j).Plugin.Guid = GuidFrom Then
                            N += 1
                        End If
                        If _LPaintPlugins(j).Plugin.Guid = GuidTo Then
                            N += 1
                        End If
                    Else
                        ' OnError is raised for this entry on every connection scanned while it
                        ' stays in the list.
                        RaiseEvent OnError(Me, New Exception("ucEditor:CleanUnusedOrBadConnections: Plugin not found: GUID=" & _LPaintPlugins(j).RecommendedGuid))
                        If AllowRemoveBadPlugins = True Then
                            fMessageBox.ShowMessage("Removing now plugin " & _LPaintPlugins(j).PluginClassName)
                            sb1.AppendLine("Removing plugin: " & _LPaintPlugins(j).ToString & ", Index: " & j.ToString)
                            RPlugin = True
                            _LPaintPlugins.RemoveAt(j)
                            ' After a removal the next entry shifts into index j. Stepping j back
                            ' means that entry is checked next and not skipped.
                            j = j - 1
                        End If
                    End If
                    j += 1
                End While

                Valid = N >= 2
            End If

            ' Duplicates are only logged, never marked, and each duplicate pair is logged twice,
            ' once from each side.
            For j = 0 To _LConnections.Count - 1
                If Not j = i Then
                    If _LConnections(j).GuidFrom = GuidFrom Then
                        If _LConnections(j).GuidTo = GuidTo Then
                            If _LConnections(j).PaintPluginFrom_SelectedPublicProperty = _LConnections(i).PaintPluginFrom_SelectedPublicProperty Then
                                If _LConnections(j).PaintPluginTo_SelectedPublicProperty = _LConnections(i).PaintPluginTo_SelectedPublicProperty Then
                                    sb0.AppendLine("Double connection found: i = " & i.ToString & ") " & _LConnections(i).ToString & ", j = " & j.ToString & ") " & _LConnections(j).ToString)
                                End If
                            End If
                        End If
                    End If
                End If
            Next j

            If Valid = True Then
                Dim bC As Boolean = False
                ' A property counts as present only if a public property of the plugin's runtime
                ' type has exactly this name, compared with the default binary, case-sensitive
                ' string comparison.
                If _LConnections(i).PaintPluginFrom IsNot Nothing Then
                    If _LConnections(i).PaintPluginFrom.Plugin IsNot Nothing Then
                        For Each PI As Reflection.PropertyInfo In _LConnections(i).PaintPluginFrom.Plugin.GetType.GetProperties
                            If PI.Name = _LConnections(i).PaintPluginFrom_SelectedPublicProperty Then
                                bC = True
                            End If
                        Next
                    End If
                End If
                If bC = False Then
                    sb0.AppendLine("PaintPluginFrom does not contain property name: i = " & i.ToString & ") " & _LConnections(i).ToString & ", PaintPluginFrom_SelectedPublicProperty: " & _LConnections(i).PaintPluginFrom_SelectedPublicProperty)
                    Valid = False
                End If

                bC = False
                If _LConnections(i).PaintPluginTo IsNot Nothing Then
                    If _LConnections(i).PaintPluginTo.Plugin IsNot Nothing Then
                        For Each PI As Reflection.PropertyInfo In _LConnections(i).PaintPluginTo.Plugin.GetType.GetProperties
                            If PI.Name = _LConnections(i).PaintPluginTo_SelectedPublicProperty Then
                                bC = True
                            End If
                        Next
                    End If
                End If
                If bC = False Then
                    sb0.AppendLine("PaintPluginTo does not contain property name: i = " & i.ToString & ") " & _LConnections(i).ToString & ", PaintPluginTo_SelectedPublicProperty: " & _LConnections(i).PaintPluginTo_SelectedPublicProperty)
                    Valid = False
                End If
            End If

            If Valid = False Then
                ' A connection that failed the checks is kept if it comes from the main
                ' connector's "Value" property and goes to a property named "Connect" or "Run".
                If Not _LConnections(i).PaintPluginFrom Is Nothing Then
                    If Not _LConnections(i).PaintPluginFrom.Plugin Is Nothing Then
                        If _LConnections(i).PaintPluginFrom.Plugin.Guid = MainConnectorInstance.Guid Then
                            If _LConnections(i).PaintPluginFrom_SelectedPublicProperty = "Value" Then
                                If _LConnections(i).PaintPluginTo_SelectedPublicProperty = "Connect" Then Valid = True
                                If _LConnections(i).PaintPluginTo_SelectedPublicProperty = "Run" Then Valid = True
                            End If
                        End If
                    End If

                End If
            End If

            If Valid = False Then
                If _LConnections(i).PaintPluginFrom Is Nothing Then Valid = False
                If _LConnections(i).PaintPluginTo Is Nothing Then Valid = False
            End If

            If Valid = False Then
                R = True
                PC = _LConnections(i)
                sb0.AppendLine("Removing connection: " & PC.ToString)
                sb0.AppendLine("")
                ' Marking prefixes all four identifying fields. A GuidFrom of "abc" becomes
                ' "!DEL_abc", so the connection no longer matches any plugin Guid or property
                ' name.
                PC.PaintPluginFrom_SelectedPublicProperty = "!DEL_" & PC.PaintPluginFrom_SelectedPublicProperty
                PC.PaintPluginTo_SelectedPublicProperty = "!DEL_" & PC.PaintPluginTo_SelectedPublicProperty
                PC.GuidFrom = "!DEL_" & PC.GuidFrom
                PC.GuidTo = "!DEL_" & PC.GuidTo
                Valid = True
            End If

            i += 1
        End While

        ' "after" is counted before the second CleanConnectionList and "after cleaning" is counted
        ' after it, so the two lines show what that call changed.
        sb0.AppendLine("ConnectionList after: " & _LConnections.Count)
        sb1.AppendLine("PluginList after: " & _LPaintPlugins.Count)

        CleanConnectionList()

        RefreshUserControl()

        sb0.AppendLine("ConnectionList after cleaning: " & _LConnections.Count)
        sb1.AppendLine("PluginList after cleaning: " & _LPaintPlugins.Count)
        If RPlugin = True Then
            sb0.AppendLine(sb1.ToString)
        Else
            sb0.AppendLine("None of the " & _LPaintPlugins.Count & " plugins removed")
        End If

        Dim Time As Integer = 10
        ' Time is 30 whenever a connection or plugin was removed. The summary box is shown only
        ' when a plugin was removed.
        If R = True Or RPlugin = True Then
            Time = 30
        End If
        If RPlugin = True Then
            fMessageBox.ShowMessage("Processing of CleanUnusedOrBadConnections" & vbNewLine & sb0.ToString, Time)
        End If
    End Sub

    Private Sub cPiaPlugins_SendMessage(ByVal sender As Object, ByVal Command As String, ByVal Param1 As Object, ByVal Param2 As Object, ByRef Result As Object) Handles cPiaPlugins.ReceivingMessage
        ' GetPaintPluginByGuid is answered here, taking the Guid from Param2 and ignoring Param1.
        ' Any other command is re-raised with the same ByRef Result, so an outer handler can fill
        ' it in.
        If Command = "GetPaintPluginByGuid" Then
            Result = cPluginFinder.GetPaintPluginByGuid(CType(Param2, String), _LPaintPlugins)
        Else
            RaiseEvent ReceivingMessage(sender, Command, Param1, Param2, Result)
        End If
    End Sub

    Public Function GetPaintPlugin(ByVal Index As Integer) As clsPaintPlugin
        ' Index lookup goes through cPluginFinder over the current paint list. Duplicate, copy and
        ' paste use this to get the selected plugin.
        Return cPluginFinder.GetPaintPlugin(Index, _LPaintPlugins)
    End Function

    Public Function GetPaintPlugin(ByVal Flag As FindFlag, ByVal Keyword As String) As clsPaintPlugin
        Return cPluginFinder.GetPaintPlugin(Flag, Keyword, _LPaintPlugins)
    End Function

    Private Sub TimerStartFocus_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerStartFocus.Tick
        ' Disabling the timer first makes it fire only once, moving focus to the zoom track bar.
        TimerStartFocus.Enabled = False
        TrackBarZoomMain.Focus()
    End Sub

    Private Sub lblLocked_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblLocked.Click
        lblLocked.Visible = False
    End Sub

    Private Sub TimerMouseMove_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerMouseMove.Tick
        TimerMouseMove.Enabled = False
        TimerMouseMove.Interval = 55
        ' The timer runs once per enable and then sets its interval to 55 ms for the next start. A
        ' drag continues only while the left button is the last one recorded. Otherwise the
        ' dragged object is released.
        If _ObjectMovingPaintProp IsNot Nothing Then
            If _OldMouseButton = Windows.Forms.MouseButtons.Left Then
                ' The mouse movement in screen pixels is divided by the zoom to get canvas units.
                ' At track bar value 200 the zoom is 2.0, so a 10 px move right adds 5 to
                ' Position.X.
                Dim Zoom As Single = CSng(TrackBarZoomMain.Value / 100)
                Dim NewPos As PointF
                NewPos.X = CSng(_ObjectMovingPaintProp.Position.X + (_CurrentMousePos.X - _OldMousePos.X) / Zoom)
                NewPos.Y = CSng(_ObjectMovingPaintProp.Position.Y + (_CurrentMousePos.Y - _OldMousePos.Y) / Zoom)
                _ObjectMovingPaintProp.Position = NewPos
            Else
                _ObjectMovingPaintProp = Nothing
            End If
        End If
        RefreshUserControl()

        ' Storing the current position here makes the next tick measure only the movement since
        ' this one.
        _OldMousePos = _CurrentMousePos
    End Sub

    Private Sub pic_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseWheel, pic.MouseWheel
        If UseMouseScroll Then
            ' One wheel notch has a Delta of 120. With 3 scroll lines that gives 3, times 3 is 9,
            ' and scrolling up lowers the scroll bar value by 9. The result passes through myTrim
            ' with the bar's Minimum and Maximum before it is assigned.
            Dim Scroll As Single = CSng(e.Delta * SystemInformation.MouseWheelScrollLines / 120)
            Dim Scroll2 As Single = CSng(Scroll * 3)
            Dim VS As Integer = CInt(myTrim(VScrollBar1.Value - Scroll2, VScrollBar1.Minimum, VScrollBar1.Maximum))
            VScrollBar1.Value = VS
            RefreshUserControl()
        End If
    End Sub

    Private Sub TimerPicFocus_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerPicFocus.Tick
        ' While the control is hidden the label is not updated. Otherwise it shows only while pic
        ' has focus.
        If Not Visible Then Exit Sub
        If pic.Focused Then
            lblPicFocus.Visible = True
        Else
            lblPicFocus.Visible = False
        End If
    End Sub

    Private Sub ucEditor_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pic.MouseUp
        ' Focused refers to the user control itself. A mouse-up in pic gives pic focus, so later
        ' keyboard and wheel input reach it.
        If Not Focused Then pic.Focus()
    End Sub


    Private Sub fConnections_RequestForConnections(ByRef L As List(Of JalteRio.Editor.PropertyConnection)) Handles fConnections.RequestForConnections
        ' This hands out a reference to the live list, not a copy, so changes made through L act
        ' on _LConnections directly.
        L = _LConnections
    End Sub


    Private Sub LoadPropertyValuesFromToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadPropertyValuesFromToolStripMenuItem.Click
        If Not OpenFileDialog2.ShowDialog() = Windows.Forms.DialogResult.OK Then Exit Sub
        Dim RoF As New IO.FileInfo(OpenFileDialog2.FileName)
        LoadSettingFromFile(RoF, False)

        RefreshUserControl()
    End Sub

    ''' <summary>
    ''' Duplicates the selected plugin. A new instance of the same class is added, then readable
    ''' property values are copied by reflection. On the wrapper, names containing guid, path or
    ''' plugin are skipped. On the plugin, names containing guid are skipped. A property that fails
    ''' to copy is skipped silently.
    ''' </summary>
    Private Sub DoublicateCurrentSelectedPluginToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DublicateCurrentSelectedPluginToolStripMenuItem.Click
        Cursor.Current = Cursors.WaitCursor
        Dim CurrP As clsPaintPlugin = GetPaintPlugin(_LastSelectedPluginIndex)
        Dim NewP As clsPaintPlugin = GetPaintPlugin(_LastSelectedPluginIndex)
        If CurrP IsNot Nothing AndAlso CurrP.Plugin IsNot Nothing Then
            AddPlugin(CurrP.Plugin.ClassName, "", False, _LPaintPlugins.Count)

            ' The new entry is read back from the last index, which relies on AddPlugin placing it
            ' at the end as its position argument requests.
            NewP = GetPaintPlugin(_LPaintPlugins.Count - 1)

            Try
                For Each PI As Reflection.PropertyInfo In NewP.GetType.GetProperties
                    If Not PI.Name.ToLower.Contains("guid") And Not PI.Name.ToLower.Contains("path") And Not PI.Name.ToLower.Contains("plugin") Then
                        Try
                            PI.SetValue(NewP, PI.GetValue(CurrP, Nothing), Nothing)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception

            End Try

            Try
                For Each PI As Reflection.PropertyInfo In NewP.Plugin.GetType.GetProperties
                    If Not PI.Name.ToLower.Contains("guid") Then
                        Try
                            PI.SetValue(NewP.Plugin, PI.GetValue(CurrP.Plugin, Nothing), Nothing)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception

            End Try

            ' The clone is placed at the last scaled mouse position. Its title gets " clone " plus
            ' the current tick count so it differs from the source.
            NewP.Position = MousePosScaled(_OldMousePos)
            NewP.Size = CurrP.Size
            NewP.Plugin.GroupName = CurrP.Plugin.GroupName
            NewP.Plugin.Title = CurrP.Plugin.Title & " clone " & Now.Ticks

            RefreshUserControl()
        End If
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub ResetZoomToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetZoomToolStripMenuItem.Click
        ' Zoom is the track bar value divided by 100, so 100 means a scale of 1.0.
        TrackBarZoomMain.Value = 100
    End Sub

    Private Sub ucEditor_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' pic fills the control minus the scroll bars. An 800x600 control with 17 px bars gives a
        ' pic of 783x583.
        pic.Width = Me.Width - VScrollBar1.Width
        pic.Height = Me.Height - HScrollBar1.Height

        VScrollBar1.Left = Me.Width - VScrollBar1.Width
        VScrollBar1.Height = Me.Height - HScrollBar1.Height

        HScrollBar1.Width = Me.Width - VScrollBar1.Width
        HScrollBar1.Top = Me.Height - HScrollBar1.Height

        TrackBarZoomMain.Left = Me.Width - 80
        lblLocked.Left = TrackBarZoomMain.Left
        lblZoom.Left = TrackBarZoomMain.Left

        ' After both assignments, lblLocked's left edge sits at half the control width.
        lblLocked.Left = CInt(Me.Width / 2)
    End Sub

    ''' <summary>
    ''' Writes the selected plugin to the clipboard as "Name:value" lines. The first line is
    ''' "CurrP.Plugin.ClassName:" plus the class name, then the wrapper's properties, then the
    ''' plugin's properties prefixed with "[plugin]". Values are converted with TypeToString, and
    ''' names containing path or plugin are left out.
    ''' </summary>
    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        Cursor.Current = Cursors.WaitCursor
        Dim CurrP As clsPaintPlugin = GetPaintPlugin(_LastSelectedPluginIndex)
        If CurrP IsNot Nothing Then
            Dim sb As New Text.StringBuilder
            Try
                Clipboard.Clear()
                ' If the plugin is Nothing this line throws, and the Catch shows the message
                ' before any line has been added.
                sb.AppendLine("CurrP.Plugin.ClassName:" & CurrP.Plugin.ClassName)
                For Each PI As Reflection.PropertyInfo In CurrP.GetType.GetProperties
                    If Not PI.Name.ToLower.Contains("path") And Not PI.Name.ToLower.Contains("plugin") Then
                        Try
                            Dim O As Object = PI.GetValue(CurrP, Nothing)
                            Dim T As String = TypeToString(O)

                            sb.AppendLine(PI.Name & ":" & T)

                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

            Try
                For Each PI As Reflection.PropertyInfo In CurrP.Plugin.GetType.GetProperties
                    If Not PI.Name.ToLower.Contains("path") And Not PI.Name.ToLower.Contains("plugin") Then
                        Try
                            Dim O As Object = PI.GetValue(CurrP.Plugin, Nothing)
                            Dim T As String = TypeToString(O)

                            sb.AppendLine("[plugin]" & PI.Name & ":" & T)

                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception

            End Try

            Clipboard.SetText(sb.ToString)
        End If
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Reads the format written by Copy. A new plugin of the named class is added at the end, and
    ''' its properties are set from the matching lines. Any failure, such as a missing class-name
    ''' line or a line without a colon, is caught and ends the paste silently, but the canvas is
    ''' still redrawn.
    ''' </summary>
    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim CT As String = Clipboard.GetText
            Dim D As New Generic.Dictionary(Of String, String)
            ' Splitting on CR and LF separately turns each CRLF into an empty piece, which the
            ' emptiness check then skips.
            For Each s As String In CT.Split(vbCrLf.ToCharArray)
                s = s.Replace(vbLf, "").Replace(vbCr, "")
                If Not String.IsNullOrEmpty(s) Then
                    ' Each line is cut at its first colon. "[plugin]Title:A: B" gives the key
                    ' "[plugin]Title" and the value "A: B".
                    AddToDic(D, s.Substring(0, s.IndexOf(":")), s.Substring(s.IndexOf(":") + 1))
                End If
            Next
            Dim CurrP As clsPaintPlugin = GetPaintPlugin(_LastSelectedPluginIndex)
            If Not String.IsNullOrEmpty(CT) Then

                Dim ClassName As String = D("CurrP.Plugin.ClassName")
                AddPlugin(ClassName, "", False, _LPaintPlugins.Count)

                CurrP = GetPaintPlugin(_LPaintPlugins.Count - 1)

                Try
                    For Each PI As Reflection.PropertyInfo In CurrP.GetType.GetProperties
                        ' Names containing guid, path or plugin, and PublicProperties, are skipped, so
                        ' the new instance keeps its own identity, Plugin reference and property list.
                        ' Copy leaves out path and plugin names but still writes guid lines.
                        If Not PI.Name.ToLower.Contains("guid") And Not PI.Name.ToLower.Contains("guid") And Not PI.Name.ToLower.Contains("path") And Not PI.Name.ToLower.Contains("plugin") And PI.Name <> "PublicProperties" Then
                            Try
                                ' A property with no line in the text throws a key lookup error
                                ' here and keeps its new-instance value. StringToType receives the
                                ' text together with the current value.
                                Dim s As String = D(PI.Name)
                                Dim O As Object = PI.GetValue(CurrP, Nothing)
                                O = StringToType(s, O)
                                PI.SetValue(CurrP, O, Nothing)
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Catch ex As Exception

                End Try

                Try
                    For Each PI As Reflection.PropertyInfo In CurrP.Plugin.GetType.GetProperties
                        If Not PI.Name.ToLower.Contains("guid") Then
                            Try
                                Dim s As String = D("[plugin]" & PI.Name)
                                Dim O As Object = PI.GetValue(CurrP.Plugin, Nothing)
                                O = StringToType(s, O)
                                ' A plugin property is written only when the conversion returns
                                ' something, so a Nothing result leaves the new instance's value
                                ' in place.
                                If O IsNot Nothing Then
                                    PI.SetValue(CurrP.Plugin, O, Nothing)
                                End If

                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Catch ex As Exception

                End Try

                ' The pasted plugin is placed at the last scaled mouse position, not where the
                ' copied plugin was.
                CurrP.Position = MousePosScaled(_OldMousePos)
            End If

        Catch ex As Exception

        End Try

        RefreshUserControl()
    End Sub

End Class
