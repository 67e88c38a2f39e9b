' Hosts plugin panels in a WPF main window and lets the user switch between a 3D cover overview
' (flow) and one selected panel. AddControlCenter turns each panel's Grid into a cover and a
' numbered checkbox in TitleMenu2. Picking a cover moves that Grid out of its parent into
' SelectedPluginHost, and turning the overview back on returns it. Title-menu checkboxes in
' TitleMenu1 fill LSelectedKeys, and ShowSubmenu rebuilds the five property panels from _submenues
' filtered by those keys after a 50 ms delay. Window, checkbox and update state are saved through
' cXml (to fiSettings) and AppSettings, and several one-shot DispatcherTimers defer startup
' restore, the first cover press, update checks and resize layout.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports TB.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Net
Imports TB.Language
Imports TB.SystemMain
Imports OUTPUT___MainGUI.Theming.HexToColor
Imports OUTPUT___MainGUI.Controls
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace OUTPUT___MainGUI
Public Class MainWindow
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Titles of the selected title-menu keys. ShowSubmenuNow places a submenu button only if its
    ''' title is in this list. Keys sharing the same "(group)" part replace each other when checked.
    ''' </summary>
    Private LSelectedKeys As New List(Of String)
    ''' <summary>
    ''' Replaced by reference in RefreshSubmenu. Each rebuild walks this list in order, so later
    ''' items are inserted after earlier ones when their sort titles tie.
    ''' </summary>
    Private _submenues As New List(Of Controls.DynamicButton)
    Private _pluginCommunicator As clsMainGui = Nothing
    ''' <summary>
    ''' The cover last moved into SelectedPluginHost. The Show3DOverview setter uses its
    ''' FrameWorkElementTarget to put hosted panels back. flow_FlowCoverSelected sets it before
    ''' adding anything to the host, so it is set whenever the host has a child.
    ''' </summary>
    Private _lastElement As clsGuiInfo = Nothing
    Private WithEvents TmrShowMenu As DispatcherTimer
    ''' <summary>
    ''' Height of the LayoutRoot main content row, kept while the row is collapsed to Auto. It is
    ''' restored whenever a Bottom1 submenu button is shown.
    ''' </summary>
    Private _LastBottom2Height As Double = 150
    ''' <summary>
    ''' Commands are plain strings: "SETMAINWINDOWTITLE", "SelectedPanelIndex" and
    ''' "PluginManagerVisible". Param1 and Param2 carry the source name and value.
    ''' </summary>
    Public Event SendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)
    Public fiSettings As FileInfo
    ''' <summary>
    ''' Reads and writes the "MainWindow" section of the fiSettings file. Keys used here are
    ''' "Window/Position", "Window/IsMaximized", "TitleButtons/Last" and
    ''' "TitleButtons/KEY-&lt;key&gt;", with "(" and ")" replaced by "_".
    ''' </summary>
    Private cXml As New clsXmlBuilder With {.TimeForModificationSeconds = 30}
    Private WithEvents TmrStart As DispatcherTimer
    Private WithEvents TmrFirstMenuPress As DispatcherTimer
    ''' <summary>
    ''' Key of the cover checkbox last chosen, with parentheses replaced by underscores. It is saved
    ''' as "Last". While it is empty, AddControlCenterThread may schedule the stored last cover to
    ''' be pressed.
    ''' </summary>
    Private _SelectedMenuKey As String = ""
    ''' <summary>
    ''' Cached text of TopOrder.txt, loaded on first use. Each entry has the form ";Title=NN;".
    ''' Nothing means the file has not been read yet.
    ''' </summary>
    Private _TopOrderKey As String = Nothing
    ''' <summary>
    ''' Index of the LayoutRoot row whose height switches between Auto (no Bottom1 buttons) and
    ''' _LastBottom2Height.
    ''' </summary>
    Private _RowDefinitionMainContentIndex As Integer = 4
    Private WithEvents TmrShowHideSelectedPluginHost As DispatcherTimer
    Private WithEvents TmrCheckForUpdate As DispatcherTimer
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Stores the communicator before InitializeComponent, then clears all property panels, which
    ''' also collapses the content row. It creates the one-shot timers and runs the startup restore
    ''' at once, so the saved position is applied before the window is shown.
    ''' </summary>
    Public Sub New(pluginCommunicator As clsMainGui)
        _pluginCommunicator = pluginCommunicator
        InitializeComponent()
        ClearSubmenuButtons()
        AddHandler flow.FlowCoverSelected, AddressOf flow_FlowCoverSelected
        MessagePresenter.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        MessagePresenter.VerticalAlignment = Windows.VerticalAlignment.Stretch
        TmrShowMenu = New DispatcherTimer
        TmrShowMenu.Interval = TimeSpan.FromMilliseconds(50)

        TmrStart = New DispatcherTimer
        TmrStart.Interval = TimeSpan.FromMilliseconds(2000)
        TmrFirstMenuPress = New DispatcherTimer
        TmrFirstMenuPress.Interval = TimeSpan.FromMilliseconds(2500)

        TmrShowHideSelectedPluginHost = New DispatcherTimer
        TmrShowHideSelectedPluginHost.Interval = TimeSpan.FromMilliseconds(900)
        ' Called directly here, and Loaded starts TmrStart again, so the restore runs a second
        ' time 2000 ms after loading. The update timer is created on the first run and reused on
        ' the second.
        TmrStart_Tick(Nothing, Nothing)
    End Sub
    Private _CheckHidePlugin As Boolean = False
    ''' <summary>
    ''' Records which way the host should switch and starts a 900 ms timer; the tick applies the
    ''' change. flow_FlowCoverSelected stops this timer first, so a pending switch cannot override a
    ''' newer selection.
    ''' </summary>
    Private Sub CheckHidePluginHost(value As Boolean)
        _CheckHidePlugin = value
        TmrShowHideSelectedPluginHost.Start()
    End Sub

    Private Sub LeftPropertyDecrease_Click(sender As Object, e As RoutedEventArgs)
        LeftPropertyScroller.ScrollToVerticalOffset(LeftPropertyScroller.VerticalOffset - 10)
    End Sub
    Private Sub LeftPropertyIncrease_Click(sender As Object, e As RoutedEventArgs)
        ' Scrolls in 10-pixel steps only while the offset is below content height minus viewport
        ' height. Example: content 500 and viewport 200 scroll until the offset reaches 300.
        If LeftPropertyScroller.VerticalOffset < CType(LeftPropertyScroller.Content, FrameworkElement).ActualHeight - LeftPropertyScroller.ActualHeight Then
            LeftPropertyScroller.ScrollToVerticalOffset(LeftPropertyScroller.VerticalOffset + 10)
        End If
    End Sub
    Private Sub RightPropertyDecrease_Click(sender As Object, e As RoutedEventArgs)
        RightPropertyScroller.ScrollToVerticalOffset(RightPropertyScroller.VerticalOffset - 10)
    End Sub
    Private Sub RightPropertyIncrease_Click(sender As Object, e As RoutedEventArgs)
        If RightPropertyScroller.VerticalOffset < CType(RightPropertyScroller.Content, FrameworkElement).ActualHeight - RightPropertyScroller.ActualHeight Then
            RightPropertyScroller.ScrollToVerticalOffset(RightPropertyScroller.VerticalOffset + 10)
        End If
    End Sub
    ''' <summary>
    ''' Main selection path. It empties the host, detaches the chosen Grid from its parent, puts it
    ''' in SelectedPluginHost, marks its key selected, sets the title and rebuilds the submenu.
    ''' </summary>
    Private Sub flow_FlowCoverSelected(sender As Object, index As Integer, element As clsGuiInfo)
        TmrShowHideSelectedPluginHost.Stop()
        ' Leaves the 3D overview state when a single cover is picked.
        chkShow3D.IsChecked = False
#Region "DEL-Instance"
        ' Removes every hosted Grid. The newly chosen source gets automatic size, and any other
        ' gets 800x600, the cover size passed to flow.AddCover. Grids removed here are not put
        ' back into another parent by this loop.
        While SelectedPluginHost.Children.Count > 0
            Dim DestinationGrid As Windows.Controls.Grid = DirectCast(SelectedPluginHost.Children(0), Windows.Controls.Grid)
            If element.FrameWorkElementSource Is DestinationGrid Then
                DestinationGrid.Width = Double.NaN
                DestinationGrid.Height = Double.NaN
            Else
                DestinationGrid.Width = 800
                DestinationGrid.Height = 600
            End If
            SelectedPluginHost.Children.RemoveAt(0)
            Dim found As Boolean = True
        End While
#End Region

        Dim TargetPanel As Windows.Controls.Grid
        ' The cover source must be a Grid. A WPF element can have only one parent, so it is taken
        ' out of its parent Grid before being added to the host.
        Dim SourcePanel = DirectCast(element.FrameWorkElementSource, Windows.Controls.Grid)
        If TypeOf SourcePanel.Parent Is Windows.Controls.Grid Then
            TargetPanel = TryCast(SourcePanel.Parent, Windows.Controls.Grid)
            If TargetPanel IsNot Nothing Then
                ' Remembers the original parent so the Show3DOverview setter can return the panel
                ' there. The emptied parent keeps the 800x600 cover size.
                element.FrameWorkElementTarget = TargetPanel
                ' Reset Width and height.
                SourcePanel.Width = Double.NaN
                SourcePanel.Height = Double.NaN
                TargetPanel.Children.Remove(SourcePanel)
                TargetPanel.Width = 800
                TargetPanel.Height = 600
            End If

        End If

        _lastElement = element
        SelectedPluginHost.Children.Add(SourcePanel)

        ' After 900 ms the host becomes visible at full opacity and the flow is collapsed.
        CheckHidePluginHost(False)
        Dim TitleCheckBoxKey As String = clsMainGui.GetTitleOfGuiInfo(element)
        ' Adding the cover's title here makes its own submenu buttons appear in the next rebuild.
        If Not LSelectedKeys.Contains(TitleCheckBoxKey) Then
            LSelectedKeys.Add(TitleCheckBoxKey)
        End If
        ' The window title comes from the Tag only for the Grid named
        ' "DestinationGrid_ucCoverCanvas" with a non-empty Tag; every other cover clears the
        ' title.
        If TypeOf SourcePanel Is Windows.Controls.Grid AndAlso SourcePanel.Name = "DestinationGrid_ucCoverCanvas" AndAlso Not String.IsNullOrEmpty(CStr(SourcePanel.Tag)) Then
            RaiseEvent SendMessage(Me, "SETMAINWINDOWTITLE", "FlowControl", SourcePanel.Tag, Nothing)
        Else
            RaiseEvent SendMessage(Me, "SETMAINWINDOWTITLE", "FlowControl", "", Nothing)
        End If


        ShowSubmenu()
        ' Notifies binding on "PanelIndex" after the submenu rebuild has been scheduled.
        RaisePropertyChanged("PanelIndex")
    End Sub
    Private Sub hlbAbout_LinkClicked(sender As Object, e As RoutedEventArgs) Handles hlbAbout.LinkClicked
        Dim dlgAb As New Dialogues.dlgAbout()
        dlgAb.Owner = Me
        dlgAb.ShowDialog()
    End Sub
    Private _adminEdit As Boolean = False
    Public Property AdminEdit() As Boolean
        Get
            Return _adminEdit
        End Get
        Set(value As Boolean)
            _adminEdit = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on auto-off for the wait indicator, then adds the cover on the calling thread. Any
    ''' exception is discarded, so a failure partway leaves whatever was added before it.
    ''' </summary>
    Public Sub AddControlCenter(gi As clsGuiInfo)
        Try
            ucWait1.RunAutoOff = True
            AddControlCenterThread(gi)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Takes Object to match a single-parameter delegate shape. It registers the panel as a flow
    ''' cover, creates its checkbox and may schedule the stored last cover to be selected.
    ''' </summary>
    Private Sub AddControlCenterThread(obj As Object)
        Dim gi As clsGuiInfo = CType(obj, clsGuiInfo)

        Dim SourcePanel = DirectCast(gi.FrameWorkElementSource, Windows.Controls.Grid)
        Dim OriginalParent = CType(SourcePanel.Parent, Windows.Controls.Grid)

        Dim Index As Integer = -1
        ' Index starts at -1. The value AddCover leaves in it becomes the checkbox key, and
        ' SortCoverButtons reads that key as the checkbox's target position.
        flow.AddCover(gi, New Size(800, 600), Index)

        Dim ucCheckBox As Controls.ucTitleCheckBox = clsMainGui.dynBtnHelper.CreateTitleMenu(clsMainGui.GetTitleOfGuiInfo(gi))

        ucCheckBox.Title = gi.Title
        ucCheckBox.Tag = "|"
        ucCheckBox.KeyColor = Colors.Yellow
        ucCheckBox.Key = Index.ToString
        AddHandler ucCheckBox.CheckedChanged, AddressOf chkPanelItem_CheckedChanged
        ' The checkbox is added at the end, and SortCoverButtons then moves it to the position
        ' given by its key.
        TitleMenu2.Children.Add(ucCheckBox)
        ' Sort
        Me.SortCoverButtons()

        'Select the last cover if first time pressing
        If String.IsNullOrEmpty(_SelectedMenuKey) Then
            Dim topKey As String = ""
            ' Only the checkbox whose key equals the stored "Last" key is pressed, 2500 ms later,
            ' through TmrFirstMenuPress with the checkbox carried in Tag. Setting _SelectedMenuKey
            ' here stops later covers from scheduling again.
            If cXml.ReadSingleValue(fiSettings.FullName, "MainWindow", "TitleButtons", "Last", topKey) Then
                If ucCheckBox.Key = topKey Then
                    _SelectedMenuKey = topKey
                    TmrFirstMenuPress.Stop()
                    TmrFirstMenuPress.Tag = ucCheckBox
                    TmrFirstMenuPress.Start()
                End If
            End If
        End If
        ' Hides the waiting overlay once TempLoader1 holds nothing.
        If TempLoader1.Children.Count = 0 Then GridWaiter1.Visibility = Windows.Visibility.Collapsed


    End Sub
    ''' <summary>
    ''' Moves each checkbox one step at a time until its list index equals its numeric key, and
    ''' restarts the scan after any move. Example: keys [2,0,1] becomes [0,2,1], then [0,1,2]. A key
    ''' larger than the last index is left where it is. A key that is not an integer makes CInt
    ''' throw.
    ''' </summary>
    Private Sub SortCoverButtons()
        Dim i As Integer = 0
        While i <= TitleMenu2.Children.Count - 1
            If i < 0 Then i = 0
            Dim ucb As Controls.ucTitleCheckBox = CType(TitleMenu2.Children(i), Controls.ucTitleCheckBox)
            Dim KeyIndex As Integer = CInt(ucb.Key)
            Dim ExistingIndex As Integer
            Dim CancelMove As Boolean
            Do
                ExistingIndex = TitleMenu2.Children.IndexOf(ucb)
                If Not ExistingIndex > KeyIndex Then Exit Do
                If KeyIndex > TitleMenu2.Children.Count - 1 Then Exit Do
                Try
                    TitleMenu2.Children.Remove(ucb)
                    ' CancelMove is true only between Remove and Insert. If Insert throws, the
                    ' checkbox is appended again so it is not lost.
                    CancelMove = True
                    TitleMenu2.Children.Insert(ExistingIndex - 1, ucb)
                    CancelMove = False
                    ' Set to -1 so the increment at the end of the outer loop restarts the scan at
                    ' 0.
                    i = -1
                Catch ex As Exception
                    Exit Do
                End Try
            Loop
            Do
                ExistingIndex = TitleMenu2.Children.IndexOf(ucb)
                If Not ExistingIndex < KeyIndex Then Exit Do
                If KeyIndex > TitleMenu2.Children.Count - 1 Then Exit Do
                Try
                    TitleMenu2.Children.Remove(ucb)
                    CancelMove = True
                    TitleMenu2.Children.Insert(ExistingIndex + 1, ucb)
                    CancelMove = False
                    i = -1
                Catch ex As Exception
                    Exit Do
                End Try
            Loop
            If CancelMove Then
                TitleMenu2.Children.Add(ucb)
            End If
            i += 1
        End While
    End Sub
    ''' <summary>
    ''' Makes the cover checkboxes act like radio buttons. Checking one unchecks the others and
    ''' raises "SelectedPanelIndex" with its key. The 3D checkbox is forced on during the raise and
    ''' then restored to its previous value. Unchecking does nothing.
    ''' </summary>
    Private Sub chkPanelItem_CheckedChanged(sender As Controls.ucTitleCheckBox, NewValue As Boolean, Key As String)
        If NewValue = True Then
            For Each ucb As Controls.ucTitleCheckBox In TitleMenu2.Children
                If Not ucb Is sender Then
                    ucb.IsChecked = False
                End If
            Next
            Dim XChk3D = chkShow3D.IsChecked
            chkShow3D.IsChecked = True
            RaiseEvent SendMessage(Me, "SelectedPanelIndex", "FlowControl", sender.Key, Nothing)
            _SelectedMenuKey = sender.Key.Replace("(", "_").Replace(")", "_")
            chkShow3D.IsChecked = XChk3D
        End If

    End Sub
    ''' <summary>
    ''' Checks only the cover checkbox whose key equals Index written as text, and unchecks all
    ''' others.
    ''' </summary>
    Public Sub SetPanelIndex(Index As Integer)
        For Each ucb As Controls.ucTitleCheckBox In TitleMenu2.Children
            If ucb.Key = Index.ToString Then
                ucb.IsChecked = True
            Else
                ucb.IsChecked = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Empties and collapses all five property panels and sets the content row to Auto. An absolute
    ''' row height above 1 is saved first: a 220 px row sets _LastBottom2Height to 220, while an
    ''' Auto row keeps the earlier value.
    ''' </summary>
    Public Sub ClearSubmenuButtons()
        Bottom1PropertyPanel.Children.Clear()
        Bottom2PropertyPanel.Children.Clear()
        TopPropertyPanel.Children.Clear()
        LeftPropertyPanel.Children.Clear()
        RightPropertyPanel.Children.Clear()
        Bottom1PropertyPresenter.Visibility = Windows.Visibility.Collapsed
        Bottom2PropertyPresenter.Visibility = Windows.Visibility.Collapsed
        TopPropertyPresenter.Visibility = Windows.Visibility.Collapsed
        LeftPropertyPresenter.Visibility = Windows.Visibility.Collapsed
        RightPropertyPresenter.Visibility = Windows.Visibility.Collapsed
        Dim LastHeight As GridLength = LayoutRoot.RowDefinitions(_RowDefinitionMainContentIndex).Height

        If LastHeight.IsAbsolute AndAlso LastHeight.Value > 1 Then _LastBottom2Height = LastHeight.Value
        LayoutRoot.RowDefinitions(_RowDefinitionMainContentIndex).Height = New GridLength(1, GridUnitType.Auto)
    End Sub

    ''' <summary>
    ''' When a key with a "(group)" part is checked, other selected keys with the same group are
    ''' dropped. For example, checking "View(A)" removes "Edit(A)". TmrShowMenu_Tick later unchecks
    ''' their boxes. The state is saved as "KEY-View_A_" = "1" or "0".
    ''' </summary>
    Private Sub ucTitleCheckBox_CheckedChanged(sender As Controls.ucTitleCheckBox, NewValue As Boolean, key As String)
        If NewValue = True Then
            Dim subStr As String = TB.String.modString.ExtractStringFromString(key, 0, "(", ")")
            If Not String.IsNullOrEmpty(subStr) Then
                Dim k As Integer = 0
                While k <= LSelectedKeys.Count - 1
                    If LSelectedKeys(k).Contains("(" & subStr & ")") Then
                        LSelectedKeys.RemoveAt(k)
                        ' Steps back after RemoveAt so the entry that moved into slot k is checked
                        ' too.
                        k -= 1
                    End If
                    k += 1
                End While
            End If

            If Not LSelectedKeys.Contains(key) Then
                LSelectedKeys.Add(key)
            End If
        Else
            If LSelectedKeys.Contains(key) Then
                LSelectedKeys.Remove(key)
            End If

        End If
        Try
            Dim strChecked As String = "0"
            If NewValue Then strChecked = "1"
            cXml.Modify(fiSettings.FullName, "MainWindow", "TitleButtons", "KEY-" & key.Replace("(", "_").Replace(")", "_"), strChecked)
        Catch ex As Exception

        End Try

        ShowSubmenu()
    End Sub

    ''' <summary>
    ''' Stores the position only for a Normal window larger than 400x400, and always stores the 3D
    ''' flag and the last cover key. Unless CloseInstance set keepPropertyMgrAlive, it cancels the
    ''' close and asks the communicator to stop the property manager.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Try
            Dim KeyString As String
            If Me.Width > 400 And Me.Height > 400 And Me.Window.WindowState = WindowState.Normal Then
                KeyString = Me.Left.ToString("0") & ";" & Me.Top.ToString("0") & ";" & Me.Width.ToString("0") & ";" & Me.Height.ToString("0")
                cXml.Modify(fiSettings.FullName, "MainWindow", "Window", "Position", KeyString)
                Dim strIsMaximized As String = "0"
                If Me.WindowState = WindowState.Maximized Then strIsMaximized = "1"
                cXml.Modify(fiSettings.FullName, "MainWindow", "Window", "IsMaximized", strIsMaximized)
            End If

            Dim strChk3D = "0"
            If chkShow3D.IsChecked Then strChk3D = "1"
            cXml.Modify(fiSettings.FullName, "MainWindow", "TitleButtons", "KEY-chkShow3D", strChk3D)
            cXml.Modify(fiSettings.FullName, "MainWindow", "TitleButtons", "Last", _SelectedMenuKey)
        Catch ex As Exception

        End Try
        If Not keepPropertyMgrAlive Then
            e.Cancel = True
            _pluginCommunicator.KillPropertyManager()
        End If

    End Sub
    Private keepPropertyMgrAlive As Boolean = False
    ''' <summary>
    ''' Marks the close as intended and saves the favorites before closing the window.
    ''' </summary>
    Public Sub CloseInstance()
        keepPropertyMgrAlive = True
        If Not clsMainGui.dynBtnHelper Is Nothing Then clsMainGui.dynBtnHelper.SaveFavorite()
        Me.Close()

    End Sub
    ''' <summary>
    ''' Translates the existing cover checkboxes, then moves each supplied button out of its current
    ''' StackPanel into TitleMenu1. GetWord is looked up under "OUTPUT -
    ''' MainGUI:MainWindow:&lt;key&gt;" and "&lt;key&gt;.Tooltip", and when no translation is found
    ''' the title stays as it was.
    ''' </summary>
    Public Sub RefreshTitleMenuButtons(titleMenuButtons As List(Of Controls.ucTitleCheckBox))
        'Translate words langs
        For Each c In TitleMenu2.Children
            Dim tcb As Controls.ucTitleCheckBox = CType(c, Controls.ucTitleCheckBox)
            Dim Title As String = tcb.Key
            If Not clsMainGui.cStatic.Language Is Nothing AndAlso clsMainGui.cStatic.Language.GetWord("OUTPUT - MainGUI:MainWindow:" & tcb.Key, Title) Then
                tcb.Title = Title
            End If
            Dim TooltipKey As String = tcb.Key & ".Tooltip"
            If Not clsMainGui.cStatic.Language Is Nothing AndAlso clsMainGui.cStatic.Language.GetWord("OUTPUT - MainGUI:MainWindow:" & tcb.Key & ".Tooltip", TooltipKey) Then
                tcb.ToolTipText = TooltipKey
            End If
        Next
        For Each mi As Controls.ucTitleCheckBox In titleMenuButtons
            If Not VisualTreeHelper.GetParent(mi) Is Nothing Then
                CType(VisualTreeHelper.GetParent(mi), StackPanel).Children.Remove(mi)
            End If
            Dim Title As String = mi.Key
            If Not clsMainGui.cStatic.Language Is Nothing AndAlso clsMainGui.cStatic.Language.GetWord("OUTPUT - MainGUI:MainWindow:" & mi.Key, Title) Then
                mi.Title = Title
            End If
            Dim TooltipKey As String = mi.Key & ".Tooltip"
            If Not clsMainGui.cStatic.Language Is Nothing AndAlso clsMainGui.cStatic.Language.GetWord("OUTPUT - MainGUI:MainWindow:" & mi.Key & ".Tooltip", TooltipKey) Then
                mi.ToolTipText = TooltipKey
            End If
            TitleMenu1.Children.Add(mi)
            ' Margins are recomputed after each add so group spacing always matches the current
            ' sequence.
            Me.CreateTitleButtonMargins()
            ' Removing the handler before adding it keeps repeated refreshes from wiring the same
            ' button twice.
            RemoveHandler mi.CheckedChanged, AddressOf ucTitleCheckBox_CheckedChanged
            AddHandler mi.CheckedChanged, AddressOf ucTitleCheckBox_CheckedChanged
            Try
                Dim strChecked As String = "0"
                If cXml.ReadSingleValue(fiSettings.FullName, "MainWindow", "TitleButtons", "KEY-" & mi.Key.Replace("(", "_").Replace(")", "_"), strChecked) Then
                    ' A stored "1" checks the button. Any other value leaves its current state
                    ' unchanged, so this restore never unchecks.
                    If strChecked = "1" Then
                        mi.IsChecked = True
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Groups adjacent title buttons by the text found between "(" and ")". A button that starts a
    ''' new group gets a 12 px left gap, and one that continues a group overlaps the previous one by
    ''' 3 px. Example: "A(x)", "B(x)", "C(y)" gives 12, -3, 12.
    ''' </summary>
    Private Sub CreateTitleButtonMargins()
        Dim KeyVeryFirst As String = ""
        For Each Control In TitleMenu1.Children
            If TypeOf Control Is Controls.ucTitleCheckBox Then
                Dim ucb As Controls.ucTitleCheckBox = CType(Control, Controls.ucTitleCheckBox)
                Dim key As String = ucb.Key

                Dim Index As Integer = 0
                Dim Subs As String = TB.String.modString.ExtractStringFromString(key, Index, "(", ")")

                If KeyVeryFirst <> Subs Then
                    ucb.Margin = New Thickness(12, 0, 0, 0)
                Else
                    ucb.Margin = New Thickness(-3, 0, 0, 0)
                End If
                KeyVeryFirst = Subs

            End If
        Next
    End Sub
    Public Sub RefreshSubmenu(list As List(Of Controls.DynamicButton))
        _submenues = list
        ShowSubmenu()
    End Sub
    ''' <summary>
    ''' Insertion index is the number of leading children whose group title is not greater than Key
    ''' under VB string comparison. Example: titles "A", "C" and key "B" give 1. Every child's Tag
    ''' must be a DynamicButton.
    ''' </summary>
    Private Function GetOrderIndexForPropertyPanel(st As Windows.Controls.Grid, Key As String) As Integer
        Dim OrderIndex As Integer = 0
        For Each c As Windows.FrameworkElement In st.Children
            Dim dy As DynamicButton = DirectCast(c.Tag, DynamicButton)
            Dim TitleStr As String = GetGroupTitleOfGuiInfo(dy.guiInfo)
            If Key < TitleStr Then
                Exit For
            End If
            OrderIndex += 1
        Next

        Return OrderIndex
    End Function
    ''' <summary>
    ''' Like the Grid overload, but the stored TopOrder value is inserted right after the first ")"
    ''' before comparing. Example: "G(x)Save" with ";G(x)Save=05;" compares as "G(x)05Save". A title
    ''' without an entry is appended as "=00", and the whole cache is written back to the file.
    ''' </summary>
    Private Function GetOrderIndexForPropertyPanel(st As Windows.Controls.WrapPanel, Key As String) As Integer
        Dim OrderIndex As Integer = 0
        Dim OrderVal As String = ""
        Dim fiTopOrder As New FileInfo(AppPath() & "TopOrder.txt")
        If _TopOrderKey Is Nothing Then
            If fiTopOrder.Exists Then
                _TopOrderKey = My.Computer.FileSystem.ReadAllText(fiTopOrder.FullName, Encoding.Unicode)
            End If
        End If
        OrderVal = TB.String.modString.ExtractStringFromString(_TopOrderKey, 0, ";" & Key & "=", ";")
        If String.IsNullOrEmpty(OrderVal) OrElse OrderVal.Length <= 0 Then
            ' The new entry stays in the cache even if the write below fails, so this key is not
            ' added again in this session.
            _TopOrderKey &= ";" & Key & "=00;" & vbNewLine
            Try
                My.Computer.FileSystem.WriteAllText(fiTopOrder.FullName, _TopOrderKey, False, Encoding.Unicode)
            Catch ex As Exception

            End Try
        Else
            If Key.Contains(")") Then Key = Key.Insert(Key.IndexOf(")") + 1, OrderVal)
        End If
        For Each c As Windows.FrameworkElement In st.Children
            Dim dy As DynamicButton = DirectCast(c.Tag, DynamicButton)
            Dim TitleStr As String = GetGroupTitleOfGuiInfo(dy.guiInfo)

            OrderVal = TB.String.modString.ExtractStringFromString(_TopOrderKey, 0, ";" & TitleStr & "=", ";")
            If String.IsNullOrEmpty(OrderVal) OrElse OrderVal.Length <= 0 Then
                _TopOrderKey &= ";" & TitleStr & "=00;" & vbNewLine
                Try
                    My.Computer.FileSystem.WriteAllText(fiTopOrder.FullName, _TopOrderKey, False, Encoding.Unicode)
                Catch ex As Exception

                End Try
            Else
                If TitleStr.Contains(")") Then TitleStr = TitleStr.Insert(TitleStr.IndexOf(")") + 1, OrderVal)
            End If
            If Key < TitleStr Then
                Exit For
            End If
            OrderIndex += 1

        Next
        Return OrderIndex
    End Function
    ''' <summary>
    ''' Same ordering rules as the WrapPanel overload. The declared type of the panel passed in
    ''' decides which overload runs.
    ''' </summary>
    Private Function GetOrderIndexForPropertyPanel(st As Windows.Controls.StackPanel, Key As String) As Integer
        Dim OrderIndex As Integer = 0
        Dim OrderVal As String = ""
        Dim fiTopOrder As New FileInfo(AppPath() & "TopOrder.txt")
        If _TopOrderKey Is Nothing Then
            If fiTopOrder.Exists Then
                _TopOrderKey = My.Computer.FileSystem.ReadAllText(fiTopOrder.FullName, Encoding.Unicode)
            End If
        End If
        OrderVal = TB.String.modString.ExtractStringFromString(_TopOrderKey, 0, ";" & Key & "=", ";")
        If String.IsNullOrEmpty(OrderVal) OrElse OrderVal.Length <= 0 Then
            _TopOrderKey &= ";" & Key & "=00;" & vbNewLine
            Try
                My.Computer.FileSystem.WriteAllText(fiTopOrder.FullName, _TopOrderKey, False, Encoding.Unicode)
            Catch ex As Exception

            End Try
        Else
            If Key.Contains(")") Then Key = Key.Insert(Key.IndexOf(")") + 1, OrderVal)
        End If
        For Each c As Windows.FrameworkElement In st.Children
            Dim dy As DynamicButton = DirectCast(c.Tag, DynamicButton)
            Dim TitleStr As String = GetGroupTitleOfGuiInfo(dy.guiInfo)

            OrderVal = TB.String.modString.ExtractStringFromString(_TopOrderKey, 0, ";" & TitleStr & "=", ";")
            If String.IsNullOrEmpty(OrderVal) OrElse OrderVal.Length <= 0 Then
                _TopOrderKey &= ";" & TitleStr & "=00;" & vbNewLine
                Try
                    My.Computer.FileSystem.WriteAllText(fiTopOrder.FullName, _TopOrderKey, False, Encoding.Unicode)
                Catch ex As Exception

                End Try
            Else
                If TitleStr.Contains(")") Then TitleStr = TitleStr.Insert(TitleStr.IndexOf(")") + 1, OrderVal)
            End If
            If Key < TitleStr Then
                Exit For
            End If
            OrderIndex += 1

        Next
        Return OrderIndex
    End Function
    ''' <summary>
    ''' Builds the sort title from the parent's GroupName (when the parent is an IBase) followed by
    ''' the item's own Title. Example: "Tools" and "Export" give "ToolsExport".
    ''' </summary>
    Private Function GetGroupTitleOfGuiInfo(gi As clsGuiInfo) As String
        Dim GrpTitle As String = ""
        If gi.Parent IsNot Nothing Then
            If TypeOf (gi.Parent) Is IBase Then
                GrpTitle = DirectCast(gi.Parent, IBase).GroupName
            End If
        End If
        GrpTitle &= gi.Title
        Return GrpTitle
    End Function
    ''' <summary>
    ''' Defers the rebuild to TmrShowMenu, whose tick stops the timer, so calls made within 50 ms
    ''' collapse into one rebuild.
    ''' </summary>
    Public Sub ShowSubmenu()
        TmrShowMenu.Start()
    End Sub
    ''' <summary>
    ''' Rebuilds all property panels from scratch. Each submenu whose title is selected has its
    ''' button placed at its sorted index in the panel for its Location, and that panel is made
    ''' visible. Every button, selected or not, then gets the window width; errors from that are
    ''' ignored.
    ''' </summary>
    Private Sub ShowSubmenuNow()
        ClearSubmenuButtons()

        Dim Width As Double = Me.Window.ActualWidth
        For Each smi As Controls.DynamicButton In _submenues
            Dim KeyName As String = clsMainGui.GetTitleOfGuiInfo(smi.guiInfo)
            Dim GrpTitle As String = GetGroupTitleOfGuiInfo(smi.guiInfo)

            If LSelectedKeys.Contains(KeyName) Then
                ' LSelectedKeys is the one, selecting which submenu to be visible or not.
                Select Case smi.Location
                    Case Controls.DynamicButtonLocation.Top
                        If TopPropertyPresenter.Visibility = Windows.Visibility.Collapsed Then TopPropertyPresenter.Visibility = Windows.Visibility.Visible
                        ' A button can only be in one visual parent. If it still has a parent,
                        ' that parent is cast to StackPanel and the button is removed before it is
                        ' inserted here.
                        If VisualTreeHelper.GetParent(smi.ButtonInstance) IsNot Nothing Then
                            CType(VisualTreeHelper.GetParent(smi.ButtonInstance), Windows.Controls.StackPanel).Children.Remove(smi.ButtonInstance)
                        End If
                        TopPropertyPanel.Children.Insert(GetOrderIndexForPropertyPanel(TopPropertyPanel, GrpTitle), smi.ButtonInstance)
                    Case Controls.DynamicButtonLocation.Bottom1
                        If Bottom1PropertyPresenter.Visibility = Windows.Visibility.Collapsed Then Bottom1PropertyPresenter.Visibility = Windows.Visibility.Visible
                        If VisualTreeHelper.GetParent(smi.ButtonInstance) IsNot Nothing Then
                            CType(VisualTreeHelper.GetParent(smi.ButtonInstance), Windows.Controls.StackPanel).Children.Remove(smi.ButtonInstance)
                        End If
                        Bottom1PropertyPanel.Children.Insert(GetOrderIndexForPropertyPanel(Bottom1PropertyPanel, GrpTitle), smi.ButtonInstance)
                        CType(smi.ButtonInstance, FrameworkElement).Width = Double.NaN
                        ' Showing any Bottom1 button restores the content row to its remembered
                        ' pixel height.
                        Me.LayoutRoot.RowDefinitions(_RowDefinitionMainContentIndex).Height = New GridLength(_LastBottom2Height, GridUnitType.Pixel)
                    Case Controls.DynamicButtonLocation.Bottom2
                        If Bottom2PropertyPresenter.Visibility = Windows.Visibility.Collapsed Then Bottom2PropertyPresenter.Visibility = Windows.Visibility.Visible
                        If VisualTreeHelper.GetParent(smi.ButtonInstance) IsNot Nothing Then
                            CType(VisualTreeHelper.GetParent(smi.ButtonInstance), Windows.Controls.StackPanel).Children.Remove(smi.ButtonInstance)
                        End If
                        Bottom2PropertyPanel.Children.Insert(GetOrderIndexForPropertyPanel(Bottom2PropertyPanel, GrpTitle), smi.ButtonInstance)
                    Case Controls.DynamicButtonLocation.Left
                        If LeftPropertyPresenter.Visibility = Windows.Visibility.Collapsed Then LeftPropertyPresenter.Visibility = Windows.Visibility.Visible
                        If VisualTreeHelper.GetParent(smi.ButtonInstance) IsNot Nothing Then
                            CType(VisualTreeHelper.GetParent(smi.ButtonInstance), Windows.Controls.StackPanel).Children.Remove(smi.ButtonInstance)
                        End If
                        LeftPropertyPanel.Children.Insert(GetOrderIndexForPropertyPanel(LeftPropertyPanel, GrpTitle), smi.ButtonInstance)
                    Case Controls.DynamicButtonLocation.Right
                        If RightPropertyPresenter.Visibility = Windows.Visibility.Collapsed Then RightPropertyPresenter.Visibility = Windows.Visibility.Visible
                        If VisualTreeHelper.GetParent(smi.ButtonInstance) IsNot Nothing Then
                            CType(VisualTreeHelper.GetParent(smi.ButtonInstance), Windows.Controls.StackPanel).Children.Remove(smi.ButtonInstance)
                        End If
                        RightPropertyPanel.Children.Insert(GetOrderIndexForPropertyPanel(RightPropertyPanel, GrpTitle), smi.ButtonInstance)
                End Select
            End If

            Try
                smi.ButtonInstance.UpdateLayoutSize(Width)
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Acts only when the value changes. Turning it off selects the flow's current cover again,
    ''' which moves that panel into the host. Turning it on returns the hosted panels to their
    ''' original parents at 800x600 and schedules the host to hide after 900 ms.
    ''' </summary>
    Public Property Show3DOverview As Boolean
        Get
            Return _Show3DOverview
        End Get
        Set(value As Boolean)
            If _Show3DOverview <> value Then
                _Show3DOverview = value
                If _Show3DOverview = False Then
                    If flow.SelectedObject IsNot Nothing Then
                        Me.flow_FlowCoverSelected(Me, flow.SelectedIndex, flow.SelectedObject)
                    End If
                Else
                    RaiseEvent SendMessage(Me, "SETMAINWINDOWTITLE", "FlowControl", "", Nothing)
                    ' Restore current windows
                    If SelectedPluginHost IsNot Nothing Then

                        While SelectedPluginHost.Children.Count > 0
                            Dim SourcePanel = DirectCast(SelectedPluginHost.Children(0), Windows.Controls.Grid)
                            SelectedPluginHost.Children.RemoveAt(0)

                            ' The parent comes from the last selected cover, so every panel still
                            ' hosted goes back into that cover's remembered parent.
                            Dim DockLayoutWindowTarget = DirectCast(_lastElement.FrameWorkElementTarget, Windows.Controls.Grid)
                            SourcePanel.Width = 800
                            SourcePanel.Height = 600
                            DockLayoutWindowTarget.Children.Add(SourcePanel)
                            Dim found As Boolean = True
                        End While

                        ' Set visibility of Plugin Host to be shown only after the 3D overview has finished
                        CheckHidePluginHost(True)
                    End If
                    Try
                        ' The checkbox update is queued on the dispatcher, so it runs after this
                        ' setter has returned.
                        chkShow3D.Dispatcher.BeginInvoke(Sub()

                                                             chkShow3D.IsChecked = _Show3DOverview
                                                         End Sub)
                    Catch ex As Exception
                    End Try

                End If

                RaisePropertyChanged("Show3DOverview")
            End If
        End Set
    End Property
    Private _Show3DOverview As Boolean
    Private Sub chkShow3D_CheckedChanged(sender As Controls.ucTitleCheckBox, NewValue As Boolean, Key As String) Handles chkShow3D.CheckedChanged
        Show3DOverview = NewValue
    End Sub
    ''' <summary>
    ''' Saves the maximized flag and position to AppSettings. A window that is not Normal stores
    ''' "0;0;800;600", so restoring never uses a maximized or minimized size. Favorites are saved
    ''' too, and errors are ignored.
    ''' </summary>
    Private Sub MainWindow_Closing1(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            Dim strIsMaximized As String = "0"

            If Me.WindowState = WindowState.Maximized Then strIsMaximized = "1"
            AppSettings.StoreSetting("MainWindow_Window_IsMaximized", strIsMaximized)
            If Me.WindowState = WindowState.Normal Then
                AppSettings.StoreSetting("MainWindow_Window_Position", Me.Left.ToString("0") & ";" & Me.Top.ToString("0") & ";" & Me.Width.ToString("0") & ";" & Me.Height.ToString("0"))
            Else
                AppSettings.StoreSetting("MainWindow_Window_Position", "0;0;800;600")
            End If

            If Not clsMainGui.dynBtnHelper Is Nothing Then clsMainGui.dynBtnHelper.SaveFavorite()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ReflectionGrid1.Visibility = Windows.Visibility.Collapsed
        ' Starts the 2000 ms restore timer; its tick runs the same restore the constructor already
        ' ran.
        TmrStart.Start()
    End Sub
    ''' <summary>
    ''' One-shot. Unchecks any grouped title button whose key was dropped from LSelectedKeys by
    ''' another button of the same group, then rebuilds the panels.
    ''' </summary>
    Private Sub TmrShowMenu_Tick(sender As Object, e As EventArgs) Handles TmrShowMenu.Tick
        TmrShowMenu.Stop()
        Dim w As Double = Me.Window.Width
        For Each Control In TitleMenu1.Children
            If TypeOf Control Is Controls.ucTitleCheckBox Then
                Dim ucb As Controls.ucTitleCheckBox = CType(Control, Controls.ucTitleCheckBox)
                Dim key As String = ucb.Key
                Dim Index As Integer = 0
                Dim Subs As String = TB.String.modString.ExtractStringFromString(key, Index, "(", ")")
                Dim Selected As Boolean = False

                If Not String.IsNullOrEmpty(Subs) Then
                    Selected = LSelectedKeys.Contains(ucb.Key)
                    If Not Selected AndAlso ucb.IsChecked Then
                        ' previously selected gets off by replacement from another with the same parenthesis
                        ' If other button is pressed.
                        ucb.IsChecked = False
                    End If
                End If

            End If
        Next
        ShowSubmenuNow()
    End Sub

    Private Sub StackPanel1_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles StackPanel1.MouseLeftButtonDown
        ' Raises "PluginManagerVisible" with "1" only when the typed text matches the fixed text;
        ' any other input does nothing.
        Dim t = InputBox("Password: ")
        If t = "pluginmanager" Then
            RaiseEvent SendMessage(Me, "PluginManagerVisible", "1", Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' One-shot restore of window geometry, version text, 3D state and update-button state. Any
    ''' parse or settings error inside a block is swallowed, and the next block still runs.
    ''' </summary>
    Private Sub TmrStart_Tick(sender As Object, e As EventArgs) Handles TmrStart.Tick
        TmrStart.Stop()

        Try
            Dim strWindowPosition As String = "100,100,1200,600"
            If AppSettings.TryToRestoreSetting("MainWindow_Window_Position", strWindowPosition) Then
                Dim it As Double = Me.Left
                ' The stored position is "Left;Top;Width;Height" as whole numbers, the form
                ' written on closing.
                Me.Left = CDbl(strWindowPosition.Split(";"c)(0))
                Me.Top = CDbl(strWindowPosition.Split(";"c)(1))
                Me.Width = CDbl(strWindowPosition.Split(";"c)(2))
                Me.Height = CDbl(strWindowPosition.Split(";"c)(3))
                'set screen 
                Dim scrArea As System.Drawing.Rectangle = System.Windows.Forms.Screen.GetWorkingArea(New System.Drawing.Point(CInt(Me.Left), CInt(Me.Top)))
                ' A left edge past the right end of the working area found for that point is reset
                ' to 0. Example: Left 2500 on a 1920-wide screen becomes 0.
                If scrArea.Left + scrArea.Width < Me.Left Then 'Multiscreen handling
                    Me.Left = 0
                End If
                scrArea = scrArea

                Dim strIsMaximized As String = "0"
                AppSettings.TryToRestoreSetting("MainWindow_Window_IsMaximized", strIsMaximized)
                ' Maximized is applied before the clamps below, which use the primary screen's
                ' working area.
                If strIsMaximized = "1" Then Me.WindowState = WindowState.Maximized
                If Me.Left < 0 Then Me.Left = 0
                If Me.Top < 0 Then Me.Top = 0
                If Me.Left > My.Computer.Screen.WorkingArea.Right Then Me.Left = 0
                If Me.Top > My.Computer.Screen.WorkingArea.Bottom Then Me.Top = 0
            End If

        Catch ex As Exception

        End Try

        Try
            ' Defaults to "ASM" plus the runtime version. The ApplicationVersion value from
            ' install.ini, read up to the carriage return, replaces it. The update check skips
            ' comparison while the text still contains "ASM".
            Me.tblVersion.Text = "ASM" & Assembly.GetExecutingAssembly().ImageRuntimeVersion
            Dim fi = New IO.FileInfo(AppPath() & "install.ini")
            If fi.Exists Then
                Dim s = My.Computer.FileSystem.ReadAllText(fi.FullName, Text.Encoding.Unicode)
                Dim vn As String = TB.String.modString.ExtractStringFromString(s, 0, "ApplicationVersion=", vbCr)
                If Not String.IsNullOrEmpty(vn) Then
                    Me.tblVersion.Text = vn
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            Dim chk3d As String = ""
            If Not fiSettings Is Nothing Then
                If cXml.ReadSingleValue(fiSettings.FullName, "MainWindow", "TitleButtons", "KEY-chkShow3D", chk3d) Then
                    If chk3d = "1" Then
                        chkShow3D.IsChecked = True
                    Else
                        chkShow3D.IsChecked = False
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
#Region "Check for updates"
        Dim strAvailable = "0"
        AppSettings.TryToRestoreSetting("UpdateAvailable", strAvailable)
        ' Shows the update button from the flag saved by the last check, before the new check runs
        ' 2500 ms later.
        If strAvailable = "1" Then
            btnUpdate.Visibility = Visibility.Visible
        Else
            btnUpdate.Visibility = Visibility.Collapsed
        End If

        If TmrCheckForUpdate Is Nothing Then
            TmrCheckForUpdate = New DispatcherTimer
            TmrCheckForUpdate.Interval = TimeSpan.FromMilliseconds(2500)
        End If
        TmrCheckForUpdate.Start()
#End Region

        ' Schedules a layout pass so the title buttons and submenu fit the restored size.
        UpdateSizeChanged()
    End Sub

#Region "Service interface"

    Private Sub flow_IndexChanged(sender As Object, OldIndex As Integer, NewIndex As Integer) Handles flow.IndexChanged
        ' Forwards every flow index change to the host as "SelectedPanelIndex" with the new index
        ' as text.
        RaiseEvent SendMessage(Me, "SelectedPanelIndex", "FlowControl", NewIndex.ToString, Nothing)
    End Sub

    Private Sub btnOnlineService_Click(sender As Object, e As RoutedEventArgs) Handles btnOnlineService.Click
        If System.Windows.MessageBox.Show("Allow service team to access your Autostart online support?" & vbCrLf & vbCrLf & "This can take 2 minutes to start, then you need to contact the us at support@vendor.example.", "Online support", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            'btnOnlineService sender is used to show the waiting dialog
            Try
                Dim Dnow = DateTime.Now
                Dim app = TimeSpan.FromDays(99)
                Dim b = Dnow.Subtract(app)
                ' Backdates "LastUpdateCheck" by 99 days, well past the 7-hour limit, so the next
                ' check timer tick goes online.
                AppSettings.StoreSetting("LastUpdateCheck", b.Ticks.ToString)
            Catch ex As Exception

            End Try
            ' The button is passed so it can serve as the anchor for the waiting display.
            StartRemoteProcess.StartOnlineRemoteService(btnOnlineService)

        End If
    End Sub

    Private Sub TmrFirstMenuPress_Tick(sender As Object, e As EventArgs) Handles TmrFirstMenuPress.Tick
        TmrFirstMenuPress.Stop()
        Dim ucb As Controls.ucTitleCheckBox = CType(TmrFirstMenuPress.Tag, Controls.ucTitleCheckBox)
        ' Checks the remembered cover checkbox, whose handler selects that panel.
        ucb.IsChecked = True
    End Sub

    Private Sub TmrShowHideSelectedPluginHost_Tick(sender As Object, e As EventArgs) Handles TmrShowHideSelectedPluginHost.Tick
        TmrShowHideSelectedPluginHost.Stop()
        ' True shows the flow and hides the host, shrunk by a 100 px margin at zero opacity; false
        ' does the reverse.
        If _CheckHidePlugin Then
            flow.Visibility = Windows.Visibility.Visible
            SelectedPluginHost.Visibility = Windows.Visibility.Collapsed
            SelectedPluginHost.Opacity = 0
            SelectedPluginHost.Margin = New Thickness(100)
        Else
            SelectedPluginHost.Visibility = Windows.Visibility.Visible
            SelectedPluginHost.Opacity = 1
            SelectedPluginHost.Margin = New Thickness(0)
            flow.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

#Region "Check for update"

    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdate.Click
        Try
            Dim dn = DateTime.Now
            Dim app = TimeSpan.FromDays(99)
            Dim CharAppSpec As String = dn.Subtract(app).Ticks.ToString
            ' Backdates the last check, as the online service button does, so the next check timer
            ' tick goes online.
            AppSettings.StoreSetting("LastUpdateCheck", CharAppSpec)
            Dim DownLink = ShopUrl("48")
            ' The "de" language name selects a different SKU for the shop page.
            If clsMainGui.cLanguagePublic.SelectedLanguageItem.LanguageName = "de" Or clsMainGui.cLanguagePublic.SelectedLanguageItem.LanguageName = "de" Then
                DownLink = ShopUrl("66")
            End If
            Process.Start(DownLink)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The shop page of a product (sku) for the update check and the update button. Its address is
    ''' the setting "UpdateCheckUrl" (AppSettings); by default it points at this machine.
    ''' </summary>
    Private Shared Function ShopUrl(sku As String) As String
        Dim baseUrl As String = "http://localhost/shop/ProductView/index.aspx"
        AppSettings.TryToRestoreSetting("UpdateCheckUrl", baseUrl)
        ' Example: ShopUrl("48") returns the base address followed by "?sku=48".
        Return baseUrl & "?sku=" & sku
    End Function
    ''' <summary>
    ''' Skips the check if the last one was under 7 hours ago. A missing or unparsable value stays 0
    ''' ticks, which is year 1, so the check runs. Example: a check 3 hours ago exits here.
    ''' </summary>
    Private Sub TmrCheckForUpdate_Tick(sender As Object, e As EventArgs) Handles TmrCheckForUpdate.Tick
        TmrCheckForUpdate.Stop()
        Dim LastChecked = ""
        Dim LastLive As Long = 0
        If AppSettings.TryToRestoreSetting("LastUpdateCheck", LastChecked) Then
            Long.TryParse(LastChecked, LastLive)
        End If
        If DateTime.Now.Subtract(New DateTime(LastLive)).TotalHours < 7 Then Exit Sub

        Dim wcUpdate As System.Net.WebClient = New System.Net.WebClient
        AddHandler wcUpdate.DownloadStringCompleted, AddressOf wcUpdate_DownloadStringCompleted
        wcUpdate.DownloadStringAsync(New Uri(ShopUrl("48"), UriKind.Absolute))
    End Sub
    Private Sub wcUpdate_DownloadStringCompleted(sender As Object, e As DownloadStringCompletedEventArgs)
        If e.Error Is Nothing Then
            AppSettings.StoreSetting("LastUpdateCheck", Date.Now.Ticks.ToString)
            Dim versOnline = New Version(1, 0, 0, 0)
            Dim versLocal = New Version(1, 0, 0, 0)
            Dim s = e.Result
            Dim ver As String = TB.String.modString.ExtractStringFromString(s, 0, "<fscant>", "</fscant>")
            If ver.Contains(".") Then ver = ver.Substring(0, ver.LastIndexOf("."))
            If ver.Contains("V") Then ver = ver.Substring(ver.LastIndexOf("V") + "V".Length)
            If ver.Contains(".") Then Version.TryParse(ver, versOnline)
            If Not tblVersion.Text.Contains("ASM") Then
                If Version.TryParse(tblVersion.Text, versLocal) Then
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  ' Any difference between the two versions, in either
                                                  ' direction, marks an update as available.
                                                  If versLocal <> versOnline Then
                                                      AppSettings.StoreSetting("UpdateAvailable", "1")
                                                      btnUpdate.Visibility = Visibility.Visible
                                                  Else
                                                      AppSettings.StoreSetting("UpdateAvailable", "0")
                                                      btnUpdate.Visibility = Visibility.Collapsed
                                                  End If
                                              End Sub)
                End If
            End If
        End If
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' If a password exists, the old one must be typed first. The new-password prompt is prefilled
    ''' with a masked string from StringDub, the same length as the current password. Accepting that
    ''' mask unchanged keeps the current password. Example: "abc" is shown as "***", and OK keeps
    ''' "abc".
    ''' </summary>
    Private Sub btnProtector_Click(sender As Object, e As RoutedEventArgs) Handles btnProtector.Click
        Dim old As String = TB.String.modString.StringDub(ucPasswordProtector1.PwText.Length, "*")
        Dim pw = ucPasswordProtector1.PwText
        If Not String.IsNullOrEmpty(pw) Then
            If Not InputBox("Type old password", "Protector", "") = pw Then Exit Sub
        End If
        Dim s As String = InputBox("Type new password:" & vbCrLf & "(Leave blank to remove password)", "Protector", old)

        If s = old Then s = pw
        ucPasswordProtector1.Generate(s)
        ucPasswordProtector1.txtPassword.Password = ""
        ' Clears the typed password box and switches the protector into its protected state.
        ucPasswordProtector1.IsProtected = True
    End Sub

#Region "Size changed"
    Private WithEvents TmrSizeChanged As DispatcherTimer
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        UpdateSizeChanged()
    End Sub
    ''' <summary>
    ''' Each size or state change resets the interval to 500 ms and starts the timer, so updates
    ''' wait until changes stop.
    ''' </summary>
    Private Sub UpdateSizeChanged()
        If Me.TmrSizeChanged Is Nothing Then
            Me.TmrSizeChanged = New DispatcherTimer
            TmrSizeChanged.Interval = TimeSpan.FromMilliseconds(500)
        End If
        TmrSizeChanged.Interval = TimeSpan.FromMilliseconds(500)
        Me.TmrSizeChanged.Start()
    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        UpdateSizeChanged()
    End Sub

    ''' <summary>
    ''' Resizes every title button in both menus to the window's actual width, then schedules a
    ''' submenu rebuild.
    ''' </summary>
    Private Sub UpdateButtonsAfterSizeChanged()
        For Each c In TitleMenu1.Children
            If TypeOf c Is Controls.ucTitleCheckBox Then
                Dim tc As Controls.ucTitleCheckBox = CType(c, Controls.ucTitleCheckBox)
                tc.UpdateLayoutSize(Me.ActualWidth)
            End If
        Next
        For Each c In TitleMenu2.Children
            If TypeOf c Is Controls.ucTitleCheckBox Then
                Dim tc As Controls.ucTitleCheckBox = CType(c, Controls.ucTitleCheckBox)
                tc.UpdateLayoutSize(Me.ActualWidth)
            End If
        Next
        ShowSubmenu()
    End Sub
    ''' <summary>
    ''' Runs the update twice after a change settles: once 500 ms later, then once more 1500 ms
    ''' after that, when the timer stops.
    ''' </summary>
    Private Sub TmrSizeChanged_Tick(sender As Object, e As EventArgs) Handles TmrSizeChanged.Tick
        If TmrSizeChanged.Interval.TotalMilliseconds = 500 Then
            TmrSizeChanged.Interval = TimeSpan.FromMilliseconds(1500)
        Else
            TmrSizeChanged.Stop()
        End If
        UpdateButtonsAfterSizeChanged()
    End Sub

#End Region

    Private Delegate Sub ObjectDelegate(obj As Object)

End Class
End Namespace
