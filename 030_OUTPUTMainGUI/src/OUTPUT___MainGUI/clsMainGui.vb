' Connects a plugin output template to a WPF main window and keeps the two in step. The window is
' created lazily on first use, and this class pushes connect, run, panel, 3D-overview and
' admin-edit state into it. GUI info objects from other plugins are turned into submenu buttons,
' grouped under coloured title buttons keyed by group name. Registrations that arrive before their
' parent is known wait in _preloadedSubmenues until a 100 ms debounce timer loads them in one
' pass. Language changes are applied through the window's dispatcher at once and again 2.5 s
' later. Messages compose the window title, answer group-colour queries and navigate the panel
' flow.
Imports System.ComponentModel
Imports System.Security.Permissions

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Imports TB_Language_Editor.TB.SystemMain.Language
Imports OUTPUT___MainGUI.Controls
Imports MAINInterface.TB.Projects.PluginManager

Namespace OUTPUT___MainGUI
Public Class clsMainGui : Inherits clsOutputTemplate

    ''' <summary>
    '''     Create static helper for complex calculation functions
    ''' </summary>
    Public Shared cStatic As cStatic = New cStatic

    ''' <summary>
    '''     Create static helper ButtonLayout Class
    ''' </summary>
    Public Shared ButtonLayoutHelper As ButtonLayoutHelper = New ButtonLayoutHelper

    ''' <summary>
    '''     Create static helper DynamicButtonHelper Class
    ''' </summary>
    Public Shared dynBtnHelper As DynamicButtonHelper

    ''' <summary>
    ''' One title checkbox per distinct group key, in creation order; a button's position here
    ''' decides its colour, and GETGROUPCOLOR searches this list.
    ''' </summary>
    Friend _titleMenuButtons As New List(Of ucTitleCheckBox)()

    ''' <summary>
    ''' Assigned only by MainWindowInstance; because it is WithEvents, the Loaded, PropertyChanged
    ''' and SendMessage handlers below attach as soon as the window is created.
    ''' </summary>
    Private WithEvents _MainWindow As MainWindow

    ''' <summary>
    ''' Debounce timer: every PreloadSubmenue restarts it, so PostLoadSubmenu runs 100 ms after the
    ''' last queued registration, and the Tick handler stops it.
    ''' </summary>
    Private WithEvents InitializeDelay As System.Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Holds the title parts received through SETMAINWINDOWTITLE; GetTitle composes the text shown
    ''' as the window title.
    ''' </summary>
    Private cTitle As New MainWindowTitleDictionary

    ''' <summary>
    ''' One-shot timer for a second language refresh 2.5 s after a language change; its Tick handler
    ''' stops it before refreshing.
    ''' </summary>
    Private WithEvents TmrLanguageRefresh As System.Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer

    ''' <summary>
    '''   This Property 'MainWindowInstance' creates and returns a instance of the GUI.
    ''' </summary>
    Private ReadOnly Property MainWindowInstance As MainWindow
        Get
            ' Creating on demand means this getter never returns Nothing, so any member that
            ' touches it, getters included, creates the window.
            If _MainWindow Is Nothing Then
                _MainWindow = New MainWindow(Me)
                ' A folder set before the window existed was skipped by
                ' SetSettingsPathForMainWindow, so the settings file is applied here right after
                ' creation.
                SetSettingsPathForMainWindow()
            End If
            Return _MainWindow
        End Get
    End Property

