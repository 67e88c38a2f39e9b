' Lets the user pick a language from the .lan files in a "language" folder under the first _sys*
' directory of a sibling folder of DocumentPath. It preselects the file matching the current
' culture, or else one starting with "en". On the button it stores the choice in the shared
' SelectedLanguageItem, which the later pages read. It then writes a language.ini beside the
' chosen file and moves to the welcome page.
Imports System.Windows

Class _1PageLanguage
    Public Shared SelectedLanguageItem As LanguageItem

    Private Sub _1PageLanguage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'CCfg
        Dim di = New IO.DirectoryInfo(TB.SystemMain.modSystem.DocumentPath)
        di = New IO.DirectoryInfo(IO.Path.Combine(di.Parent.FullName, "F-SCANT3 Main"))

        Dim item As LanguageItem = Nothing
        Dim ixl = System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToLower
        Dim idx = 0
        Try

            ' Takes the first matching directory found at any depth; if there is none, the index
            ' throws and the Catch reports step 0.
            Dim wdi = My.Computer.FileSystem.GetDirectories(di.FullName, FileIO.SearchOption.SearchAllSubDirectories, "_sys*")(0)
            idx = 1
            Dim wdisys = New IO.DirectoryInfo(IO.Path.Combine(wdi, "language\"))
            idx = 2
            TB.FileSystem.modFileSystem.CreateDirectories(wdisys) ' sys directory will be created at new install location
            idx = 3
            Dim l As New List(Of LanguageItem)
            idx = 4
            For Each fi In wdisys.GetFiles("*.lan")
                ' idx becomes 4 plus the number of files reached, so a failure while setting up
                ' the third file is reported as 7.
                idx += 1
                Dim newItem = New LanguageItem
                newItem.Setupfi(fi)
                l.Add(newItem)

                ' A file starting with "en" is only a fallback that the culture match below
                ' overrides. With culture de and files de.lan and en.lan, de.lan wins whichever
                ' comes first.
                If item Is Nothing AndAlso fi.Name.StartsWith("en") Then
                    item = newItem
                End If
                If ixl.ToLower = fi.Name.Substring(0, 2).ToLower Then
                    item = newItem
                End If
            Next
            idx = -1

            cmb1.ItemsSource = l
            idx = -2
            If item IsNot Nothing Then
                cmb1.SelectedItem = item
            End If
        Catch ex As Exception
            MessageBox.Show("#Error [91][" & idx & "], Installation corrupt of F-SCANT3" & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        SelectedLanguageItem = cmb1.SelectedItem
        If SelectedLanguageItem Is Nothing Then Exit Sub
        'CCfg
        Dim wfi = SelectedLanguageItem.fi
        Dim selectedlanguagefile = New IO.FileInfo(IO.Path.Combine(wfi.Directory.FullName, "language.ini"))

        ' Clears attributes such as read-only so that the write below can overwrite the file; a
        ' missing file or any other failure here is ignored.
        Try
            IO.File.SetAttributes(selectedlanguagefile.FullName, IO.FileAttributes.Normal)
        Catch ex As Exception
        End Try
        ' Append is False, so earlier contents are replaced; the text is UTF-16 and records the
        ' key, the file path, the machine name, and both UTC ticks and local time.
        My.Computer.FileSystem.WriteAllText(selectedlanguagefile.FullName, "LAST USED=" & SelectedLanguageItem.TwoLetterKey & vbCrLf & _
                                            "FILE=" & wfi.FullName & vbCrLf & _
                                            "COMPUTER=" & My.Computer.Name & vbCrLf & _
                                            "DATE=" & DateTime.UtcNow.Ticks.ToString & " ; " & DateTime.Now.ToString & vbCrLf & _
                                            "APPLICATION=CONFIG", False, System.Text.Encoding.Unicode)

        MainWindow.NavigationService.Navigate(New Uri("2PageWelcome.xaml", UriKind.Relative))

    End Sub

End Class
