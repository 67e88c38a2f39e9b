' Hosts an editable list of command rows that send text to a device and react to what the device
' sends back, and saves and loads that list as XML. Incoming device data goes to every row's
' Parse. A row's Parsed event runs each row whose If selection equals that row's title, and a
' row's SendRequest becomes a SendToDevice event. Handlers are removed before and re-added after
' each list change so no row is subscribed twice. On dispose or dispatcher shutdown the list is
' saved to settings\lastscript.xml under DocumentPath.
Imports System.ComponentModel
Imports System.IO
Imports System.Security
Imports AlteTro.TB.Web.WPF.modWeb
Imports AlteTro.TB.ComPortThread
Imports AlteTro.TB.String.modString
Imports AlteTro.TB.IOModule.modFile
Imports AlteTro.TB.Math.modMath
Imports AlteTro.TB.FileSystem
Imports AlteTro.TB.SystemMain
Imports System.Windows.Media
Imports System.Text
Imports System.Threading
Imports System.Windows.Threading

Partial Public Class PageScripter
    Inherits Page
    Implements ITerminalDsp
    Implements IDisposable

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser
    ''' <summary>
    ''' Both file dialogs are created on first use and then reused, so their filter and directory
    ''' settings are set only once.
    ''' </summary>
    Private OpenDialog As Windows.Forms.OpenFileDialog
    Private SaveDialog As Windows.Forms.SaveFileDialog
    Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo
    Property Encoding As Encoding Implements ITerminalDsp.Encoding
    ''' <summary>
    ''' One shared list of the title choices for the If combo boxes. It starts with a single-space
    ''' entry, then holds every row's title in list order, and it is given by reference to all rows.
    ''' </summary>
    Private Ifs As List(Of String)

#Region "New core function"
    Private _AutoLoaded As Boolean
    Property PluginIndex As Integer Implements ITerminalDsp.PluginIndex
    ''' <summary>
    ''' Raised at the end of LoadSetting with the file it was given, which is Nothing when the list
    ''' was cleared through btnNew.
    ''' </summary>
    Event SettingsLoaded(sender As Object, fi As FileInfo)
    Property AllowSaveSettingsOnDispose As Boolean = True
    Private disposedValue As Boolean

#End Region

