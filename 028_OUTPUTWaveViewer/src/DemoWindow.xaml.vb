' Demo host for the wave viewer: on load it creates and starts the viewer, gives it a new
' FrequencySet and moves its panel grid into LayoutRoot, showing any exception message as text
' instead; left clicks feed random values into the set.
Imports System.Windows
Imports System.Windows.Controls
Imports MAINInterface.TB
Imports MAINInterface.TB.Projects.PluginManager

Public Class DemoWindow

    Private WithEvents cWaveViewer As clsWaveViewer

    Private Sub DemoWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            cWaveViewer = New clsWaveViewer
            cWaveViewer.Connect = True
            cWaveViewer.Run = True
            cWaveViewer.FrequencyItem = New FrequencyInterfaceLibrary.FrequencySet

            Dim _g As Grid = CastWindowsControl(Of Grid)(cWaveViewer.GuiInfoPanel.FrameWorkElementSource)
            Dim _temp As Grid = CastWindowsControl(Of Grid)(_g.Parent)

            cWaveViewer.GuiInfoPanel.Parent = _temp
            ' A WPF element can have only one logical parent, so the grid leaves its old parent
            ' before LayoutRoot takes it.
            _temp.Children.Remove(_g)
            LayoutRoot.Children.Add(_g)

        Catch ex As Exception
            Dim _Error = New TextBlock()
            _Error.TextWrapping = TextWrapping.Wrap
            _Error.Text = ex.Message
            LayoutRoot.Children.Add(_Error)
        End Try

    End Sub

    Private Sub cWaveViewer_PropertyChanged(ClassGuid As String) Handles cWaveViewer.PropertyChanged

    End Sub

    Private Sub LayoutRoot_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles LayoutRoot.MouseLeftButtonDown
        ' Rnd gives a value in [0,1), so the three values fall below 4, 999999 and 100.
        cWaveViewer.FrequencyItem.WaveForm = Rnd() * 4
        cWaveViewer.FrequencyItem.Frequency = Rnd() * (999999)
        cWaveViewer.FrequencyItem.PowerPercent = Rnd() * 100
    End Sub
End Class
