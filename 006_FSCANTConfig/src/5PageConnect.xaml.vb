' Reads the connect-now instruction from the language file selected on the language page and shows
' it. The button moves on to the device check page.
Imports System.IO
Imports System.Windows

Public Class _5PageConnect

    Private Sub _5PageConnect_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim fi As FileInfo = _1PageLanguage.SelectedLanguageItem.fi

        If fi Is Nothing Then
            Return
        ElseIf Not fi.Exists Then
            Return
        End If

        Dim lines As String = My.Computer.FileSystem.ReadAllText(fi.FullName, System.Text.Encoding.Unicode)

        Dim i As Integer = 0
        Dim ConnectNowText As String
        ' The instruction is the text after the marker, up to the next semicolon. If the language
        ' file is missing, the field is left as it is.
        ConnectNowText = TB.String.modString.ExtractStringFromString(lines, i, "Setup:ConnectNowText;ConnectNowText;;", ";")

        txtConnectNow.Text = ConnectNowText
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        MainWindow.NavigationService.Navigate(New Uri("6PageCheckDevice.xaml", UriKind.Relative))
    End Sub

End Class
