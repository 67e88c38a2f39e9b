' Output plugin that gathers GUI elements from other plugins into one MainWindow, which is created
' on first use. Assigning a clsGuiInfo to GuiObjectCenter or GuiObjectBottom records it. When its
' element sits in a Grid, the element is detached from that Grid and placed in the window's center
' or bottom area. GuiObjectButton queues entries, and a 250 ms DispatcherTimer rebuilds the
' window's button bar once assignments pause. Connect shows the window, and both Connect and Run
' update the locker overlay, which is collapsed only while Run is true. Messages raised by the
' window are forwarded to the host through OnSendMessage.
Imports MAINInterface
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Controls

Public Class clsMainWindow
    Inherits MAINInterface.TB.Projects.PluginManager.clsOutputTemplate

    ''' <summary>
    ''' Declared WithEvents so the window's SendMessage event reaches the handler at the end of the
    ''' class; it stays Nothing until MainWindowInstance first needs the window.
    ''' </summary>
    Private WithEvents _MainWindow As MainWindow
    Private ReadOnly Property MainWindowInstance As MainWindow
        Get
            If _MainWindow Is Nothing Then
                _MainWindow = New MainWindow
            End If
            Return _MainWindow
        End Get
    End Property

    Public Sub New()
        MyBase.new()

        Me.ClassDescription = "GUI for rendering plugins"

    End Sub
    ''' <summary>
    ''' Settings loading and saving are left entirely to the base class; this plugin adds no
    ''' settings of its own.
    ''' </summary>
    Public Overrides Function LoadSetting(ByRef fi As System.IO.FileInfo, ByRef OptionalMessage As String) As Integer
        Return MyBase.LoadSetting(fi, OptionalMessage)
    End Function
    Public Overrides Function SaveSetting(ByRef fi As System.IO.FileInfo, ByRef OptionalMessage As String) As Integer
        Return MyBase.SaveSetting(fi, OptionalMessage)
    End Function
    ''' <summary>
    ''' Entries shown in the window's center area; the Contains check keeps the same object from
    ''' being added twice.
    ''' </summary>
    Private _LGuiObjectCenter As New List(Of MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
    ''' <summary>
    ''' The getter joins one label per entry, each followed by ';', so titles "A" and "B" give
    ''' "A;B;". An empty list gives Nothing. The setter ignores any value that is not a clsGuiInfo.
    ''' </summary>
    Property GuiObjectCenter As Object
        Get
            Dim lstr As String = ""
            For Each gf As MAINInterface.TB.Projects.PluginManager.clsGuiInfo In _LGuiObjectCenter
                ' The title is preferred, then the element's Name. An entry with neither still
                ' adds ";", so the number of separators always equals the number of entries.
                If gf.Title IsNot Nothing Then
                    lstr &= gf.Title & ";"
                ElseIf Not gf.FrameWorkElementSource Is Nothing Then
                    lstr &= CType(gf.FrameWorkElementSource, Windows.FrameworkElement).Name & ";"
                Else
                    lstr &= ";"
                End If
            Next
            If Not String.IsNullOrEmpty(lstr) Then
                Return lstr
            End If
            Return Nothing

        End Get
        Set(value As Object)
            ' TypeOf on Nothing is False, so Nothing is ignored here as well.
            If Not TypeOf (value) Is MAINInterface.TB.Projects.PluginManager.clsGuiInfo Then Exit Property
            Dim lgi As MAINInterface.TB.Projects.PluginManager.clsGuiInfo = value
            If value IsNot Nothing Then
                If Not _LGuiObjectCenter.Contains(lgi) Then
                    _LGuiObjectCenter.Add(lgi)
                    ' FrameWorkElementSource is expected to be a Grid; any other element type
                    ' makes this conversion fail.
                    Dim lg As Grid = lgi.FrameWorkElementSource
                    Dim lParentGrid As Grid = Nothing
                    If TypeOf (lg.Parent) Is Grid Then
                        lParentGrid = lg.Parent
                    End If
                    ' A WPF element can have only one parent, so it is removed from its old Grid
                    ' before the window adopts it. An element not inside a Grid is still recorded
                    ' in the list but is never placed in the window.
                    If lParentGrid IsNot Nothing Then
                        lParentGrid.Children.Remove(lg)
                        MainWindowInstance.AddControlCenter(lgi.FrameWorkElementSource)
                    End If

                End If
            End If


        End Set

    End Property
    ''' <summary>
    ''' Entries for the bottom area; they follow the same rules as the center list, except that the
    ''' getter uses only Title, so a Nothing title adds just ";".
    ''' </summary>
    Private _LGuiObjectBottom As New List(Of MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
    Property GuiObjectBottom As Object
        Get
            Dim lstr As String = ""
            For Each gf As MAINInterface.TB.Projects.PluginManager.clsGuiInfo In _LGuiObjectBottom
                lstr &= gf.Title & ";"
            Next
            If Not String.IsNullOrEmpty(lstr) Then
                Return lstr
            End If
            Return Nothing

        End Get
        Set(value As Object)
            If Not TypeOf (value) Is MAINInterface.TB.Projects.PluginManager.clsGuiInfo Then Exit Property
            Dim lgi As MAINInterface.TB.Projects.PluginManager.clsGuiInfo = value
            If Not _LGuiObjectBottom.Contains(lgi) Then
                _LGuiObjectBottom.Add(lgi)


                Dim lg As Grid = lgi.FrameWorkElementSource
                Dim lParentGrid As Grid = Nothing
                If TypeOf (lg.Parent) Is Grid Then
                    lParentGrid = lg.Parent
                End If
                If lParentGrid IsNot Nothing Then
                    lParentGrid.Children.Remove(lg)
                    MainWindowInstance.AddControlBottom(lg)
                End If

            End If

        End Set
    End Property

    Private _AdminEdit As Boolean
    Public Property AdminEdit As Boolean
        Get
            ' Assigning to the property's own name sets the getter's return value in Visual Basic.
            AdminEdit = _AdminEdit

        End Get
        Set(value As Boolean)
            ' Returning early on an unchanged value avoids pushing it to the window again and
            ' raising a redundant change notification.
            If _AdminEdit = value Then Exit Property
            _AdminEdit = value
            MainWindowInstance.AdminEdit = _AdminEdit
            OnPropertyChanged(Guid)
        End Set
    End Property

    Private _Language As TB_Language_Editor.TB.SystemMain.Language.ILanguage
    ''' <summary>
    ''' Handed on to the window; the bar is rebuilt so buttons already shown get it too.
    ''' </summary>
    Public Property Language As TB_Language_Editor.TB.SystemMain.Language.ILanguage
        Get
            Return _Language
        End Get
        Set(value As TB_Language_Editor.TB.SystemMain.Language.ILanguage)
            ' The comparison is by reference, so assigning the same language object again does
            ' nothing.
            If value IsNot _Language Then
                _Language = value
                MainWindowInstance.LanguageSelected = value
                RefreshButtons()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Debounce timer for the button bar; it is created the first time a button entry is added.
    ''' </summary>
    Private WithEvents TmrRefreshButtons As DispatcherTimer
    Private _LGuiObjectButton As New List(Of MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
    Property GuiObjectButton As Object
        Get
            Dim lstr As String = ""
            For Each gf As MAINInterface.TB.Projects.PluginManager.clsGuiInfo In _LGuiObjectButton
                lstr &= gf.Title & ";"
            Next
            If Not String.IsNullOrEmpty(lstr) Then
                Return lstr
            End If
            Return Nothing

        End Get
        Set(value As Object)
            If Not TypeOf (value) Is MAINInterface.TB.Projects.PluginManager.clsGuiInfo Then Exit Property
            Dim lgi As MAINInterface.TB.Projects.PluginManager.clsGuiInfo = value
            If lgi IsNot Nothing AndAlso lgi.Parent IsNot Nothing AndAlso TypeOf (lgi.Parent) Is MAINInterface.TB.Projects.PluginManager.IBase Then
                Dim lGroupName As String = CType(lgi.Parent, MAINInterface.TB.Projects.PluginManager.IBase).GroupName
            End If


            ' Stop followed by Start restarts the full 250 ms wait. For example, five buttons
            ' added 100 ms apart cause a single rebuild 250 ms after the last one.
            If Not _LGuiObjectButton.Contains(lgi) Then
                _LGuiObjectButton.Add(lgi)
                If TmrRefreshButtons Is Nothing Then
                    TmrRefreshButtons = New DispatcherTimer
                    TmrRefreshButtons.Interval = TimeSpan.FromMilliseconds(250)
                End If
                TmrRefreshButtons.Stop()
                TmrRefreshButtons.Start()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Stopping first makes the timer fire once per burst of additions instead of repeating every
    ''' 250 ms.
    ''' </summary>
    Private Sub TmrRefreshButtons_Tick(sender As Object, e As EventArgs) Handles TmrRefreshButtons.Tick
        TmrRefreshButtons.Stop()
        RefreshButtons()
    End Sub
    ''' <summary>
    ''' The whole bar is cleared and rebuilt in list order rather than changed incrementally, which
    ''' is why a language change can reuse this method.
    ''' </summary>
    Private Sub RefreshButtons()
        MainWindowInstance.ClearButtons()
        For Each gf As MAINInterface.TB.Projects.PluginManager.clsGuiInfo In _LGuiObjectButton
            MainWindowInstance.AddNewPluginControl(gf)
        Next
    End Sub


    ''' <summary>
    ''' Setting true shows the window, creating it if needed; setting false does not hide it.
    ''' </summary>
    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            If _Connect <> value Then
                _Connect = value
                If _Connect Then
                    MainWindowInstance.Show()
                End If
                UpdateConnectAndRun()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            If _Run <> value Then
                _Run = value
                UpdateConnectAndRun()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Before the window exists this does nothing, so a Run change made before the first Connect
    ''' only shows on the overlay once Connect calls this method again.
    ''' </summary>
    Private Sub UpdateConnectAndRun()
        If _MainWindow IsNot Nothing Then
            If _Run Then
                MainWindowInstance.LockerGrid.Visibility = Visibility.Collapsed
            Else
                MainWindowInstance.LockerGrid.Visibility = Visibility.Visible
            End If

        End If
    End Sub

    ''' <summary>
    ''' Result is passed ByRef, so whatever the host writes back flows through to the window that
    ''' raised the message.
    ''' </summary>
    Private Sub _MainWindow_SendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) Handles _MainWindow.SendMessage
        OnSendMessage(Me, Command, Param1, Param2, Result)
    End Sub
End Class
