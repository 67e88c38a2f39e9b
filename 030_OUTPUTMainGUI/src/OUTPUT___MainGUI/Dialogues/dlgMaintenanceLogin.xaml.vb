' Checks the entered user name and password against two fixed strings held in the login handler,
' and handles a mismatch. On a mismatch both fields are cleared and a warning asks whether to
' retry or give up.
Imports System.Windows

Namespace OUTPUT___MainGUI.Dialogues
Public Class dlgMaintenanceLogin

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)

        Me.Close()

    End Sub

    Private Sub btnLogin_Click(sender As Object, e As RoutedEventArgs)

        Dim txtUser As String = "<maintenance-user>"
        Dim txtPass As String = "<maintenance-password>"

        If Me.txtUsername.Text = txtUser AndAlso Me.pwdPassword.Password = txtPass Then
        Else
            ' Both fields are emptied, so a retry starts from blank input.
            Me.txtUsername.Text = ""
            Me.pwdPassword.Password = ""
            ' Cancel closes the login dialog, while OK leaves it open for another attempt.
            If MessageBox.Show("Your login informations are incorrect!" & vbLf & "Pleas try again." & vbLf & vbLf & "Important Note: This mode is only for authorized personnel." & vbLf & "Changes in this mode can corrupt your installation of FScant and cause data loss!", "Invalid login", MessageBoxButton.OKCancel, MessageBoxImage.Error) = MessageBoxResult.Cancel Then
                Me.Close()
            End If
        End If

    End Sub

End Class
End Namespace