#Region "Layout"
    ''' <summary>
    ''' Defaults to False. SelectionChanged keeps it equal to whether anything is selected, and it
    ''' gates the remove and move buttons.
    ''' </summary>
    Public Shared ReadOnly AnyItemIsSelectedProperty As DependencyProperty = _
      DependencyProperty.Register("AnyItemIsSelected", GetType(Boolean), GetType(PageScripter), New FrameworkPropertyMetadata(New Boolean()))
    Property AnyItemIsSelected As Boolean
        Get
            Return Me.GetValue(AnyItemIsSelectedProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(AnyItemIsSelectedProperty, value)
        End Set
    End Property

    ReadOnly Property Icon As ImageSource Implements ITerminalDsp.Icon
        Get
            ' Builds a new BitmapImage on each read rather than caching one.
            Return New BitmapImage(GetNavigationUri("/Images/Script.png"))
        End Get
    End Property
    Sub Clear() Implements ITerminalDsp.Clear
        ' Resets only the test and received-value fields of each row. Commands, titles and If
        ' choices are kept.
        For Each itm In Scripts
            itm.txtLastTest.Text = ""
            itm.ReceiveValueHex = ""
            itm.ReceiveValue = ""
        Next
    End Sub

    ReadOnly Property PublicToolbar As TabItem Implements ITerminalDsp.PublicToolbar
        Get
            'No public toolbar
            Return Nothing
        End Get
    End Property

    ReadOnly Property Grid As Grid Implements ITerminalDsp.Grid
        Get
            Return GridMain
        End Get
    End Property

    ReadOnly Property PluginTitle As String Implements ITerminalDsp.PluginTitle
        Get
            Return "Scripter"
        End Get
    End Property
#End Region

#Region "Data accessors"
    Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        ' Every row sees every queued item in arrival order, each as both its Text and its Value.
        Dim itms = datas.GetAllItems(InOutEnum.Unknown, False)
        Dim Data As String
        For Cnt = 0 To itms.Count - 1
            Data = itms(Cnt).Text
            For Each uc In Scripts
                uc.Parse(Data, itms(Cnt).Value)
            Next
        Next
    End Sub
    Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
    End Sub
    ''' <summary>
    ''' Must run before the row list changes and be paired with AddHandlers after it. Without it,
    ''' calling AddHandlers again would attach a second handler to rows already present, and each
    ''' event would fire twice.
    ''' </summary>
    Private Sub RemoveHandlers()
        For Each itm In Scripts
            RemoveHandler itm.SendRequest, AddressOf uc_SendRequest
            RemoveHandler itm.Selected, AddressOf uc_Selected
            RemoveHandler itm.Parsed, AddressOf uc_Parsed
        Next
    End Sub
    Private Sub AddHandlers()
        For Each itm In Scripts
            AddHandler itm.SendRequest, AddressOf uc_SendRequest
            AddHandler itm.Selected, AddressOf uc_Selected
            AddHandler itm.Parsed, AddressOf uc_Parsed
        Next
    End Sub


    Private Delegate Sub ParserHelperDelegate(sender As ucCommandRow, value As String, OriginalData() As Byte)
    ''' <summary>
    ''' Chains rows. When the sender finishes parsing, every row whose If combo shows the sender's
    ''' title runs ExecuteIf. A row can therefore trigger several rows, including itself if it
    ''' selected its own title.
    ''' </summary>
    Private Sub uc_Parsed(sender As ucCommandRow, value As String, OriginalData() As Byte)
        ' Parse runs from OnDataReceivedFromDevice, which may be off the UI thread. Reaching the
        ' combo boxes needs the dispatcher, so the call re-enters itself there synchronously.
        If Dispatcher.CheckAccess = False Then
            'Must be marshalled on UI-thread
            Dispatcher.Invoke(New ParserHelperDelegate(AddressOf uc_Parsed), sender, value, OriginalData)
            Exit Sub
        End If
        For Each itm In Scripts
            If Not itm.cmbIfs.SelectedItem Is Nothing AndAlso itm.cmbIfs.SelectedItem.ToString.Length > 0 Then
                If itm.cmbIfs.SelectedItem.ToString = sender.Title Then
                    itm.ExecuteIf()
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Lets a row that gets focus select itself in the ListBox. The SelectionChanged handler then
    ''' clears IsSelected on the other rows.
    ''' </summary>
    Private Sub uc_Selected(sender As ucCommandRow)
        For Each itm In Scripts
            If ReferenceEquals(sender, itm) Then
                ListScripts.SelectedItem = itm
            End If
        Next
    End Sub
    Private Sub uc_SendRequest(sender As ucCommandRow, Command As String)
        Dim qi As New clsQueueItem
        ' The command becomes one queue item encoded with this page's Encoding property and goes
        ' out as a one-item batch.
        qi.FromString(Command, Encoding)
        Dim qis As New clsQueueItems
        qis.Add(qi)
        RaiseEvent SendToDevice(Me, qis)
    End Sub

#End Region

#Region "Constructors/Dispose"
    Private Sub PageScripter_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub
    ''' <summary>
    ''' Hooked in the constructor, so closing the application still disposes the page and therefore
    ''' saves lastscript.xml. The flag check prevents a second save if Dispose was already called.
    ''' </summary>
    Private Sub Me_HasShutDownStarted(sender As Object, e As EventArgs)
        If Not disposedValue Then
            Me.Dispose()
        End If
    End Sub
    Sub New()
        InitializeComponent()
        ' Starts with exactly one blank row. With nothing selected it is inserted at position 0
        ' with Index 1 and title "1".
        ListScripts.Items.Clear()
        AddEmptyItem()
        AddHandler Dispatcher.ShutdownStarted, AddressOf Me_HasShutDownStarted
    End Sub

    ''' <summary>
    ''' Waits briefly and then loads lastscript.xml. LoadSetting re-marshals itself to the UI
    ''' thread, so this can run on a worker thread.
    ''' </summary>
    Private Sub LoadLastAsync()
        Thread.Sleep(100)
        Dim fi As New FileInfo(DocumentPath() & "settings\lastscript.xml")
        LoadSetting(fi)
    End Sub


    ''' <summary>
    ''' Rebuilds the shared choice list and then refreshes each row's combo box. LoadIfWhenAvailable
    ''' is called once the full title list exists, so a row can pick up a stored If that names a row
    ''' later in the list.
    ''' </summary>
    Private Sub RefreshIfs()
        If Ifs Is Nothing Then Ifs = New List(Of String)
        Ifs.Clear()
        Ifs.Add(" ")
        For Each itm In Scripts
            Ifs.Add(itm.Title)
        Next
        For Each itm In Scripts
            itm.Ifs = Ifs
            itm.cmbIfs.Items.Refresh()
            itm.LoadIfWhenAvailable()
        Next
    End Sub
#End Region

#Region "Toolbar"
    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs)
        AddEmptyItem()
    End Sub

    Private Sub btnClone_Click(sender As Object, e As RoutedEventArgs)
        ' The title, receive start and end, and send command are copied from whichever row is
        ' selected before and after the AddEmptyItem call. The timer, received value and If choice
        ' are not copied.
        Dim uc1 As ucCommandRow = ListScripts.SelectedItem
        AddEmptyItem()
        Dim uc2 As ucCommandRow = ListScripts.SelectedItem
        uc2.Title = uc1.Title
        uc2.ReceiveCommandStart = uc1.ReceiveCommandStart
        uc2.ReceiveCommandEnd = uc1.ReceiveCommandEnd
        uc2.SendCommand = uc1.SendCommand
    End Sub
    Function AddEmptyItem() As ucCommandRow
        ' Passing the current selection index restores that selection once the new row is
        ' inserted.
        Dim currentIndex As Integer = ListScripts.SelectedIndex
        Return AddEmptyItem(currentIndex)
    End Function
    ''' <summary>
    ''' The new row gets Index = row count + 1 and that number as its title, and it is inserted just
    ''' after the current selection. Example: with 3 rows and index 1 selected, it gets Index 4 and
    ''' title "4", lands at position 2, and the selection goes back to index 1.
    ''' </summary>
    Function AddEmptyItem(CurrentIndex As Integer) As ucCommandRow
        RemoveHandlers()
        Dim uc As New ucCommandRow
        uc.Index = ListScripts.Items.Count + 1
        uc.Title = uc.Index.ToString
        ListScripts.Items.Insert(ListScripts.SelectedIndex + 1, uc)
        AddHandlers()
        Try
            ' Any failure to restore the selection is swallowed. The new row is still marked as
            ' selected below.
            ListScripts.SelectedIndex = CurrentIndex
            ListScripts.ScrollIntoView(ListScripts.SelectedItem)
        Catch ex As Exception
        End Try
        RefreshIfs()
        uc.IsSelected = True
        Return uc
    End Function

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs)
        RemoveSelectedItem()
    End Sub
    Private Sub RemoveSelectedItem()
        ' Handlers are removed from every row before the removal. The removed row is not in the
        ' list when AddHandlers runs, so it stays unsubscribed.
        If AnyItemIsSelected = False Then Exit Sub
        Dim currentIndex As Integer = ListScripts.SelectedIndex
        RemoveHandlers()
        Dim Selected As ucCommandRow = ListScripts.SelectedItem
        ListScripts.Items.Remove(Selected)
        RefreshIfs()
        AddHandlers()
        Try
            ' Keeps the same position selected, which is now the row that followed the removed
            ' one.
            ListScripts.SelectedIndex = currentIndex
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnMoveUp_Click(sender As Object, e As RoutedEventArgs)
        If AnyItemIsSelected = False Then Exit Sub
        Dim itm As ucCommandRow = ListScripts.SelectedItem
        Dim index As Integer = ListScripts.SelectedIndex
        ListScripts.Items.Remove(itm)
        ' Clamped at 0, so moving the first row up leaves it first.
        ListScripts.Items.Insert(Math.Max(0, index - 1), itm)
        ListScripts.SelectedItem = itm
    End Sub

    Private Sub btnMoveDown_Click(sender As Object, e As RoutedEventArgs)
        If AnyItemIsSelected = False Then Exit Sub
        Dim itm As ucCommandRow = ListScripts.SelectedItem
        Dim index As Integer = ListScripts.SelectedIndex
        ListScripts.Items.Remove(itm)
        ' Count is read after the removal. Example: the last of 3 rows (index 2) leaves Count at 2
        ' and is inserted at 2, so it stays last.
        ListScripts.Items.Insert(Math.Min(ListScripts.Items.Count, index + 1), itm)
        ListScripts.SelectedItem = itm
    End Sub


    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs)
        If OpenDialog Is Nothing Then
            OpenDialog = New Windows.Forms.OpenFileDialog
            OpenDialog.RestoreDirectory = True
            OpenDialog.Filter = "xml|*.xml"
            OpenDialog.FilterIndex = 1
        End If
        If OpenDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim fi As New FileInfo(OpenDialog.FileName)
            LoadSetting(fi)
        End If
    End Sub

    Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs)
        If MessageBox.Show("Really delete all items in this row?", "Delete scripter list", MessageBoxButton.YesNo) = MessageBoxResult.No Then Exit Sub
        ' With Nothing as the file, LoadSetting only clears the list, so the page is left with no
        ' rows at all.
        LoadSetting(Nothing)
    End Sub

    Private Delegate Sub FileDelegate(fi As FileInfo)
    Sub LoadSetting(fi As FileInfo) Implements ITerminalDsp.LoadSetting
        If Me.Dispatcher.CheckAccess = False Then
            'Must be marshalled on UI-thread
            Me.Dispatcher.Invoke(New FileDelegate(AddressOf LoadSetting), fi)
            Exit Sub
        End If
        ' Old rows are unsubscribed before the list is cleared, so they cannot raise events into
        ' this page afterwards.
        RemoveHandlers()
        Dim Xml As New clsXmlBuilder
        Dim waarde As String = ""
        Dim arrayIndex As Integer = 0
        ListScripts.Items.Clear()
        Xml.TimeForModificationSeconds = 30
        Xml.SaveModifyFlagAfterReadSingleValue = False

        ' Entries are read as ITEM_000, ITEM_001 and so on, up to ITEM_199, so at most 200 rows
        ' are loaded. Reading stops at the first entry whose Index is missing or empty, such as
        ' the closing entry SaveSetting writes. A row created on that final pass is not added.
        If Not fi Is Nothing AndAlso fi.Exists Then
            Do
                Dim uc As New ucCommandRow
                If arrayIndex > 199 Then Exit Do
                If Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "Index", waarde, "") = True AndAlso waarde <> "" Then
                    uc.Index = myVal(waarde)

                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "Title", waarde)
                    uc.Title = TB_Decode(waarde, 2)

                    ' A missing flag defaults to "0", so the timer stays off. Only the exact value
                    ' "1" turns it on.
                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "ExeTimerActive", waarde, "0")
                    If waarde = "1" Then
                        uc.IsTimerActive = True
                    Else
                        uc.IsTimerActive = False
                    End If

                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "ExeTimerInterval", waarde)
                    uc.TimerInterval = myVal(waarde)


                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "SendCommand", waarde)
                    uc.SendCommand = TB_Decode(waarde, 2)

                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "ReceiveCommandStart", waarde)

                    uc.ReceiveCommandStart = TB_Decode(waarde, 2)

                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "ReceiveCommandEnd", waarde)

                    uc.ReceiveCommandEnd = TB_Decode(waarde, 2)

                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "ReceiveValue", waarde)

                    uc.ReceiveValue = TB_Decode(waarde, 2)

                    Xml.ReadSingleValue(fi.FullName, "Scripter", "ITEM_" & arrayIndex.ToString("000"), "If", waarde)
                    ' The stored If choice is handed to the row before the title list is rebuilt.
                    ' RefreshIfs below applies it once all rows exist.
                    uc.LoadIfWhenAvailable(TB_Decode(waarde, 2))
                    arrayIndex += 1
                Else
                    Exit Do
                End If
                ListScripts.Items.Add(uc)
            Loop
        End If
        RefreshIfs()
        AddHandlers()
        RaiseEvent SettingsLoaded(Me, fi)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        If SaveDialog Is Nothing Then
            SaveDialog = New Windows.Forms.SaveFileDialog
            SaveDialog.RestoreDirectory = True
            SaveDialog.Filter = "xml|*.xml"
            SaveDialog.FilterIndex = 1
        End If
        If SaveDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim fi As New FileInfo(SaveDialog.FileName)
            SaveSetting(fi)
        End If
    End Sub

    ''' <summary>
    ''' Writes rows in current list order as ITEM_000 onward. The position key comes from the
    ''' counter, not from each row's Index, so renumbered or moved rows load back in list order.
    ''' </summary>
    Sub SaveSetting(fi As FileInfo) Implements ITerminalDsp.SaveSetting
        CreateDirectories(fi.Directory)
        Dim xml As New clsXmlBuilder
        xml.StartSaveSettings(fi.FullName, False)
        Dim Cnt As Integer = 0

        For Each itm In Scripts
            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "Index", itm.Index.ToString)
            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "Title", TB_Encode(itm.Title, 2))
            ' Stores an extra copy of the title passed through TrimToChars with only letters,
            ' digits, space and hyphen allowed. LoadSetting never reads this field back.
            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "TitlePlainText", TrimToChars(itm.Title, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ -0123456789".ToCharArray))

            ' The timer state is read from the row's timer control, while LoadSetting restores it
            ' through IsTimerActive and TimerInterval.
            If itm.ucTimer1.Run Then
                xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "ExeTimerActive", "1")
            Else
                xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "ExeTimerActive", "0")
            End If
            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "ExeTimerInterval", itm.ucTimer1.Interval.ToString)

            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "SendCommand", TB_Encode(itm.SendCommand, 2))

            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "ReceiveCommandStart", TB_Encode(itm.ReceiveCommandStart, 2))

            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "ReceiveCommandEnd", TB_Encode(itm.ReceiveCommandEnd, 2))

            xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "ReceiveValue", TB_Encode(itm.ReceiveValue, 2))

            If itm.cmbIfs.SelectedItem Is Nothing = False Then
                xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "If", TB_Encode(itm.cmbIfs.SelectedItem.ToString, 2))
            Else
                xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "If", "")
            End If
            Cnt += 1
        Next
        ' Closes the list with an entry whose Index is empty. This is what ends LoadSetting's read
        ' loop at exactly the saved row count.
        xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "Index", "")
        xml.Modify(fi.FullName, "Scripter", "ITEM_" & Cnt.ToString("000"), "Title", "eof")
        xml.EndSaveSettings(fi.FullName)
    End Sub
