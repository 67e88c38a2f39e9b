' Acts as a clsInputTemplate plugin whose GUI panel is the child grid of a MainWindow. The window
' is created lazily, so the first read of GuiInfoPanel or the first set of Connect or Run builds
' it. Connect shows the grid at full opacity when true and at 25% when false. Run is pushed into
' the window, whose timer only clicks children while it is true.
Imports System.ComponentModel
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Windows

Public Class clsDemoContent
    Inherits clsInputTemplate

    Sub New()
        ClassDescription = "create random interactive content"
    End Sub

#Region "Properties"
    Private WithEvents _Window As MainWindow
#End Region

#Region "Properties"
    Private _GuiInfoPanel As clsGuiInfo

    Public Property GuiInfoPanel As clsGuiInfo
        Get
            If _GuiInfoPanel Is Nothing Then SetPanel()
            Return _GuiInfoPanel
        End Get
        Set(value As clsGuiInfo)
            _GuiInfoPanel = value
            ' SetPanel always points the panel's FrameWorkElementSource at the window grid, so an
            ' assigned panel gets its source overwritten.
            SetPanel()
            OnPropertyChanged(Guid)
        End Set
    End Property

    Private ReadOnly Property WindowInstance As MainWindow
        Get
            If _Window Is Nothing Then _Window = New MainWindow
            Return _Window
        End Get
    End Property
#End Region

    Private Sub SetPanel()
        If _GuiInfoPanel Is Nothing Then _GuiInfoPanel = New clsGuiInfo
        ' The getter is safe to call here because _GuiInfoPanel is already non-null, so it does
        ' not recurse back into SetPanel.
        GuiInfoPanel.FrameWorkElementSource = WindowInstance.ChildGrid_InputGuiDemoContent
    End Sub

#Region "Control"
    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            MyBase.Connect = value
            If value Then
                WindowInstance.ChildGrid_InputGuiDemoContent.Opacity = 1
            Else
                WindowInstance.ChildGrid_InputGuiDemoContent.Opacity = 0.25
            End If
        End Set
    End Property


    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            ' The comparison uses the _Run field, so setting the same value again neither touches
            ' the window nor raises PropertyChanged.
            If _Run <> value Then
                _Run = value
                WindowInstance.Run = _Run
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
#End Region

End Class