#Region "General properties, functions and sub-routines"

    Public Sub New()
        Me.ClassDescription = "F-SCANT 3 Main GUI"

        ' ButtonLayoutHelper and dynBtnHelper are shared, so each new instance reloads the layout
        ' and replaces the helper; the instance constructed last owns dynBtnHelper.
        ButtonLayoutHelper.Load()
        dynBtnHelper = New DynamicButtonHelper(Me)

        ' Messages raised by the base are routed to Instance_MessageReceived, which handles
        ' NavigateTo.
        AddHandler MyBase.SendMessage, AddressOf Instance_MessageReceived
        TmrLanguageRefresh.Interval = TimeSpan.FromMilliseconds(2500)
        ' Replacing index 0 needs at least one merged dictionary already in the application; any
        ' failure here is swallowed, and the templates after the failing step are then not loaded.
        Try
            Dim Rd As New ResourceDictionary()
            Rd.Source = CALNELIA.Assemblies.AssemblyInformation.GetAbsolutePackageUri("XAML/FSCANTTemplates.xaml")
            Application.Current.Resources.MergedDictionaries(0) = Rd
            Dim Rd1 As New ResourceDictionary()
            Rd1.Source = CALNELIA.Assemblies.AssemblyInformation.GetAbsolutePackageUri("XAML/DataTemplates.xaml")
            ' Add only puts Rd1 at index 1 when exactly one dictionary exists; with none, the
            ' index 0 assignment above has already thrown, and with more, the existing entry is
            ' overwritten below.
            If Application.Current.Resources.MergedDictionaries.Count < 2 Then Application.Current.Resources.MergedDictionaries.Add(Rd1)
            Application.Current.Resources.MergedDictionaries(1) = Rd1

        Catch
        End Try
        InitializeDelay.Interval = TimeSpan.FromMilliseconds(100)
    End Sub

    ''' <summary>
    ''' Besides the base value, the folder is kept in the shared DataBaseFolderPublic and the open
    ''' window's settings file is repointed.
    ''' </summary>
    Public Overrides Property DataBaseFolder As String
        Get
            Return MyBase.DataBaseFolder
        End Get
        Set(value As String)
            MyBase.DataBaseFolder = value
            DataBaseFolderPublic = value
            SetSettingsPathForMainWindow()
        End Set
    End Property

        ''' <summary>
        ''' Points the window's settings at Global.cfg inside the database folder; it does nothing
        ''' while the window is not yet created, and errors such as a Nothing folder in Path.Combine
        ''' are swallowed.
        ''' </summary>
        Private Sub SetSettingsPathForMainWindow()
            Try
                If _MainWindow IsNot Nothing Then
                    _MainWindow.fiSettings = New IO.FileInfo(IO.Path.Combine(_DataBaseFolder, "Global.cfg"))
                End If
            Catch ex As Exception

            End Try
        End Sub

    ''' <summary>
    ''' Shared copy of the folder for code without an instance; the last instance to set
    ''' DataBaseFolder wins.
    ''' </summary>
    Public Shared DataBaseFolderPublic As String

    Private WithEvents cLanguage As clsLanguage2011
    ''' <summary>
    ''' Shared copy of the current language object, set together with cLanguage.
    ''' </summary>
    Public Shared cLanguagePublic As clsLanguage2011

    ''' <summary>
    ''' The setter stores an ILanguage in clsLanguage2011 fields, so the value must be a
    ''' clsLanguage2011 or Nothing for the implicit conversion to succeed.
    ''' </summary>
    Public Shadows Property Language As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            ' Comparison is by reference: setting the same object again changes nothing and raises
            ' no notification, while a new object rewires the WithEvents handlers through the
            ' assignment to cLanguage.
            If value IsNot cLanguage Then
                cLanguagePublic = value
                cLanguage = value
                cStatic.Language = value
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' BeginInvoke queues the refresh on the window's UI thread without blocking the raising
    ''' thread, and the timer adds a later second pass; if the window or dispatcher call throws, the
    ''' refresh runs directly on this thread instead.
    ''' </summary>
    Private Sub cLanguage_LangageChanged(ByVal NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        Try
            MainWindowInstance.Dispatcher.BeginInvoke(New BoolDelegate(AddressOf RefreshLanguage), False)

            TmrLanguageRefresh.Start()
        Catch ex As Exception
            RefreshLanguage(False)
        End Try
    End Sub

    ''' <summary>
    ''' A key read asks for a refresh with auto-generation on, so GetWord may create entries for
    ''' missing keys; KeyList itself is not touched.
    ''' </summary>
    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        MainWindowInstance.Dispatcher.BeginInvoke(New BoolDelegate(AddressOf RefreshLanguage), True)
    End Sub

#End Region

    Private Delegate Sub BoolDelegate(ByVal value As Boolean)

    ''' <summary>
    ''' Only acts while connected. Each GetWord call takes the current or default text ByRef and
    ''' leaves the translation in it, which is then written back to the control.
    ''' </summary>
    Private Sub RefreshLanguage(AutoGenerateIfNotAvailable As Boolean)
        If cLanguage IsNot Nothing Then
            If _Connect And MainWindowInstance IsNot Nothing Then

                Dim s As String
                s = MainWindowInstance.chkShow3D.Title
                cLanguage.GetWord("OUTPUT - MainGUI:clsMainGui:chk3D", s, AutoGenerateIfNotAvailable)
                MainWindowInstance.chkShow3D.Title = s

                ' Each submenu button's title is re-translated through the shared helper, then the
                ' title bar is rebuilt from _titleMenuButtons.
                For Each btn In _subMenuButtons
                    dynBtnHelper.GuiInfoObject_TitleChanged(btn.ButtonInstance.GuiInfoObject, btn.guiInfo.Title, AutoGenerateIfNotAvailable)
                Next
                MainWindowInstance.RefreshTitleMenuButtons(_titleMenuButtons)

                ' The English text serves as the default passed to GetWord when no translation is
                ' found.
                Dim ts As String = "Software update available"
                cLanguage.GetWord("OUTPUT - MainGUI:clsMainGui:chkUpdate", ts, AutoGenerateIfNotAvailable)
                MainWindowInstance.btnUpdate.ToolTip = ts

            End If
        End If
    End Sub

#Region "IBase Functions"

    ''' <summary>
    '''     Load setting from hard disk
    ''' </summary>
    ''' <param name="fi"></param>
    ''' <returns></returns>
    Public Overrides Function LoadSetting(ByRef fi As IO.FileInfo, ByRef optionalMessage As String) As Integer
        Return MyBase.LoadSetting(fi, optionalMessage)
    End Function

    ''' <summary>
    '''     save setting to hard disk
    ''' </summary>
    ''' <param name="fi"></param>
    ''' <returns></returns>
    Public Overrides Function SaveSetting(ByRef fi As IO.FileInfo, ByRef optionalMessage As String) As Integer
        Return MyBase.SaveSetting(fi, optionalMessage)
    End Function

#End Region

#Region "Methods to show the GUI Interface"
    ''' <summary>
    ''' Control-centre items already registered; the Contains check in the setter keeps each
    ''' clsGuiInfo at most once, by reference.
    ''' </summary>
    Friend _lGuiObjectCenter As List(Of Object) = New List(Of Object)


    ''' <summary>
    '''     SetControlCenter
    ''' </summary>
    Public Property GuiObjectCenter() As Object
        Get
            ' Builds a semicolon-terminated list, e.g. one item titled A and one untitled item
            ' whose element is named g1 give "A;g1;". An item with neither still adds ";", so only
            ' an empty list returns Nothing.
            Dim names As String = ""
            For Each gi As clsGuiInfo In _lGuiObjectCenter
                If gi.Title IsNot Nothing Then
                    names = names & gi.Title & ";"
                ElseIf gi.FrameWorkElementSource IsNot Nothing Then
                    names = names & gi.FrameWorkElementSource.Name & ";"
                Else
                    names = names & ";"
                End If
            Next
            If Not String.IsNullOrEmpty(names) Then
                Return names
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            ' Values that are not clsGuiInfo are ignored without error.
            If TypeOf (value) Is clsGuiInfo Then

                Dim guiiControl As clsGuiInfo = CType(value, clsGuiInfo)
                If guiiControl IsNot Nothing Then
                    ' The item is recorded even when it is not shown below, so a later set with
                    ' the same object does not retry it.
                    If Not _lGuiObjectCenter.Contains(guiiControl) Then
                        _lGuiObjectCenter.Add(guiiControl)

                        ' The source is assigned to a Grid, so a source element of another type
                        ' fails the conversion.
                        Dim gg As Grid = guiiControl.FrameWorkElementSource
                        Dim pGrid As Grid = Nothing
                        If gg IsNot Nothing Then

                            If TypeOf (gg.Parent) Is Grid Then pGrid = gg.Parent
                        End If
                        ' The window only receives the item when its element currently sits inside
                        ' a parent Grid.
                        If pGrid IsNot Nothing Then

                            MainWindowInstance.AddControlCenter(guiiControl)
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Queues a registration whose parent is not known yet; restarting the timer makes a burst of
    ''' calls within 100 ms load together.
    ''' </summary>
    Public Sub PreloadSubmenue(gi As clsGuiInfo, location As DynamicButtonLocation)
        Dim dbi As DynamicButton = New DynamicButton()
        dbi.guiInfo = gi
        dbi.Location = location
        _preloadedSubmenues.Add(dbi)

        InitializeDelay.Stop()
        InitializeDelay.Start()
    End Sub

    ''' <summary>
    ''' LoadSubMenu runs with keepInStack True so it does not remove entries from
    ''' _preloadedSubmenues while the For Each walks it, which would end the loop with a
    ''' modified-collection error; processed entries are removed afterwards.
    ''' </summary>
    Public Sub PostLoadSubmenu()
        Dim ll As List(Of DynamicButton) = New List(Of DynamicButton)()

        For Each btn As DynamicButton In _preloadedSubmenues
            Me.LoadSubMenu(btn.guiInfo, btn.Location, True)
            ll.Add(btn)
        Next

        While ll.Count > 0
            _preloadedSubmenues.Remove(ll(0))
            ll.RemoveAt(0)
        End While
    End Sub

    ''' <summary>
    ''' Group key: the parent's GroupName when the parent is an IBase, otherwise the item's own
    ''' title; e.g. an item under a plugin with GroupName Measurement gives Measurement, an item
    ''' without a parent gives its Title.
    ''' </summary>
    Public Shared Function GetTitleOfGuiInfo(gi As clsGuiInfo) As String
        Dim main As String = ""
        If gi.Parent IsNot Nothing AndAlso TypeOf gi.Parent Is IBase Then
            main = TryCast(gi.Parent, IBase).GroupName
        Else
            main = gi.Title
        End If
        Return main
    End Function


    ''' <summary>
    ''' An empty or Nothing group key skips everything: no title button, no submenu button and no
    ''' removal from the queue.
    ''' </summary>
    Private Sub LoadSubMenu(gi As clsGuiInfo, location As DynamicButtonLocation, keepInStack As Boolean)
        Dim main As String = GetTitleOfGuiInfo(gi)
        If Not String.IsNullOrEmpty(main) Then
            ' A new group gets its colour from the count before adding, so the first group uses
            ' GetColor(0), the second GetColor(1), and so on.
            Dim found As Boolean = _titleMenuButtons.Any(Function(u) u.Key = main)
            Dim dbi As DynamicButton
            If found = False Then
                Dim ucTMB As ucTitleCheckBox = dynBtnHelper.CreateTitleMenu(GetTitleOfGuiInfo(gi))
                ucTMB.KeyColor = ColorTable.GetColor(_titleMenuButtons.Count)
                _titleMenuButtons.Add(ucTMB)
                MainWindowInstance.RefreshTitleMenuButtons(_titleMenuButtons)
            End If

            ' A Nothing result from the helper adds no button and skips the submenu refresh.
            dbi = dynBtnHelper.CreateDynamicSubMenuButton(gi, location)

            If dbi IsNot Nothing Then
                _subMenuButtons.Add(dbi)
                MainWindowInstance.RefreshSubmenu(_subMenuButtons)
            End If

            ' Direct calls remove a matching queued entry by reference; PostLoadSubmenu removes
            ' its entries itself after its loop.
            If Not keepInStack Then
                Dim foundIFO = _preloadedSubmenues.FirstOrDefault(Function(u) u.guiInfo Is gi)
                If foundIFO IsNot Nothing Then _preloadedSubmenues.Remove(foundIFO)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Getter lists the titles of left-side buttons, e.g. "A;B;", or Nothing when there are none.
    ''' Setter ignores items already loaded or queued, loads items with a parent at once and queues
    ''' the rest; PropertyChanged is raised for every clsGuiInfo value, duplicates included.
    ''' </summary>
    Public Property LeftSubmenuButton As Object
        Get
            Dim names As String = ""
            For Each gi As DynamicButton In _subMenuButtons.Where(Function(u) u.Location = DynamicButtonLocation.Left)
                names = names & gi.guiInfo.Title & ";"
            Next
            If Not String.IsNullOrEmpty(names) Then
                Return names
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If TypeOf (value) Is clsGuiInfo Then
                If _subMenuButtons.Any(Function(u) u.guiInfo Is value) = False AndAlso
                                _preloadedSubmenues.Any(Function(u) u.guiInfo Is value) = False Then
                    If CType(value, clsGuiInfo).Parent IsNot Nothing Then
                        LoadSubMenu(CType(value, clsGuiInfo), DynamicButtonLocation.Left, False)
                    Else
                        PreloadSubmenue(CType(value, clsGuiInfo), DynamicButtonLocation.Left)
                    End If
                End If

                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as LeftSubmenuButton, for the right-side location.
    ''' </summary>
    Public Property RightSubmenuButton As Object
        Get
            Dim names As String = ""
            For Each gi As DynamicButton In _subMenuButtons.Where(Function(u) u.Location = DynamicButtonLocation.Right)
                names = names & gi.guiInfo.Title & ";"
            Next
            If Not String.IsNullOrEmpty(names) Then
                Return names
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If TypeOf (value) Is clsGuiInfo Then
                If _subMenuButtons.Any(Function(u) u.guiInfo Is value) = False AndAlso
                        _preloadedSubmenues.Any(Function(u) u.guiInfo Is value) = False Then
                    If CType(value, clsGuiInfo).Parent IsNot Nothing Then
                        LoadSubMenu(CType(value, clsGuiInfo), DynamicButtonLocation.Right, False)
                    Else
                        PreloadSubmenue(CType(value, clsGuiInfo), DynamicButtonLocation.Right)
                    End If
                End If
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Unlike the other locations, no button is created: the item's Grid is moved into the window's
    ''' top toolbar. Nothing is added to _subMenuButtons or _preloadedSubmenues, so repeated sets
    ''' are guarded only by the Children.Contains check.
    ''' </summary>
    Public Property TopToolbarSubmenuButton As Object
        Get
            Dim names As String = ""
            For Each gi As DynamicButton In _subMenuButtons.Where(Function(u) u.Location = DynamicButtonLocation.TopToolbar)
                names = names & gi.guiInfo.Title & ";"
            Next
            If Not String.IsNullOrEmpty(names) Then
                Return names
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If TypeOf (value) Is clsGuiInfo Then
                If _subMenuButtons.Any(Function(u) u.guiInfo Is value) = False AndAlso
                        _preloadedSubmenues.Any(Function(u) u.guiInfo Is value) = False Then

                    Dim co = CType(value, clsGuiInfo).FrameWorkElementSource
                    ' The source is converted to UIElement, so a non-UIElement source throws here.
                    Dim cc As UIElement = CType(co, UIElement)
                    If cc IsNot Nothing Then
                        If MainWindowInstance.TopToolbarPresenter.Children.Contains(cc) = False Then
                            ' Only a Grid whose current parent is also a Grid is moved; other
                            ' elements are left where they are.
                            If TypeOf (cc) Is Grid Then
                                Dim g As Grid = CType(cc, Grid)
                                If g.Parent IsNot Nothing Then
                                    If TypeOf (g.Parent) Is Grid Then
                                        Dim w As Grid = g.Parent
                                        ' A WPF element can have only one parent, so it must be
                                        ' removed from the old Grid before the toolbar can add it.
                                        w.Children.Remove(g)

                                        Me.MainWindowInstance.TopToolbarPresenter.Children.Add(g)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Friend _preloadedSubmenues As List(Of DynamicButton) = New List(Of DynamicButton)()
    ''' <summary>
    ''' -1 means no panel has been applied yet, so the first assignment of any real index navigates.
    ''' </summary>
    Private _PanelIndex As Integer = -1

    ''' <summary>
    ''' The equality check stops the loop with the window's PropertyChanged handler, which writes
    ''' the flow's index back here; PropertyChanged is raised even when the value is unchanged.
    ''' </summary>
    Public Property PanelIndex As Integer
        Get
            Return _PanelIndex
        End Get
        Set(value As Integer)
            If _PanelIndex <> value Then
                _PanelIndex = value
                MainWindowInstance.flow.NavigateTo(_PanelIndex)
                MainWindowInstance.SetPanelIndex(_PanelIndex)
            End If
            MyBase.OnPropertyChanged(Guid)
        End Set

    End Property

    Private _Show3DOverview As Boolean

    ''' <summary>
    ''' The equality check ends the round trip through the window, whose Show3DOverview change
    ''' notification sets this property again.
    ''' </summary>
    Public Property Show3DOverview As Boolean
        Get
            Return _Show3DOverview
        End Get
        Set(value As Boolean)
            If _Show3DOverview <> value Then
                _Show3DOverview = value
                MainWindowInstance.Show3DOverview = _Show3DOverview
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads and navigates by group name directly on the flow; no backing field is kept.
    ''' </summary>
    Public Property PanelGroupName As String
        Get
            Return MainWindowInstance.flow.SelectedObjectGroupName
        End Get
        Set(value As String)
            If value <> MainWindowInstance.flow.SelectedObjectGroupName Then
                MainWindowInstance.flow.NavigateTo(value)
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    ''' <summary>
    '''     Center_TopElement
    ''' </summary>
    Friend _subMenuButtons As List(Of DynamicButton) = New List(Of DynamicButton)()

    ''' <summary>
    ''' Same rules as LeftSubmenuButton, for the top location.
    ''' </summary>
    Public Property TopSubmenuButton As Object
        Get
            Dim names As String = ""
            For Each gi As DynamicButton In _subMenuButtons.Where(Function(u) u.Location = DynamicButtonLocation.Top)
                names = names & gi.guiInfo.Title & ";"
            Next
            If Not String.IsNullOrEmpty(names) Then
                Return names
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If TypeOf (value) Is clsGuiInfo Then
                If _subMenuButtons.Any(Function(u) u.guiInfo Is value) = False AndAlso
                        _preloadedSubmenues.Any(Function(u) u.guiInfo Is value) = False Then
                    If CType(value, clsGuiInfo).Parent IsNot Nothing Then
                        LoadSubMenu(CType(value, clsGuiInfo), DynamicButtonLocation.Top, False)
                    Else
                        PreloadSubmenue(CType(value, clsGuiInfo), DynamicButtonLocation.Top)
                    End If
                End If
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Same rules as LeftSubmenuButton, for the first bottom location.
    ''' </summary>
    Public Property Bottom1SubmenuButton As Object
        Get
            Dim names As String = ""
            For Each gi As DynamicButton In _subMenuButtons.Where(Function(u) u.Location = DynamicButtonLocation.Bottom1)
                names = names & gi.guiInfo.Title & ";"
            Next
            If Not String.IsNullOrEmpty(names) Then
                Return names
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If TypeOf (value) Is clsGuiInfo Then
                If _subMenuButtons.Any(Function(u) u.guiInfo Is value) = False AndAlso
                        _preloadedSubmenues.Any(Function(u) u.guiInfo Is value) = False Then
                    If CType(value, clsGuiInfo).Parent IsNot Nothing Then
                        LoadSubMenu(CType(value, clsGuiInfo), DynamicButtonLocation.Bottom1, False)
                    Else
                        PreloadSubmenue(CType(value, clsGuiInfo), DynamicButtonLocation.Bottom1)
                    End If
                End If
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as LeftSubmenuButton, for the second bottom location.
    ''' </summary>
    Public Property Bottom2SubmenuButton As Object
        Get
            Dim names As String = ""
            For Each gi As DynamicButton In _subMenuButtons.Where(Function(u) u.Location = DynamicButtonLocation.Bottom2)
                names = names & gi.guiInfo.Title & ";"
            Next
            If Not String.IsNullOrEmpty(names) Then
                Return names
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If TypeOf (value) Is clsGuiInfo Then
                If _subMenuButtons.Any(Function(u) u.guiInfo Is value) = False AndAlso
                        _preloadedSubmenues.Any(Function(u) u.guiInfo Is value) = False Then
                    If CType(value, clsGuiInfo).Parent IsNot Nothing Then
                        LoadSubMenu(CType(value, clsGuiInfo), DynamicButtonLocation.Bottom2, False)
                    Else
                        PreloadSubmenue(CType(value, clsGuiInfo), DynamicButtonLocation.Bottom2)
                    End If
                End If
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property

#End Region


    ''' <summary>
    ''' True shows the window and false closes it through CloseInstance; disconnecting also goes
    ''' through MainWindowInstance, so a window never shown is created first. The locker overlay
    ''' then follows the run state.
    ''' </summary>
    Public Overrides Property Connect() As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            If _Connect <> value Then
                _Connect = value
                If _Connect Then
                    MainWindowInstance.Show()
                Else
                    MainWindowInstance.CloseInstance()
                End If
                UpdateConnectAndRun()
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Running only changes the locker overlay; the window stays as it is.
    ''' </summary>
    Public Overrides Property Run() As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            If _Run <> value Then
                _Run = value
                UpdateConnectAndRun()
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    Private _adminEdit As Boolean
    ''' <summary>
    ''' Passed straight to the window on each change; no other effect here.
    ''' </summary>
    Public Property AdminEdit() As Boolean
        Get
            Return _adminEdit
        End Get
        Set(value As Boolean)
            If _adminEdit <> value Then
                _adminEdit = value
                MainWindowInstance.AdminEdit = _adminEdit
                MyBase.OnPropertyChanged(Guid)
            End If
        End Set

    End Property

    ''' <summary>
    ''' The locker grid is visible whenever not running, e.g. Connect True with Run False shows the
    ''' window with the locker shown.
    ''' </summary>
    Private Sub UpdateConnectAndRun()
        If MainWindowInstance IsNot Nothing Then
            If _Run Then
                MainWindowInstance.LockerGrid.Visibility = Windows.Visibility.Collapsed
            Else
                MainWindowInstance.LockerGrid.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