#End Region

#Region "Commands"

    Public ReadOnly Property Scripts As List(Of ucCommandRow)
        Get
            ' Builds a fresh list on every read, so callers loop over a snapshot while the ListBox
            ' itself changes.
            Dim Commands = New List(Of ucCommandRow)()
            For Each row As ucCommandRow In ListScripts.Items
                If TypeOf row Is ucCommandRow Then
                    Commands.Add(row)
                End If
            Next
            Return Commands
        End Get
    End Property

    Private Sub ListScripts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListScripts.SelectionChanged
        ' Updates the AnyItemIsSelected flag, makes the selected row the only one with IsSelected
        ' True, and then rebuilds the If choices.
        AnyItemIsSelected = ListScripts.SelectedItems.Count > 0
        If ListScripts.SelectedItems.Count > 0 Then
            Dim itmSelected As ucCommandRow = ListScripts.SelectedItem
            For Each o As FrameworkElement In ListScripts.Items
                Dim itm As ucCommandRow = o
                If Not ReferenceEquals(itmSelected, itm) Then
                    itm.IsSelected = False
                End If
            Next
            itmSelected.IsSelected = True
        End If
        RefreshIfs()
    End Sub

    Sub ExecuteAll()
        Try
            ' Runs each row's If logic in list order. Any exception ends the pass silently, and
            ' later rows are not run.
            For Each itm In ListScripts.Items
                If TypeOf itm Is ucCommandRow Then
                    Dim uc As ucCommandRow = itm
                    uc.ExecuteIf()
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region


#Region "IDisposable Support"

    ''' <summary>
    ''' Only the first call has any effect. When disposing, it unhooks shutdown and saves to
    ''' settings\lastscript.xml unless AllowSaveSettingsOnDispose was cleared, for example to avoid
    ''' overwriting a file just loaded elsewhere.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler Dispatcher.ShutdownStarted, AddressOf Me_HasShutDownStarted
                If AllowSaveSettingsOnDispose Then
                    Dim fi As New FileInfo(DocumentPath() & "settings\lastscript.xml")
                    SaveSetting(fi)
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' After confirmation, renumbers every row's Index as 1, 2, 3 in current list order. Titles are
    ''' left unchanged, even the default numeric ones.
    ''' </summary>
    Private Sub txtNumberIndex_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtNumberIndex.MouseLeftButtonDown
        On Error Resume Next
        If MessageBox.Show("Resort indexes", "Function", MessageBoxButton.YesNo) = MessageBoxResult.No Then Exit Sub

        Dim Cnt As Integer = 1
        For Each itm In ListScripts.Items
            Dim uc As ucCommandRow = itm
            uc.Index = Cnt
            Cnt += 1
        Next
    End Sub
End Class
