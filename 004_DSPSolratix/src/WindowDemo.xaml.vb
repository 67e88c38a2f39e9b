' Hosts a clsSolratix instance in a demo window. On load it is configured and switched on, and the
' Grid of its GuiInfoPanel is moved from its current parent into LayoutRoot.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class WindowDemo
    Public Sub New()
        InitializeComponent()
    End Sub

    Private WithEvents cSolratix As clsSolratix


    Private Sub WindowDemo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        cSolratix = New clsSolratix
        cSolratix.Connect = True
        cSolratix.Run = True
        cSolratix.RandomActive = True
        cSolratix.MinimumGraphFrequency = 2000
        cSolratix.MaximumGraphFrequency = 800000
        cSolratix.GuiInfoPanel = New MAINInterface.TB.Projects.PluginManager.clsGuiInfo
        Dim p As Grid = cSolratix.GuiInfoPanel.FrameWorkElementSource
        Dim parent As Grid = p.Parent
        ' The old parent is handed to GuiInfoPanel and p is detached before it is added, because a
        ' WPF element can belong to only one parent at a time.
        cSolratix.GuiInfoPanel.Parent = parent
        parent.Children.Remove(p)
        LayoutRoot.Children.Add(p)

    End Sub
End Class