#Region "Ribbonmenue functions"

#End Region

    ''' <summary>
    ''' SETMAINWINDOWTITLE stores Param1 and Param2 as strings and updates the title on the window's
    ''' dispatcher, so callers on other threads can use it; GETMAINWINDOWTITLE returns the composed
    ''' title. Every command, these two included, is then passed to the base, whose return value is
    ''' returned.
    ''' </summary>
    Public Overrides Function ReceivingMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object,
                                             ByRef Result As Object) As Integer
        If Command = "SETMAINWINDOWTITLE" Then
            cTitle.AddTitleItem(CStr(Param1), CStr(Param2))
            MainWindowInstance.Dispatcher.BeginInvoke(
                Sub()
                    MainWindowInstance.Title = cTitle.GetTitle()
                End Sub)
        ElseIf Command = "GETMAINWINDOWTITLE" Then
            Result = cTitle.GetTitle()
        End If
        Return MyBase.ReceivingMessage(sender, Command, Param1, Param2, Result)
    End Function

    ''' <summary>
    ''' GETGROUPCOLOR expects a clsGuiInfo in Param1 and is answered here without reaching the base;
    ''' the loop does not stop at a match, so the last matching button's colour is returned, and
    ''' Result is left unchanged when no group matches.
    ''' </summary>
    Public Overrides Sub OnSendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object,
                                       ByRef Result As Object)
        Select Case Command
            Case "GETGROUPCOLOR"
                For Each tmb As ucTitleCheckBox In _titleMenuButtons
                    If tmb.Key = GetTitleOfGuiInfo(CType(Param1, clsGuiInfo)) Then
                        Result = tmb.KeyColor
                    End If
                Next
            Case Else
                MyBase.OnSendMessage(sender, Command, Param1, Param2, Result)
        End Select
    End Sub
    ''' <summary>
    ''' Param1 is a panel name; an unknown name gives index -1 and is ignored.
    ''' </summary>
    Sub Instance_MessageReceived(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)
        Select Case Command
            Case "NavigateTo"
                If MainWindowInstance.flow.GetIndex(CStr(Param1)) <> -1 Then
                    MainWindowInstance.flow.NavigateTo(MainWindowInstance.flow.GetIndex(CStr(Param1)))
                End If
        End Select
    End Sub

