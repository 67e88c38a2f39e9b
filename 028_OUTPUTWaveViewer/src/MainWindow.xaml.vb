' Shows the wave viewer's panel in the main window: the viewer is created before
' InitializeComponent, and on load Init empties LayoutRoot, moves the panel grid into it, then
' connects and starts the viewer.
Imports System.Windows
Imports System.Windows.Controls
Imports MAINInterface.TB
Imports MAINInterface.TB.Projects.PluginManager


Class MainWindow
    Private WithEvents cWaveViewer As clsWaveViewer

    Private Sub cWaveViewer_PropertyChanged(ClassGuid As String) Handles cWaveViewer.PropertyChanged
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Init()
     
    End Sub

    Private Sub Init()
        LayoutRoot.Children.Clear()

        ' Reading builds the panel if it is missing, and writing it back runs SetPanel again and
        ' raises the change event.
        cWaveViewer.GuiInfoPanel = cWaveViewer.GuiInfoPanel


        Dim _g As Grid = CastWindowsControl(Of Grid)(cWaveViewer.GuiInfoPanel.FrameWorkElementSource)
        Dim _temp As Grid = Nothing
        _temp = CastWindowsControl(Of Grid)(_g.Parent)
        If Not _temp Is Nothing Then _temp.Children.Remove(_g)
        LayoutRoot.Children.Add(_g)

        cWaveViewer.Connect = True
        cWaveViewer.Run = True

    End Sub

    Public Sub New()
        cWaveViewer = New clsWaveViewer

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


End Class
