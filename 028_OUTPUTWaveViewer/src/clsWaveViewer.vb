' Output plugin that drives a wave display held in a lazily created WndFullScreen. GuiInfoPanel
' hands the window's GridChild to the host as a panel, and Run is passed on to the window. A
' FrequencySet's Frequency, PowerPercent and WaveForm are copied to ucWaves1 when the set is
' assigned and again on each later change event. Each property setter raises OnPropertyChanged
' with the plugin Guid.
Imports FrequencyInterfaceLibrary
Imports System.ComponentModel


Public Class clsWaveViewer
    Inherits MAINInterface.TB.Projects.PluginManager.clsOutputTemplate

    Public Sub New()
        MyBase.New()
        ClassDescription = "Start a wave simulation"
    End Sub

    Private WithEvents _Window As WndFullScreen

    Private _GuiInfoPanel As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
    Public Property GuiInfoPanel As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
        Get
            ' The getter builds the panel on first read, so callers never get Nothing from it.
            If _GuiInfoPanel Is Nothing Then SetPanel()
            Return _GuiInfoPanel
        End Get
        Set(ByVal value As MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
            _GuiInfoPanel = value
            SetPanel()
            OnPropertyChanged(Guid)
        End Set
    End Property

    Private ReadOnly Property WindowInstance As WndFullScreen
        Get
            ' The window is created once, on first use, and is shared by the panel, Run and
            ' frequency code, so all of them act on the same ucWaves1.
            If _Window Is Nothing Then _Window = New WndFullScreen
            Return _Window
        End Get
    End Property


    Private Sub SetPanel()
        If _GuiInfoPanel Is Nothing Then _GuiInfoPanel = New MAINInterface.TB.Projects.PluginManager.clsGuiInfo
        ' Reading GuiInfoPanel here does not re-enter SetPanel, because the field was filled on
        ' the line above.
        GuiInfoPanel.FrameWorkElementSource = WindowInstance.GridChild

    End Sub

   
    Public Overrides Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(ByVal value As Boolean)
            If Not _Run = value Then
                _Run = value
                WindowInstance.Run = _Run

                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Private WithEvents _FrequencyItem As FrequencySet
    Public Property FrequencyItem As FrequencySet
        Get
            Return _FrequencyItem
        End Get
        Set(ByVal value As FrequencySet)
            If Not _FrequencyItem Is value Then
                ' WithEvents moves the handler from the old set to the new one; the values already on
                ' the new set are pushed to the display here, later changes through the handler.
                _FrequencyItem = value
                If value IsNot Nothing Then
                    WindowInstance.ucWaves1.Frequency = value.Frequency
                    WindowInstance.ucWaves1.AmplitudePercent = value.PowerPercent
                    WindowInstance.ucWaves1.WaveForm = value.WaveForm
                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private Sub _FrequencyItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _FrequencyItem.PropertyChanged
        ' Other property names are ignored, so only these three values reach the display.
        Select Case e.PropertyName
            Case "Frequency"
                WindowInstance.ucWaves1.Frequency = _FrequencyItem.Frequency

            Case "PowerPercent"
                WindowInstance.ucWaves1.AmplitudePercent = _FrequencyItem.PowerPercent

            Case "WaveForm"
                WindowInstance.ucWaves1.WaveForm = _FrequencyItem.WaveForm

        End Select
    End Sub

End Class