#Region "Plugin specific Code -> adapt it !"
    ''' <summary>
    '''   kills the property manager
    ''' </summary>
    Public Sub KillPropertyManager()
        ' Only acts while the window is visible: it hides the window and sends Main/Exit through
        ' OnSendMessage, which passes it to the base; obj is only there to fill the ByRef result.
        If MainWindowInstance.Visibility = Visibility.Visible Then
            MainWindowInstance.Visibility = Visibility.Hidden
            Dim obj As Object = New Object()
            OnSendMessage(Me, "Main", "Exit", Nothing, obj)
        End If
    End Sub

#End Region


#Region "Internal properties -> Do not change these !"

#End Region

    ''' <summary>
    ''' Stopping first makes the timer one-shot; otherwise it would fire every 100 ms.
    ''' </summary>
    Private Sub InitializeDelay_Tick(sender As Object, e As EventArgs) Handles InitializeDelay.Tick
        InitializeDelay.Stop()

        If _preloadedSubmenues.Count > 0 Then
            PostLoadSubmenu()
        End If
    End Sub

    ''' <summary>
    ''' Because _PanelIndex starts at -1, this first sync normally navigates and sets the window's
    ''' panel index to the flow's initial selection.
    ''' </summary>
    Private Sub _MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles _MainWindow.Loaded
        Me.PanelIndex = MainWindowInstance.flow.SelectedIndex
    End Sub
    ''' <summary>
    ''' Changes made in the window are mirrored into this object's properties, which notify the
    ''' plugin framework.
    ''' </summary>
    Private Sub _MainWindow_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _MainWindow.PropertyChanged
        If e.PropertyName = "Show3DOverview" Then
            Me.Show3DOverview = _MainWindow.Show3DOverview
            Me.PanelIndex = MainWindowInstance.flow.SelectedIndex
        ElseIf e.PropertyName = "PanelIndex" Then
            Me.PanelIndex = MainWindowInstance.flow.SelectedIndex
        End If
    End Sub

    ''' <summary>
    ''' SelectedPanelIndex carries the index in Param2; all other window messages go through
    ''' OnSendMessage, so GETGROUPCOLOR queries from the window are answered here.
    ''' </summary>
    Private Sub _MainWindow_SendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) Handles _MainWindow.SendMessage
        If Command = "SelectedPanelIndex" Then
            Me.PanelIndex = CInt(Param2)
        Else
            Me.OnSendMessage(sender, Command, Param1, Param2, Result)
        End If
    End Sub

    ''' <summary>
    ''' Second, delayed refresh without auto-generation; stopping first keeps it to one pass per
    ''' start.
    ''' </summary>
    Private Sub TmrLanguageRefresh_Tick(sender As Object, e As EventArgs) Handles TmrLanguageRefresh.Tick
        TmrLanguageRefresh.Stop()
        RefreshLanguage(False)
    End Sub

End Class
End Namespace
