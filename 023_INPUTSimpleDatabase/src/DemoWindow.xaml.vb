' Embeds a database component's info panel in this window and shows a wait cursor while that
' component is busy. On load it creates the component, sets its Connect and Run flags, and gives
' it a new info panel. From then on, each PropertyChanged event from the component updates the
' cursor.
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Windows

Public Class DemoWindow


    Private WithEvents cDatabase As clsSimpleDatabase


    Private Sub DemoWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        cDatabase = New clsSimpleDatabase

        'Inital settings
        cDatabase.Connect = True
        cDatabase.Run = True

        'Infobereich gesetzt
        cDatabase.GuiInfoPanel = New clsGuiInfo

        'Auslagerung des cDatabase.GuiInfoPanel in das ehemalige clsGuiInfo Khell muss ein element vorhanden sein
        Dim PanelGrid = CType(cDatabase.GuiInfoPanel.FrameWorkElementSource, System.Windows.Controls.Grid)
        'ParentPanel entfernen
        Dim paren = CType(PanelGrid.Parent, System.Windows.Controls.Grid)
        ' The grid must be removed from its current parent Grid first, because a WPF element can
        ' have only one parent and adding it while still attached fails; the casts require both
        ' the panel source and its parent to be Grids.
        paren.Children.Remove(PanelGrid)
        'gui einfügen
        Me.LayoutRoot.Children.Add(PanelGrid)

    End Sub

    Private Sub cDatabase_PropertyChanged(ClassGuid As String) Handles cDatabase.PropertyChanged

        If cDatabase.IsBusy Then
            Me.Cursor = Windows.Input.Cursors.Wait
        Else
            ' Nothing clears the local cursor, so the window goes back to its inherited default.
            Me.Cursor = Nothing
        End If

    End Sub

End Class
