' Closes on OK, and a right-button release over rctMaintenanceMode opens the maintenance login
' dialog owned by this window.
Imports System.Windows

Namespace OUTPUT___MainGUI.Dialogues
Public Class dlgAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub rctMaintenanceMode_MouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs)

        Dim d As New dlgMaintenanceLogin
        d.Owner = Me
        ' ShowDialog blocks here until the login dialog is closed.
        d.ShowDialog()

    End Sub

End Class
End Namespace
