''' <summary>
''' Wraps a single frmEditor instance, created with the object, and exposes it to the rest of the
''' program without handing out the form itself. Each editor event it handles is re-raised unchanged
''' as this class's own event, so callers subscribe here rather than on the form. Methods and
''' properties pass straight through to the editor. The exceptions are Show, which also repositions
''' the window when several screens exist, and LoadSetting, which copies the editor's last loaded
''' file afterwards.
''' </summary>
Public Class clsPropertyManager
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this form; it is built when the manager
    ''' is constructed.
    ''' </summary>
    Private WithEvents fEditor As New frmEditor
    ''' <summary>
    ''' Set only by LoadSetting here; between calls it holds the file recorded by the last call.
    ''' </summary>
    Public LastLoadedFile As IO.FileInfo
#Region "Events"
    Public Event Closing(sender As Object, e As FormClosingEventArgs)
    Public Event Closed(sender As Object, e As FormClosedEventArgs)
    Public Event ConnectionChangedInfo(ConnFrom As String, ConnTo As String, Active As Boolean)
    Public Event PaintPropertyLoaded(PaintProp As String, Active As Boolean)
    Public Event PaintPropertySelected(PaintProp As String)
    Public Event OperatingPluginLoading(Plugin As MAINInterface.TB.Projects.PluginManager.IBase, OperatingCount As Integer, OperatingCountTotal As Integer, ByRef Cancel As Boolean)
    Public Event OperatingPluginLoaded(Plugin As MAINInterface.TB.Projects.PluginManager.IBase, OperatingCount As Integer, OperatingCountTotal As Integer, Active As Boolean)
    Public Event AvailablePluginLoaded(Plugin As MAINInterface.TB.Projects.PluginManager.IBase, Active As Boolean, AssemblyCodeBase As String)
    Public Event AvailablePluginsLoaded()
#End Region

#Region "Events Interaction"
    Private Sub fEditor_AvailablePluginLoaded(Plugin As MAINInterface.TB.Projects.PluginManager.IBase, Active As Boolean, AssemblyCodeBase As String) Handles fEditor.AvailablePluginLoaded
        RaiseEvent AvailablePluginLoaded(Plugin, Active, AssemblyCodeBase)
    End Sub

    Private Sub fEditor_ConnectionChangedInfo(ConnFrom As String, ConnTo As String, Active As Boolean) Handles fEditor.ConnectionChangedInfo
        RaiseEvent ConnectionChangedInfo(ConnFrom, ConnTo, Active)
    End Sub

    Private Sub fEditor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles fEditor.FormClosing
        ' The same FormClosingEventArgs reaches listeners, so one that sets e.Cancel keeps the
        ' editor open.
        RaiseEvent Closing(sender, e)
    End Sub

    Private Sub fEditor_PropertyLoaded(PropertyTitle As String, Active As Boolean) Handles fEditor.PaintPropertyLoaded
        RaiseEvent PaintPropertyLoaded(PropertyTitle, Active)
    End Sub

    Private Sub fEditor_OperatingPluginLoading(Plugin As MAINInterface.TB.Projects.PluginManager.IBase, OperatingCount As Integer, OperatingCountTotal As Integer, ByRef Cancel As Boolean) Handles fEditor.OperatingPluginLoading
        ' Cancel is ByRef on both events, so a listener that sets it to True passes that value
        ' back through this handler to the editor's raise.
        RaiseEvent OperatingPluginLoading(Plugin, OperatingCount, OperatingCountTotal, Cancel)
    End Sub

    Private Sub fEditor_PluginLoaded(Plugin As MAINInterface.TB.Projects.PluginManager.IBase, OperatingCount As Integer, OperatingCountTotal As Integer, Active As Boolean) Handles fEditor.OperatingPluginLoaded
        RaiseEvent OperatingPluginLoaded(Plugin, OperatingCount, OperatingCountTotal, Active)
    End Sub

    Private Sub fEditor_AvailablePluginsLoaded() Handles fEditor.AvailablePluginsLoaded
        RaiseEvent AvailablePluginsLoaded()
    End Sub

    Private Sub fEditor_FormClosed(sender As Object, e As FormClosedEventArgs) Handles fEditor.FormClosed
        RaiseEvent Closed(sender, e)
    End Sub

#End Region

#Region "Methods"

    Public Sub LoadSetting(CreateNewPluginsAndConnectionsIfNeeded As Boolean)
        fEditor.LoadSetting(CreateNewPluginsAndConnectionsIfNeeded)
        ' Read after loading so it reflects the file the editor just loaded.
        LastLoadedFile = fEditor.LastLoadedFile
    End Sub


    Public Sub DisconnectAndOverwriteAllConnectionsAndRuns()
        fEditor.DisconnectAndOverwriteAllConnectionsAndRuns()
    End Sub

#End Region

#Region "Properties"
    Public Property ExtendedViewMode As Boolean
        Get
            Return fEditor.ExtendedViewMode
        End Get
        Set(value As Boolean)
            fEditor.ExtendedViewMode = value
        End Set
    End Property

    Public Property MainConnect As Boolean
        Get
            Return fEditor.MainConnect
        End Get
        Set(ByVal value As Boolean)
            fEditor.MainConnect = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only, like Connect: the state can be set from here but not read back.
    ''' </summary>
    Public WriteOnly Property Run As Boolean
        Set(value As Boolean)
            fEditor.Run = value
        End Set
    End Property

    Public WriteOnly Property Connect As Boolean
        Set(value As Boolean)
            fEditor.Connect = value
        End Set
    End Property

    Public ReadOnly Property OperatingPropertyCount As Integer
        Get
            Return fEditor.OperatingPropertyCount
        End Get
    End Property

    Public ReadOnly Property AvailablePropertyCount As Integer
        Get
            Return fEditor.AvailablePropertyCount
        End Get
    End Property
#End Region

    Public Sub RefreshPluginInfosFromDirectory()
        fEditor.RefreshPluginInfosFromDirectory()
    End Sub

    Public Sub Show()
        fEditor.Show()
        fEditor.Activate()
        ' With more than one screen, the left edge is placed 10 pixels past the primary screen's
        ' width, e.g. 1930 for a 1920-pixel primary. This runs after Show, so the form first
        ' appears at its default place before moving.
        If Screen.AllScreens.Length > 1 Then
            fEditor.Left = Screen.PrimaryScreen.Bounds.Width + 10
        End If
    End Sub

    Public Property Visible As Boolean
        Get
            Return fEditor.Visible
        End Get
        Set(ByVal Value As Boolean)
            fEditor.Visible = Value
        End Set
    End Property
End Class
