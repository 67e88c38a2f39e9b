Imports System.Threading
Imports AudioEngine.dsp
Imports MAINInterface
Imports MAINInterface.TB
Imports MAINInterface.TB.Audio
Imports MAINInterface.TB.Projects.PluginManager
Imports MAINInterface.TB.Projects.PluginManager.pluginInterface
Imports JalteRio.TB.SystemMain
Imports JalteRio.TB.Misc
Partial Public Class ucEditor
    Inherits System.Windows.Forms.UserControl

    Private _UseMouseScroll As Boolean
    ''' <summary>
    ''' If set, the user can scroll by using the mouse wheel
    ''' </summary>
    ''' <value>True, if the mousewheel should be used to scroll</value>
    ''' <returns>True, if the mousewheel should be used to scroll</returns>
    ''' <remarks>Default is False</remarks>
    Public Property UseMouseScroll As Boolean
        Get
            Return _UseMouseScroll
        End Get
        Set(value As Boolean)
            _UseMouseScroll = value
        End Set
    End Property

    Private _UseForwardProperty As Boolean
    Public Property UseForwardProperty As Boolean
        Get
            Return _UseForwardProperty
        End Get
        Set(value As Boolean)
            _UseForwardProperty = value
        End Set
    End Property

    Private _UseMonitorProperty As Boolean
    Public Property UseMonitorProperty As Boolean
        Get
            Return _UseMonitorProperty
        End Get
        Set(value As Boolean)
            _UseMonitorProperty = value
        End Set
    End Property

    ''' <summary>
    ''' All commands which will active any plugin
    ''' </summary>
    ''' <remarks>This class is used to enhance and manage the Plugins of "The Box"</remarks>
    Private WithEvents cPiaPlugins As clsPiaPlugins

    ''' <summary>
    ''' If set, the UserControl will draw all Property names
    ''' </summary>
    ''' <value>True, if the user control should draw all Property names</value>
    ''' <returns>True, if the user control should draw all Property names</returns>
    Public Property DrawPropertyNames As Boolean
        Get
            Return _DrawPropertyNames
        End Get
        Set(value As Boolean)
            _DrawPropertyNames = value
            ' Redraws on every assignment, even when the value does not change.
            RefreshUserControl()
        End Set
    End Property

    ''' <summary>
    ''' If set, the UserControl will draw all marked lines
    ''' </summary>
    ''' <value>True, if the User Control should draw all marked lines</value>
    ''' <returns>True, if the User Control should draw all marked lines</returns>
    Public Property DrawLines As Boolean
        Get
            Return _DrawLines
        End Get
        Set(value As Boolean)
            _DrawLines = value
            ' Redraws on every assignment, even when the value does not change.
            RefreshUserControl()
        End Set
    End Property

    ''' <summary>
    ''' If set, the UserControl will draw all Property values
    ''' </summary>
    ''' <value>True, if the User Control should draw all Property values</value>
    ''' <returns>True, if the User Control should draw all Property values</returns>
    Public Property DrawValues As Boolean
        Get
            Return _DrawValues
        End Get
        Set(value As Boolean)
            _DrawValues = value
            ' Redraws on every assignment, even when the value does not change.
            RefreshUserControl()
        End Set
    End Property

    ''' <summary>
    ''' Gets, sets, whether or not a form should be shown, that has a list of connections
    ''' </summary>
    ''' <value>True, whether or not a form should be shown, that has a list of connections</value>
    ''' <returns>True, whether or not a form should be shown, that has a list of connections</returns>
    Public Property ShowConnections As Boolean
        Get
            ' True only when the form exists and is visible. A hidden form still counts as not
            ' shown.
            If fConnections Is Nothing Then Return False
            If fConnections.Visible = False Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                ' The form is reused on later shows, and created anew after it was closed.
                If fConnections Is Nothing OrElse fConnections.IsDisposed Then fConnections = New frmConnections
                fConnections.Show()
                ' The connection list is passed on every show, so a reopened form gets the current
                ' list.
                fConnections.SetConnectionList(_LConnections)
            Else
                ' Hides instead of disposing, so the same instance is reused next time. Setting
                ' False before the form exists does nothing.
                If fConnections IsNot Nothing Then fConnections.Visible = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets, sets the last selected connection index
    ''' </summary>
    ''' <value>Last selected connection index</value>
    ''' <returns>Last selected connection index</returns>
    Public Property LastSelectedConnectionIndex As Integer
        Set(value As Integer)
            ' Returns early on an unchanged value, so SelectedConnectionChanged fires only on a
            ' real change.
            If _LastSelectedConnectionIndex = value Then Exit Property
            _LastSelectedConnectionIndex = value
            RaiseEvent SelectedConnectionChanged(_LastSelectedConnectionIndex)
        End Set
        Get
            Return _LastSelectedConnectionIndex
        End Get
    End Property

    ''' <summary>
    ''' Gets, sets the last selected plugin index
    ''' </summary>
    ''' <value>Last selected plugin index</value>
    ''' <returns>Last selected plugin index</returns>
    Public Property LastSelectedPluginIndex As Integer
        Set(value As Integer)
            ' Unlike LastSelectedConnectionIndex, this raises no event and stores even an
            ' unchanged value.
            _LastSelectedPluginIndex = value
        End Set
        Get
            Return _LastSelectedPluginIndex
        End Get
    End Property



    ''' <summary>
    ''' Gets the operating property count
    ''' </summary>
    ''' <value>Operating Plugin Count</value>
    ''' <returns>OperatingPlugin Count</returns>
    Public ReadOnly Property OperatingPropertyCount As Integer
        Get
            ' A positive stored count overrides the live count. Zero or a negative value falls
            ' back to cPiaPlugins, so 0 means the live number, while 3 returns 3 however many
            ' plugins are running.
            If _OperatingPluginCount > 0 Then
                Return _OperatingPluginCount
            Else
                ' Needs cPiaPlugins assigned, otherwise reading this property throws.
                Return cPiaPlugins.OperatingPluginCount
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the available property count
    ''' </summary>
    ''' <value>Available Plugin Count</value>
    ''' <returns>Available Plugin Count</returns>
    Public ReadOnly Property AvailablePropertyCount As Integer
        Get
            Return cPiaPlugins.AvailablePluginCount
        End Get
    End Property

    ''' <summary>
    ''' The main connector PlugIn
    ''' </summary>
    ''' <returns>The PluginInstance</returns>
    Private Function MainConnectorInstance() As IBase
        ' Creates the main connector only on the first call and caches it for later calls. If no
        ' paint plugin for it turns up after the add, _MainConnector stays Nothing and the next
        ' call runs the whole load-and-add sequence again.
        If _MainConnector Is Nothing Then
            Dim cplg As clsPaintPlugin = GetPaintPlugin(FindFlag.ClassName, _strMainConnector)
            Dim tInfo As clsPiaPlugins.PluginInfoStructure = Nothing
            ' Matches by suffix, so a class name that is only qualified differently still counts.
            ' If several plugins match, the last one in the dictionary wins. If none match, tInfo
            ' stays Nothing when it is passed to LoadPiaDll.
            For Each tInfoItem As clsPiaPlugins.PluginInfoStructure In cPiaPlugins.LAvailablePluginInfos.Values
                ' Skips plugins with a missing class name, since calling EndsWith on Nothing would
                ' throw.
                If String.IsNullOrEmpty(tInfoItem.ClassName) = False Then
                    If tInfoItem.ClassName.EndsWith(_strMainConnector) Then
                        tInfo = tInfoItem
                    End If
                End If

            Next tInfoItem
            ' LoadPiaDll adds the main connector as operating plugin. The paint plugin is then
            ' looked up again because the lookup above ran before the add.
            LoadPiaDll(tInfo)
            cplg = GetPaintPlugin(FindFlag.ClassName, _strMainConnector)
            If cplg IsNot Nothing Then
                _MainConnector = cplg.Plugin
                _MainConnector.DatabaseFolder = AppPath(Reflection.Assembly.GetEntryAssembly)
                ' A new main connector is always placed at (200, 20) on the canvas, whatever
                ' position it had before.
                cplg.Position = New PointF(200, 20)
                ' Subscribes once only, because this block never runs again after _MainConnector
                ' is set.
                AddHandler _MainConnector.PropertyChanged, AddressOf MainConnector_PropertyChanged
            End If

        End If
        Return _MainConnector
    End Function

End Class
