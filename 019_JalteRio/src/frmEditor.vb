' Hosts the ucEditor plugin-editor control in a window and passes its state, events and messages
' on to outside callers. Most public members and checkbox handlers just forward values to
' UcEditor1. Events from the control are raised again in a simpler form or written to the log box
' rtbLog. UcEditor1_ReceivingMessage works as a command dispatcher: every command except "IsReady"
' is marshalled onto the UI thread and answers through its ByRef Result. A close-state field set
' in Initialize gates logging, and a BackgroundWorker loop started by ExitAppStart moves that
' state from Running to Closed before ending the process.
Imports JalteRio.TB.Controls
Imports JalteRio.Editor
Imports System.ComponentModel
Imports System.Reflection

Public Class frmEditor
    ''' <summary>
    ''' Created on first use by the "#Error" and "Main"/"Error" commands, then reused for every
    ''' later message.
    ''' </summary>
    Private fMessageBox As frmMessageBox

    Public Sub DisconnectAndOverwriteAllConnectionsAndRuns()
        UcEditor1.DisconnectAndOverwriteAllConnectionsAndRuns()
    End Sub
    ''' <summary>
    ''' Goes through the checkbox rather than the editor, so chkExtendedViewMode_CheckedChanged
    ''' pushes the value into UcEditor1 and the checkbox and editor stay in step.
    ''' </summary>
    Public Property ExtendedViewMode() As Boolean
        Get
            Return chkExtendetView.Checked
        End Get
        Set(ByVal value As Boolean)
            chkExtendetView.Checked = value
        End Set
    End Property
    Public Property Pause() As Boolean
        Get
            Return UcEditor1.Pause
        End Get
        Set(ByVal value As Boolean)
            UcEditor1.Pause = value
        End Set
    End Property
    ''' <summary>
    ''' Sets if the UC editor control is to Run/Activate all proerties
    ''' </summary>
    Public WriteOnly Property Run() As Boolean
        Set(ByVal value As Boolean)
            UcEditor1.Run = value
        End Set
    End Property
    ''' <summary>
    ''' Sets if the UC editor control is to Connect/disconnect all proerties
    ''' </summary>
    Public WriteOnly Property Connect() As Boolean
        Set(ByVal value As Boolean)
            UcEditor1.Connect = value
        End Set
    End Property
    ''' <summary>
    ''' Gets the number of operating propertys
    ''' </summary>
    Public ReadOnly Property OperatingPropertyCount() As Integer
        Get
            Return UcEditor1.OperatingPropertyCount
        End Get
    End Property
    ''' <summary>
    ''' Gets the number of available propertys
    ''' </summary>
    Public ReadOnly Property AvailablePropertyCount() As Integer
        Get
            Return UcEditor1.AvailablePropertyCount
        End Get
    End Property
    ''' <summary>
    ''' Reapply all connections by disconnect and reconnect
    ''' </summary>
    Public Sub ApplyConnections()
        UcEditor1.ReconnectAllConnectionsToPlugins()
    End Sub
    ''' <summary>
    ''' Refresh the add plugins menu items by reading all plugins from the adjusted directory
    ''' </summary>
    Public Sub RefreshPluginInfosFromDirectory()
        UcEditor1.RefreshPluginInfosFromDirectory()
    End Sub
    ''' <summary>
    ''' Copied from UcEditor1 after each LoadSetting; it is Nothing until a file has been loaded,
    ''' and UpdateLoadedFileTextbox and btnPathExplorer_Click both read it.
    ''' </summary>
    Public LastLoadedFile As IO.FileInfo
    ''' <summary>
    ''' True only from Form1_Load until FormClosing, so LoadSetting touches the window only while it
    ''' has been loaded and is not closing.
    ''' </summary>
    Private _HasLoaded As Boolean

    Public Sub LoadSetting(ByVal CreateNewPluginsAndConnectionsIfNeeded As Boolean)
        UcEditor1.LoadSettingFromFile(CreateNewPluginsAndConnectionsIfNeeded)
        LastLoadedFile = UcEditor1.LastLoadedFile
        ' The text update is posted with BeginInvoke so it runs on the UI thread after the load
        ' call returns. If posting fails (for example, no window handle yet), the update runs
        ' directly instead. Any remaining exception is swallowed so loading itself never fails
        ' because of the display.
        If _HasLoaded Then
            Try
                If Not Me Is Nothing Then
                    Dim l As New NoArgDelegate(AddressOf UpdateLoadedFileTextbox)
                    Try
                        Me.BeginInvoke(l)
                    Catch ex As Exception
                        UpdateLoadedFileTextbox()
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shows the full path of LastLoadedFile, or the literal "NOTHING" when no file is known. In
    ''' that second case, reading LastLoadedFile.Name throws and the catch leaves the window title
    ''' as it was.
    ''' </summary>
    Private Sub UpdateLoadedFileTextbox()
        If LastLoadedFile IsNot Nothing Then
            txtPath.Text = LastLoadedFile.FullName
        Else
            txtPath.Text = "NOTHING"
        End If
        Try
            ' The title ends in the file name only, for example "JalteRio - V<version>
            ' (setup.xml)" for a loaded file named setup.xml.
            Text = "JalteRio - V" & My.Application.Info.Version.ToString & " (" & LastLoadedFile.Name & ")"
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SaveSetting(ByVal SavePluginPropertyValues As Boolean)
        UcEditor1.SaveSettingToFile(SavePluginPropertyValues)
    End Sub
    Public Sub AddPlugin(ByVal PluginClassName As String, ByVal Guid As String, ByVal UseAsync As Boolean, ByVal TotalPluginCount As Integer)
        UcEditor1.AddPlugin(PluginClassName, Guid, UseAsync, TotalPluginCount)
    End Sub
    Public Event AvailablePluginLoaded(ByVal Plugin As MAINInterface.TB.Projects.PluginManager.IBase, ByVal Active As Boolean, ByVal AssemblyCodeBase As String)
    Private Sub UcEditor1_AvailablePluginLoaded(ByVal Plugin As MAINInterface.TB.Projects.PluginManager.IBase, ByVal Active As Boolean, ByVal AssemblyCodeBase As String) Handles UcEditor1.AvailablePluginLoaded
        RaiseEvent AvailablePluginLoaded(Plugin, Active, AssemblyCodeBase)
    End Sub
    Public Event ConnectionChangedInfo(ByVal ConnFrom As String, ByVal ConnTo As String, ByVal Active As Boolean)
    ''' <summary>
    ''' Reduces the connection object to the names of its selected source and target public
    ''' properties, so subscribers need no editor types.
    ''' </summary>
    Private Sub UcEditor1_ConnectionChanged(ByVal Conn As PropertyConnection, ByVal Active As Boolean) Handles UcEditor1.ConnectionChanged
        RaiseEvent ConnectionChangedInfo(Conn.PaintPluginFrom_SelectedPublicProperty, Conn.PaintPluginTo_SelectedPublicProperty, Active)
    End Sub
    Public Event PaintPropertyLoaded(ByVal PaintProp As String, ByVal Active As Boolean)
    Private Sub UcEditor1_PaintPropertyLoaded(PaintProp As clsPaintPlugin, ByVal Active As Boolean) Handles UcEditor1.PaintPropertyLoaded
        ' A Nothing plugin is passed on as a Nothing title rather than being dereferenced.
        If PaintProp Is Nothing Then
            RaiseEvent PaintPropertyLoaded(Nothing, Active)
        Else
            RaiseEvent PaintPropertyLoaded(PaintProp.Title, Active)
        End If
    End Sub
    Public Event PaintPropertySelected(ByVal PaintProp As String)
    ''' <summary>
    ''' Before showing the plugin in the property grid, makes sure every reflected public property
    ''' of its runtime type has an entry in PrivateProperties. A missing name is added with the
    ''' value "Global", and the editor's LastSelectedPluginIndex is reset to -1 whenever at least
    ''' one entry was added.
    ''' </summary>
    Private Sub UcEditor1_PropertySelected(PaintProp As clsPaintPlugin) Handles UcEditor1.PaintPropertySelected
        For Each prop As Reflection.PropertyInfo In PaintProp.GetType.GetProperties
            If PaintProp.PrivateProperties(prop.Name) Is Nothing Then
                PaintProp.PrivateProperties.Add(New clsPropertyBoxProperty(prop.Name, "Global"))
                UcEditor1.LastSelectedPluginIndex = -1
            End If
        Next
        MyPropertyGrid1.SelectedObject = PaintProp

    End Sub
    ''' <summary>
    ''' Selects the first paint plugin and gives it a random set of public properties. Each key is
    ''' added only when CInt(Rnd() * 2) equals 1. Rnd is in [0,1), so this happens for products
    ''' between about 0.5 and 1.5, roughly half the time per key.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim dic As New Dictionary(Of String, Object)
        If CInt(Rnd() * 2) = 1 Then dic.Add("OUT_IMAGE", My.Resources.Properties)
        If CInt(Rnd() * 2) = 1 Then dic.Add("IN_TRIGGER", 0)
        If CInt(Rnd() * 2) = 1 Then dic.Add("DSP_Dialogue", False)
        If CInt(Rnd() * 2) = 1 Then dic.Add("DSP_Resolution", 0)
        If CInt(Rnd() * 2) = 1 Then dic.Add("DSP_ExposureTime", 0)
        UcEditor1.SelectedPaintPluginIndex = 0
        UcEditor1.SelectedProperty.PublicProperties = dic
    End Sub
    Private Sub frmEditor_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ExitAppStart()
        _HasLoaded = False
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        _HasLoaded = True
        On Error Resume Next

        ' On Error Resume Next skips any failing line here and goes on with the next one. Setting
        ' the checkboxes fires their CheckedChanged handlers, which push these defaults into
        ' UcEditor1.
        Me.Text = "JalteRio - V" & My.Application.Info.Version.ToString
        chkShowGuiObjects.Checked = True
        chkExtendetView.Checked = False
        chkDrawPropertyNames.Checked = True
        chkDrawValues.Checked = True
        chkDrawLines.Checked = True
        ' Writes the current canvas size into the combo box, for example "Current (1100,800)", in
        ' the same parenthesised form that cmbCanvasSize_SelectedIndexChanged parses.
        cmbCanvasSize.SelectedText = "Current (" & UcEditor1.CanvasSize.Width.ToString & "," & UcEditor1.CanvasSize.Height.ToString & ")"
    End Sub
    Private Sub CheckInterfacePlugin()
        ' Runs once from Initialize at startup. If the named file exists under the application's
        ' plugins folder, it is deleted; if deletion fails, the user is asked to remove it by hand
        ' and startup continues.
        Dim fi As New IO.FileInfo(MAINInterface.TB.SystemMain.modSystem.AppPath() & "plugins\MAIN - Interface.exe")
        If fi.Exists Then
            Try
                fi.Delete()
            Catch

                MessageBox.Show("Error while deleting: " & fi.FullName & vbCrLf & vbCrLf & "please delete this file manually!")

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Buttons 2 to 6 each replace the selected property's public properties with a fixed, growing
    ''' set of keys, from one key here to five in Button6_Click.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dic As New Dictionary(Of String, Object)
        dic.Add("OUT_IMAGE", My.Resources.Properties)
        UcEditor1.SelectedProperty.PublicProperties = dic
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim dic As New Dictionary(Of String, Object)
        dic.Add("OUT_IMAGE", My.Resources.Properties)
        dic.Add("IN_TRIGGER", 0)
        UcEditor1.SelectedProperty.PublicProperties = dic
    End Sub
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dic As New Dictionary(Of String, Object)
        dic.Add("OUT_IMAGE", My.Resources.Properties)
        dic.Add("IN_TRIGGER", 0)
        dic.Add("DSP_Dialogue", False)
        UcEditor1.SelectedProperty.PublicProperties = dic
    End Sub
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dic As New Dictionary(Of String, Object)
        dic.Add("OUT_IMAGE", My.Resources.Properties)
        dic.Add("IN_TRIGGER", 0)
        dic.Add("DSP_Dialogue", False)
        dic.Add("DSP_Resolution", 0)
        UcEditor1.SelectedProperty.PublicProperties = dic
    End Sub
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dic As New Dictionary(Of String, Object)
        dic.Add("OUT_IMAGE", My.Resources.Properties)
        dic.Add("IN_TRIGGER", 0)
        dic.Add("DSP_Dialogue", False)
        dic.Add("DSP_Resolution", 0)
        dic.Add("DSPs_ExposureTime", 0)
        UcEditor1.SelectedProperty.PublicProperties = dic

    End Sub
    Private Sub btnApplyConnections_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyConnections.Click
        UcEditor1.ReconnectAllConnectionsToPlugins()
    End Sub
    Public Event OperatingPluginLoading(ByVal Plugin As MAINInterface.TB.Projects.PluginManager.IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByRef Cancel As Boolean)
    ''' <summary>
    ''' Occours when a Plugin is loaded from a open file
    ''' </summary>
    Private Sub UcEditor1_OperatingPluginLoading(ByVal Plugin As MAINInterface.TB.Projects.PluginManager.IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByRef Cancel As Boolean) Handles UcEditor1.OperatingPluginLoading
        ' Cancel is ByRef here and in the event, so a subscriber that sets it to True passes that
        ' value back to UcEditor1 through this handler.
        RaiseEvent OperatingPluginLoading(Plugin, OperatingCount, OperatingCountTotal, Cancel)
    End Sub

    Public Event OperatingPluginLoaded(ByVal Plugin As MAINInterface.TB.Projects.PluginManager.IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByVal Active As Boolean)
    ''' <summary>
    ''' Occours when a Plugin is loaded from a open file
    ''' </summary>
    Private Sub UcEditor1_PluginLoaded(ByVal Plugin As MAINInterface.TB.Projects.PluginManager.IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByVal Active As Boolean) Handles UcEditor1.OperatingPluginLoaded
        RaiseEvent OperatingPluginLoaded(Plugin, OperatingCount, OperatingCountTotal, Active)

        Try
            ' The text box is refreshed only once loading is complete. For example, 5 of 5
            ' refreshes and 3 of 5 does not. A total of zero or less also counts as complete.
            If OperatingCount >= OperatingCountTotal Or OperatingCountTotal <= 0 Then
                If Me.Visible Then
                    Me.BeginInvoke(Sub()
                                       UpdateLoadedFileTextbox()

                                   End Sub)
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub
    Private Sub chkExtendedViewMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkExtendetView.CheckedChanged
        UcEditor1.ExtendedViewMode = chkExtendetView.Checked
    End Sub


    ''' <summary>
    ''' Gets and sets the mainconnect-property
    ''' </summary>
    Public Property MainConnect() As Boolean
        Get
            Return UcEditor1.MainConnect
        End Get
        Set(ByVal value As Boolean)
            ' Sets the editor directly and does not change chkMainConnector. The "MainConnect"
            ' command and the checkbox handler go through the checkbox instead.
            UcEditor1.MainConnect = value
        End Set
    End Property
    Private Sub chkMainConnector_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkMainConnector.CheckedChanged
        UcEditor1.MainConnect = chkMainConnector.Checked
    End Sub


    Private Sub UcEditor1_SelectedPublicPropertyChanged(ByVal ClassGuid As String, ByVal ClassName As String, ByVal PropName As String, ByVal StringValue As String) Handles UcEditor1.SelectedPublicPropertyChanged
        ' A call from another thread stops in the debugger and shows a message box, then still
        ' goes on to set the controls below.
        If Me.InvokeRequired Then
            Stop
            MsgBox("Invoke bei UcEditor1_SelectedPublicPropertyChanged wurde angefordert")
        End If
        ' These four fields are read back by SetCurrentSelectedPublicValue, so they form the
        ' target of the next value the user sends.
        lblCurrentSelectedClassGuid.Text = ClassGuid
        lblCurrenSelectedClassKeyName.Text = ClassName
        lblCurrentSelectedPropertyName.Text = PropName
        txtSetCurrentSelectedPublicValue.Text = StringValue
    End Sub

    Private Sub btnSetCurrentSelectedPublicValue_Click(sender As Object, e As System.EventArgs) Handles btnSetCurrentSelectedPublicValue.Click
        SetCurrentSelectedPublicValue()
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        UcEditor1.ShowPluginInfo()
    End Sub

    Public Event AvailablePluginsLoaded()
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()
        Initialize()
        ' Makes an application-wide exit also start the shutdown loop in ExitAppStart, not only a
        ' close of this form.
        AddHandler Application.ApplicationExit, AddressOf Application_ApplicationExit

    End Sub

    Private Sub Application_ApplicationExit(sender As Object, e As EventArgs)
        ExitAppStart()
    End Sub

    ''' <summary>
    ''' Used by the close sequence: OnError logs only in Running, and BW_Exit_RunWorkerCompleted
    ''' moves Running to Closing to Closed.
    ''' </summary>
    Private Enum CloseEnum
        Undef = 0
        Starting = 1
        Running = 2
        Closing = 3
        Closed = 4
    End Enum
    Private Sub Initialize()
        ' Starting blocks logging while startup work runs; Running is set last, which enables
        ' logging and lets the exit loop start shutdown.
        _CloseState = CloseEnum.Starting
        CheckInterfacePlugin()
        ' The 350 ms one-shot scroll timer groups bursts of log lines into a single scroll to the
        ' end of rtbLog.
        TmrScrollError = New Timer
        TmrScrollError.Interval = 350
        _CloseState = CloseEnum.Running
    End Sub

    Private WithEvents BW_Exit As New BackgroundWorker
    Private _CloseState As CloseEnum
    ''' <summary>
    ''' Reset to the moment shutdown begins; the Closing state gives up after 20 seconds from this
    ''' time.
    ''' </summary>
    Private _ClosingStart As Date = Now
    Private Sub UcEditor1_AvailablePluginsLoaded() Handles UcEditor1.AvailablePluginsLoaded
        RaiseEvent AvailablePluginsLoaded()
    End Sub

    Private Delegate Sub ErrorArgDelegate(sender As Object, ex As System.Exception)
    Private Delegate Sub NoArgDelegate()

    Private WithEvents TmrScrollError As Timer
    Private Sub UcEditor1_OnError(sender As Object, ex As System.Exception) Handles UcEditor1.OnError
        ' Calls coming from a worker thread are re-sent synchronously to the log box's thread
        ' through ErrorArgDelegate, so all appending happens on the UI thread.
        If rtbLog.InvokeRequired Then
            rtbLog.Invoke(New ErrorArgDelegate(AddressOf UcEditor1_OnError), New Object() {sender, ex})
        Else
            If _CloseState <> CloseEnum.Running Then Exit Sub
            ' Monitor values arrive as exceptions whose message contains "Monitoring: " (see
            ' UcEditor1_onMonitorValue). They are shown as "Log:" lines and not passed to modLog.
            If ex.Message.Contains("Monitoring: ") = True Then
                rtbLog.AppendText("Log: " & GetTimeStamp() & " " & ex.Message & vbNewLine)


            Else
                modLog.cLog.Log(ex, 1)
                rtbLog.AppendText("Error: " & GetTimeStamp() & " " & ex.Message & vbNewLine)

            End If

            ' Keeps the log bounded: once it holds more than 60000 characters, only the last 40000
            ' are kept. For example, 60001 characters are cut down to characters 20001 through
            ' 60000.
            If rtbLog.TextLength > 60000 Then rtbLog.Text = rtbLog.Text.Substring(rtbLog.TextLength - 40000)


            ' The scroll is skipped while the form is hidden or shorter than 100 pixels. A timer
            ' that is already running is not restarted, so several messages lead to one scroll.
            If TmrScrollError.Enabled = False And Me.Visible = True And Me.Height > 100 Then
                TmrScrollError.Start()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends the last four digits of the current tick count to the long time string as a
    ''' sub-second marker. For example, ticks ending in ...123456789 give "&lt;time&gt;.6789"; the
    ''' 16-digit padding ensures there are at least four digits to cut.
    ''' </summary>
    Private Function GetTimeStamp() As String
        Dim ticks As String = Now.Ticks.ToString("0000000000000000")
        Return Now.ToLongTimeString & "." & ticks.Substring(ticks.Length - 4)
    End Function

    Private Sub MyPropertyGrid1_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles MyPropertyGrid1.KeyPress

    End Sub

    Private Sub MyPropertyGrid1_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyPropertyGrid1.KeyUp

    End Sub

    Private Sub MyPropertyGrid1_PropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles MyPropertyGrid1.PropertyValueChanged
        If e.ChangedItem.Label = "Title" Then
            If e.ChangedItem.PropertyDescriptor.ComponentType Is GetType(clsPaintPlugin) Then
            End If
        End If

    End Sub

    Private Sub MyPropertyGrid1_TextChanged(sender As Object, e As EventArgs) Handles MyPropertyGrid1.TextChanged

    End Sub

    Private Delegate Sub ReceivingDelegate(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)

    ''' <summary>
    ''' "IsReady" is answered before any thread check, so a caller on another thread gets _IsReady
    ''' at once without waiting for the UI thread.
    ''' </summary>
    Private Sub UcEditor1_ReceivingMessage(ByVal sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) Handles UcEditor1.ReceivingMessage
        Select Case Command
            Case "IsReady"
                Result = _IsReady
                Exit Sub
        End Select
        If Me.InvokeRequired Then
            Dim i As New ReceivingDelegate(AddressOf UcEditor1_ReceivingMessage)
            Dim Args As Object() = New Object() {sender, Command, Param1, Param2, Result}
            Me.Invoke(i, Args)
            ' The answer comes back in the argument array.
            Result = Args(4)
        Else
            Select Case Command
                Case "#Error"
                    ' "#Error" shows Param1 as text in the shared message box; a Nothing Param1
                    ' shows nothing.
                    If fMessageBox Is Nothing Then fMessageBox = New frmMessageBox
                    If Param1 IsNot Nothing Then
                        Dim message = Param1.ToString
                        fMessageBox.ShowMessage(message)
                    End If
                Case "Main"
                    ' "Main" uses Param1 as a sub-command. "Exit" starts the shutdown loop,
                    ' "EditorSize" returns the editor's size, and "Error" shows Param2.
                    If Param1 = "Exit" Then ExitAppStart()
                    If Param1 = "EditorSize" Then
                        Result = New Size(UcEditor1.Width, UcEditor1.Height)
                    End If
                    If Param1 = "Error" Then
                        ' For an exception, both its message and the message of its inner
                        ' exception (if any) are shown, one per line; any other Param2 is passed
                        ' to the message box as it is.
                        If TypeOf Param2 Is Exception Then
                            Dim ex As Exception = Param2

                            Dim text As New System.Text.StringBuilder
                            text.AppendLine(ex.Message)
                            If ex.InnerException IsNot Nothing Then
                                text.AppendLine(ex.InnerException.Message)
                            End If

                            If fMessageBox Is Nothing Then fMessageBox = New frmMessageBox
                            fMessageBox.ShowMessage(text.ToString)
                        Else

                            If fMessageBox Is Nothing Then fMessageBox = New frmMessageBox
                            fMessageBox.ShowMessage(Param2)


                        End If
                    End If

                Case "MainConnect"
                    ' Callers asking "IsReady" get False from this point until IsReadyMethode
                    ' finishes on its own thread 2.5 seconds later. Setting the checkbox forwards
                    ' Param1 to UcEditor1.MainConnect through chkMainConnector_CheckedChanged.
                    _IsReady = False
                    chkMainConnector.Checked = Param1
                    Dim t As New Threading.ThreadStart(AddressOf IsReadyMethode)

                    Dim th As New Threading.Thread(t)
                    th.Priority = Threading.ThreadPriority.BelowNormal
                    th.Name = "frmEditor:IsReady"
                    th.Start()
                Case "FileSave"
                    Dim fi As IO.FileInfo = Nothing
                    Dim SavePluginPropertyValues As Boolean = True
                    Dim MainConnect As Boolean = chkMainConnector.Checked

                    ' Param2 selects the save mode. A Boolean sets MainConnect to that value and
                    ' skips property values. 1 means connect and save values, 2 means connect
                    ' without values, and any other number keeps the defaults: values saved and
                    ' connection taken from the checkbox.
                    If TypeOf Param2 Is Boolean Then
                        MainConnect = Param2
                        SavePluginPropertyValues = False
                    ElseIf CInt(Param2) = 1 Then
                        MainConnect = True
                        SavePluginPropertyValues = True
                    ElseIf CInt(Param2) = 2 Then
                        MainConnect = True
                        SavePluginPropertyValues = False
                    End If
                    ' The editor is paused while the settings are written and resumed afterwards.
                    ' When Param1 is not a FileInfo, the user picks the file; cancelling the
                    ' dialog saves nothing.
                    UcEditor1.Pause = True
                    If TypeOf Param1 Is IO.FileInfo Then
                        fi = Param1
                        UcEditor1.SaveSettingToFile(fi, SavePluginPropertyValues)
                    Else

                        If UcEditor1.SaveFileDialog1.ShowDialog = DialogResult.OK Then
                            fi = New IO.FileInfo(UcEditor1.SaveFileDialog1.FileName)
                            UcEditor1.SaveSettingToFile(fi, SavePluginPropertyValues)
                        End If
                    End If
                    UcEditor1.Pause = False
                Case "FileLoad"
                    Dim fi As IO.FileInfo = Param1
                    Dim LoadPluginPropertyValues As Boolean = True
                    Dim MainConnect As Boolean = chkMainConnector.Checked

                    ' Param2 selects the load mode. A Boolean sets MainConnect to that value and
                    ' loads property values. 1 connects without loading values, and any other
                    ' number keeps the defaults: values loaded and connection taken from the
                    ' checkbox.
                    If TypeOf Param2 Is Boolean Then
                        MainConnect = Param2
                        LoadPluginPropertyValues = True
                    ElseIf CInt(Param2) = 1 Then
                        MainConnect = True
                        LoadPluginPropertyValues = False
                    End If
                    Dim sw As New Stopwatch
                    sw.Start()
                    UcEditor1.LoadSettingFromFile(fi, LoadPluginPropertyValues, True)
                    sw.Stop()
                    Debug.WriteLine("Loading time (1): " & sw.ElapsedMilliseconds)

                    sw.Restart()
                    ' The connector is only ever switched on here, never off. Checking it reaches
                    ' UcEditor1.MainConnect through the checkbox handler. Both phases are timed to
                    ' the debug output.
                    If MainConnect Then chkMainConnector.Checked = True
                    sw.Stop()
                    Debug.WriteLine("Loading time (2): " & sw.ElapsedMilliseconds)

                Case "GetAllSettings"
                    Dim alls As New List(Of IO.FileInfo)
                    ' The plain and extended queries differ only in the flag passed to
                    ' GetAllSettings: False here, True for "GetAllSettingsExtended".
                    alls = UcEditor1.GetAllSettings(False)
                    Result = alls
                Case "GetAllSettingsExtended"
                    Dim alls As New List(Of IO.FileInfo)
                    alls = UcEditor1.GetAllSettings(True)
                    Result = alls
                Case "GetAllPlugins"
                    Dim alls As List(Of clsPiaPlugins.PluginInfoStructure) = UcEditor1.GetAllPlugins
                    Result = alls

                Case "Find"
                    Dim paintph As clsPaintPlugin = Nothing
                    ' The search kind in Param1 is compared in lower case. "connection" finds
                    ' nothing and leaves Result unchanged, and an unknown kind searches by plugin
                    ' title.
                    Select Case Param1.ToString.ToLower
                        Case "classname"
                            paintph = UcEditor1.GetPaintPlugin(ucEditor.FindFlag.ClassName, Param2)
                        Case "title"
                            paintph = UcEditor1.GetPaintPlugin(ucEditor.FindFlag.PluginTitle, Param2)
                        Case "guid"
                            paintph = UcEditor1.GetPaintPlugin(ucEditor.FindFlag.Guid, Param2)
                        Case "connection"

                        Case Else
                            paintph = UcEditor1.GetPaintPlugin(ucEditor.FindFlag.PluginTitle, Param2)
                    End Select
                    ' Returns the plugin object held by the paint plugin, not the paint plugin
                    ' itself. No match leaves Result as the caller passed it.
                    If paintph IsNot Nothing Then
                        Result = paintph.Plugin
                    End If

                Case "PluginManagerVisible"
                    ' "0" hides the window and "1" shows it; any other value does nothing.
                    If Param1.ToString = "0" Then Hide()

                    If Param1.ToString = "1" Then Show()

            End Select
        End If
    End Sub
    Private _IsReady As Boolean = False
    ''' <summary>
    ''' Runs on its own thread, started by the "MainConnect" command, and marks the editor ready
    ''' after a fixed 2500 ms wait.
    ''' </summary>
    Private Sub IsReadyMethode()
        Threading.Thread.Sleep(2500)
        _IsReady = True
    End Sub

    Private Sub chkShowGuiObjects_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkShowGuiObjects.CheckedChanged
        UcEditor1.ShowGuiObjects = chkShowGuiObjects.Checked
    End Sub

    Private Sub txtSetCurrentSelectedPublicValue_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSetCurrentSelectedPublicValue.KeyDown
        If e.KeyCode = Keys.Enter Then
            SetCurrentSelectedPublicValue()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Sends the text box value to the property named by the three labels and turns the button
    ''' lime. TimerSetBlink turns it back on its first tick.
    ''' </summary>
    Private Sub SetCurrentSelectedPublicValue()
        btnSetCurrentSelectedPublicValue.BackColor = Color.Lime
        UcEditor1.SetPropertyValue(lblCurrentSelectedClassGuid.Text, lblCurrenSelectedClassKeyName.Text, lblCurrentSelectedPropertyName.Text, txtSetCurrentSelectedPublicValue.Text)
        TimerSetBlink.Enabled = True
    End Sub

    Private Sub TimerSetBlink_Tick(sender As Object, e As EventArgs) Handles TimerSetBlink.Tick
        TimerSetBlink.Enabled = False
        btnSetCurrentSelectedPublicValue.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub UcEditor1_SelectedConnectionChanged(LastSelectedConnectionIndex As Integer) Handles UcEditor1.SelectedConnectionChanged
        ' The index is zero-padded to three digits, for example 7 becomes "007".
        lblSelectedConnectionIndex.Text = "Selected connection Index: " & LastSelectedConnectionIndex.ToString("000")
    End Sub

    Private Sub chkShowConnections_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkShowConnections.CheckedChanged
        UcEditor1.ShowConnections = chkShowConnections.Checked
    End Sub

    Private Sub chkRefreshView_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkRefreshView.CheckedChanged
        UcEditor1.AutoRefreshView = chkRefreshView.Checked
    End Sub

    Private Sub chkDrawValues_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkDrawValues.CheckedChanged
        UcEditor1.DrawValues = chkDrawValues.Checked
    End Sub

    Private Sub chkDrawPropertyNames_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkDrawPropertyNames.CheckedChanged
        UcEditor1.DrawPropertyNames = chkDrawPropertyNames.Checked
    End Sub

    Private Sub chkDrawLines_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkDrawLines.CheckedChanged
        UcEditor1.DrawLines = chkDrawLines.Checked
    End Sub

    ''' <summary>
    ''' Starts the shutdown loop unless it is already running, so several exit requests (form
    ''' closing, application exit, the "Exit" command) start only one loop.
    ''' </summary>
    Private Sub ExitAppStart()

        If BW_Exit.IsBusy Then
        Else
            BW_Exit.RunWorkerAsync()

        End If
    End Sub

    Private Sub BW_Exit_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BW_Exit.DoWork
        ' Each round of the shutdown loop waits two seconds before the completion handler checks
        ' the close state.
        System.Threading.Thread.Sleep(2000)
    End Sub

    ''' <summary>
    ''' Acts as a state machine that runs again every two seconds. Running disconnects and disposes
    ''' the editor and moves on to Closed. Closed exits the application and kills the process.
    ''' Closing gives up to Closed after 20 seconds. Starting and Undef wait for the next round.
    ''' </summary>
    Private Sub BW_Exit_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BW_Exit.RunWorkerCompleted
        Select Case _CloseState
            Case CloseEnum.Undef
            Case CloseEnum.Closing
                If Now.Subtract(_ClosingStart).TotalSeconds > 20 Then _CloseState = CloseEnum.Closed
            Case CloseEnum.Closed
                System.Windows.Forms.Application.Exit()

                Try
                    Dim pp = System.Diagnostics.Process.GetCurrentProcess()
                    ' Killing the current process ends it even if other threads or windows would
                    ' keep it alive after Application.Exit.
                    pp.Kill()
                Catch ex As Exception

                End Try
                ' This is the only branch that does not start another round of the loop.
                Exit Sub
            Case CloseEnum.Running
                ' In this Case the state is Running, so the check passes and shutdown begins.
                If _CloseState = CloseEnum.Closing = False And _CloseState = CloseEnum.Closed = False Then
                    _CloseState = CloseEnum.Closing
                    _ClosingStart = Now

                    Try
                        UcEditor1.MainConnect = False
                        UcEditor1.Dispose()
                        ' Reached only if disconnecting and disposing did not throw; otherwise the
                        ' state stays Closing until the 20-second limit moves it to Closed.
                        _CloseState = CloseEnum.Closed
                    Catch ex As Exception
                    End Try
                End If
            Case CloseEnum.Starting
        End Select


        BW_Exit.RunWorkerAsync()
    End Sub

    Private Sub btnCopyError_Click(sender As Object, e As System.EventArgs) Handles btnCopyError.Click
        Try
            Clipboard.Clear()
            Clipboard.SetText(rtbLog.Text)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnDiscronnectConsRuns_Click(sender As Object, e As System.EventArgs) Handles btnDiscronnectConsRuns.Click
        ' The button is disabled and DoEvents lets that repaint before the blocking call, so the
        ' user sees the operation running.
        btnDiscronnectConsRuns.Enabled = False
        Application.DoEvents()

        UcEditor1.DisconnectAndOverwriteAllConnectionsAndRuns()
        btnDiscronnectConsRuns.Enabled = True

    End Sub

    Private Sub chkShowImages_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkShowImages.CheckedChanged
        UcEditor1.ShowImages = chkShowImages.Checked
    End Sub

    Private Sub cmbCanvasSize_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles cmbCanvasSize.KeyUp
        If e.KeyCode = Keys.Enter Then
            ' Text typed without parentheses is wrapped before parsing, for example "800,600"
            ' becomes "(800,600)".
            If cmbCanvasSize.Text.Contains("(") = False Then
                cmbCanvasSize.Text = "(" & cmbCanvasSize.Text & ")"
            End If
            e.Handled = True
            cmbCanvasSize_SelectedIndexChanged(Nothing, Nothing)
        End If
    End Sub

    Private Sub cmbCanvasSize_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbCanvasSize.SelectedIndexChanged
        Dim Value As String = cmbCanvasSize.Text
        ' Expects "width,height" inside the parentheses. "Normal canvas (1100,800)" gives 1100 x
        ' 800; text that is not two numbers keeps the current size.
        Value = MAINInterface.TB.String.modString.ExtractStringFromString(Value, 0, "(", ")")
        Dim arr = Value.Split(",")
        Try
            ' Input that does not split into two integers throws here and is ignored, so the
            ' earlier canvas size stays.
            UcEditor1.CanvasSize = New Size(CInt(arr(0)), CInt(arr(1)))
        Catch ex As Exception
        End Try
        UcEditor1.RefreshUserControl()
        ' Rewrites the box with the size actually in use, which also replaces any input that could
        ' not be used.
        cmbCanvasSize.Text = "Current (" & UcEditor1.CanvasSize.Width.ToString & "," & UcEditor1.CanvasSize.Height.ToString & ")"
    End Sub


    Private Sub btnPathExplorer_Click(sender As Object, e As System.EventArgs) Handles btnPathExplorer.Click
        Try
            ' With no loaded file this throws and the text box keeps its current path.
            txtPath.Text = LastLoadedFile.FullName
        Catch ex As Exception

        End Try
        Try
            ' Opens Explorer with the file selected. Quotes are stripped from the path and the
            ' path is wrapped in a single pair, so a path that was already quoted is not
            ' double-quoted.
            System.Diagnostics.Process.Start("explorer.exe", "/e, /select,""" & txtPath.Text.Replace("""", "") & """")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmEditor_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        If Not Me.WindowState = FormWindowState.Minimized Then
            Try
                If Me.Visible Then
                    Me.BeginInvoke(Sub()
                                       UpdateLoadedFileTextbox()
                                   End Sub)
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Lays out the value panel along the bottom of the split container and the property grid above
    ''' it. Controls on the right are aligned to the panel's right edge, and the value text box
    ''' fills the space left of the Set button.
    ''' </summary>
    Private Sub frmEditor_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        gpSetCurrentSelectedValue.Top = SplitContainer1.Panel1.Height - gpSetCurrentSelectedValue.Height
        gpSetCurrentSelectedValue.Width = SplitContainer1.Panel2.Width

        MyPropertyGrid1.Height = SplitContainer1.Panel2.Height - gpSetCurrentSelectedValue.Height
        MyPropertyGrid1.Width = gpSetCurrentSelectedValue.Width

        lblSelectedConnectionIndex.Left = gpSetCurrentSelectedValue.Width - lblSelectedConnectionIndex.Width
        chkShowConnections.Left = gpSetCurrentSelectedValue.Width - chkShowConnections.Width
        btnSetCurrentSelectedPublicValue.Left = gpSetCurrentSelectedValue.Width - btnSetCurrentSelectedPublicValue.Width
        txtSetCurrentSelectedPublicValue.Width = gpSetCurrentSelectedValue.Width - btnSetCurrentSelectedPublicValue.Width - txtSetCurrentSelectedPublicValue.Left

    End Sub

    Private Sub frmEditor_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible = True Then
            ' Each time the form becomes visible, a background thread checks its position two
            ' seconds later.
            Dim th As New Threading.Thread(AddressOf CheckPosThread)
            th.IsBackground = True
            th.Start()

        End If

        Try
            If Me.Visible Then
                Me.BeginInvoke(Sub()
                                   UpdateLoadedFileTextbox()
                               End Sub)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CheckPosThread()
        Threading.Thread.Sleep(2000)
        Me.BeginInvoke(Sub()
                           Try
                               ' A form whose top or left edge is negative or beyond the primary
                               ' screen's bounds is moved to 100 pixels on that axis, so it cannot
                               ' stay off screen.
                               If Me.Top < 0 Or Me.Top > My.Computer.Screen.Bounds.Bottom Then
                                   Me.Top = 100
                               End If
                               If Me.Left < 0 Or Me.Left > My.Computer.Screen.Bounds.Right Then
                                   Me.Left = 100

                               End If
                           Catch ex As Exception

                           End Try

                       End Sub)
    End Sub

    Private Sub chkMouseScroll_CheckedChanged(sender As Object, e As EventArgs) Handles chkMouseScroll.CheckedChanged
        UcEditor1.UseMouseScroll = chkMouseScroll.Checked
    End Sub

    Private Sub chkForwardProperties_CheckedChanged(sender As Object, e As EventArgs) Handles chkForwardProperties.CheckedChanged
        UcEditor1.UseForwardProperty = chkForwardProperties.Checked

    End Sub

    Private Sub UcEditor1_onMonitorValue(sender As Object, FromGuid As String, FromProperty As String, FromShowTitle As String, FromTitle As String, ToGuid As String, ToProperty As String, ToShowTitle As String, ToTitle As String, Value As Object) Handles UcEditor1.onMonitorValue
        ' Packs the monitored transfer into an exception message with the "Monitoring: " prefix,
        ' so UcEditor1_OnError logs it as a "Log:" line. For example, A.X sent to B.Y with value 5
        ' gives "Monitoring: A.X > B.Y = 5".
        UcEditor1_OnError(sender, New Exception(String.Format("Monitoring: {0}.{1} > {2}.{3} = {4}", FromTitle, FromProperty, ToTitle, ToProperty, Value)))
    End Sub

    Private Sub chkMonitorProperties_CheckedChanged(sender As Object, e As EventArgs) Handles chkMonitorProperties.CheckedChanged
        UcEditor1.UseMonitorProperty = chkMonitorProperties.Checked

    End Sub

    Private Sub TmrScrollError_Tick(sender As Object, e As EventArgs) Handles TmrScrollError.Tick
        ' A one-shot timer: it stops itself and moves the caret to the end so the newest log line
        ' is visible.
        TmrScrollError.Stop()
        rtbLog.SelectionStart = rtbLog.TextLength
        rtbLog.ScrollToCaret()
    End Sub

    Private Sub btnClearError_Click(sender As Object, e As EventArgs) Handles btnClearError.Click
        rtbLog.Text = ""
    End Sub
End Class
