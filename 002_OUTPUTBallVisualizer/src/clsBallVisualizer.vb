' Exposes the ball simulation as an output plugin whose properties forward to a lazily created
' MainWindow. Its ChildGrid is handed to the host through a clsGuiInfo panel, the colour goes to
' the grid background, and the frequency collection and ball count go to the ucBall1 control. The
' count reaches the control only through Run, which applies BallCount when switched on and 0 when
' switched off. A count change while running therefore waits for the next restart. Each effective
' change raises OnPropertyChanged with the plugin's Guid.
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports FrequencyInterfaceLibrary
Imports System.Windows.Media
Public Class clsBallVisualizer
    Inherits clsOutputTemplate


    Private WithEvents _Window As MainWindow
    Private _GuiInfoPanel As clsGuiInfo

    Public Property GuiInfoPanel As clsGuiInfo
        Get
            ' First read builds the panel, which also creates the window.
            If _GuiInfoPanel Is Nothing Then
                SetPanel()
            End If
            Return _GuiInfoPanel
        End Get
        Set(value As clsGuiInfo)
            ' SetPanel overwrites the supplied panel's FrameWorkElementSource with this window's
            ' grid.
            _GuiInfoPanel = value
            SetPanel()
            OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private ReadOnly Property WindowInstance As MainWindow
        Get
            ' All window access goes through here, and _Window is never cleared, so one window
            ' exists per plugin instance.
            If Not _Window Is Nothing Then
            Else
                _Window = New MainWindow
            End If
            Return _Window
        End Get
    End Property

    Private Sub SetPanel()
        If _GuiInfoPanel Is Nothing Then
            _GuiInfoPanel = New clsGuiInfo
        End If
        GuiInfoPanel.FrameWorkElementSource = WindowInstance.ChildGrid
    End Sub

    Public Sub New()

        Me.ClassDescription = "Frequency to ball simulation"
    End Sub

    Private _BackgroundColor As System.Windows.Media.Color
    Public Property BackgroundColor As Color
        Get
            Return _BackgroundColor
        End Get
        Set(value As Color)
            If Not _BackgroundColor = value Then
                _BackgroundColor = value
                WindowInstance.ChildGrid.Background = New SolidColorBrush(_BackgroundColor)
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Private _FrequencySet As ObservableCollection(Of FrequencySet)
    Public Property FrequencySet As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencySet
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            ' Compares by reference, so reassigning the same collection neither reaches the
            ' control nor raises a change.
            If Not _FrequencySet Is value Then
                _FrequencySet = value
                WindowInstance.ucBall1.FrequencyItems = _FrequencySet
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Private _BallCount As Integer = 1
    Public Property BallCount As Integer
        Get
            Return _BallCount
        End Get
        Set(value As Integer)
            If Not _BallCount = value Then
                ' Stored only; Run decides when the control receives it.
                _BallCount = value
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Overrides Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            If Not _Run = value Then
                _Run = value
                If _Run = True Then
                    WindowInstance.ucBall1.BallCount = BallCount
                Else
                    ' Switching off only sets the count to 0; the window stays alive.
                    WindowInstance.ucBall1.BallCount = 0
                End If
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property


End Class
