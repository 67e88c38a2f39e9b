' Closes the application's main window when the finish button is clicked.
Imports System.Windows

Public Class _9PageFinish

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.MainWindow.Close()
    End Sub

End Class
