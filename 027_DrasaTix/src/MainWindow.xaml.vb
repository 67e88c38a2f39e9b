''' <summary>
''' Starts the license manager when the main window loads, connecting first, then running.
''' </summary>
Public Class MainWindow
    Dim cLic As New clsLicenseManager


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        cLic.Connect = True
        cLic.Run = True
    End Sub
End Class
