' Shows the EULA text once a language file exists, then moves on to the device page.
Imports System.Windows

Class _2PageWelcome

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        MainWindow.NavigationService.Navigate(New Uri("3PageDevice.xaml", UriKind.Relative))
    End Sub

    Private Sub _2PageWelcome_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Relies on the language page having set SelectedLanguageItem before navigating here.
        Dim wfi = _1PageLanguage.SelectedLanguageItem.fi
        If wfi IsNot Nothing AndAlso wfi.Exists Then
            txtEula.Text = My.Resources.EULA_F_SCANT3
        End If

    End Sub

End Class
