' Writes the F-code text the user entered into FCODE.txt, then moves the wizard to the connect
' page. On load, it fills the title field from the language file that the language page selected.
' The folder used is the document folder's parent plus "F-SCANT3 Main".
Imports System.IO
Imports System.Text
Imports System.Windows

Public Class _4PageFcode

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim di As New DirectoryInfo(TB.SystemMain.modSystem.DocumentPath)
        di = New DirectoryInfo(Path.Combine(di.Parent.FullName, "F-SCANT3 Main"))

        Dim fi As New FileInfo(Path.Combine(di.FullName, "FCODE.txt"))

        Try
            If (Not String.IsNullOrEmpty(txtCode.Text)) Then
                ' Saved as UTF-16 and overwrites any existing file. Empty text skips the write,
                ' but the page still moves on.
                My.Computer.FileSystem.WriteAllText(fi.FullName, txtCode.Text, False, Encoding.Unicode)
            End If
        Catch ex As Exception

            MessageBox.Show(ex.Message)
        End Try
        MainWindow.NavigationService.Navigate(New Uri("5PageConnect.xaml", UriKind.Relative))
    End Sub

    Private Sub _4PageFcode_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim fi As FileInfo = _1PageLanguage.SelectedLanguageItem.fi

        If fi Is Nothing Then
            Return
        ElseIf Not fi.Exists Then
            Return
        End If

        Dim lines As String = My.Computer.FileSystem.ReadAllText(fi.FullName, Encoding.Unicode)

        Dim i As Integer = 0
        Dim fcodetitle As String
        ' Searching starts at index 0. The title is the text after the marker, up to the next ";".
        fcodetitle = TB.String.modString.ExtractStringFromString(lines, i, "Setup:FcodeTitle;Type FCODE;;", ";")

        txtFcodeTitle.Text = fcodetitle
    End Sub

End Class
