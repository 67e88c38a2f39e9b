' Main window that edits, loads and saves a device key list file and shows the device's values in
' a grid. On load it takes the last used path from the settings and sends it through the same
' Enter handler the user triggers, so the path is stored in fi before the key list is loaded. It
' then connects and starts the device, fills the device's transfer list with 40 generated
' frequencies, and binds the grid to the device's values. The path box turns orange while edited
' and white once Enter has stored a new path.
Imports AlteTro

Public Class MainWindow

    Private WithEvents cLorsatroDevice As New clsLorsatroDeviceCompact20
    Private fi As IO.FileInfo

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Dim LastFile As String = MySettings.Default.LastFile
        If Not String.IsNullOrEmpty(LastFile) Then
            txtLoadSaveFile.Text = LastFile
            ' A made-up Enter key event sends the stored path through txtLoadSaveFile_KeyDown,
            ' which sets fi before LoadDeviceKeylist uses it below.
            txtLoadSaveFile_KeyDown(Me, New KeyEventArgs(InputManager.Current.PrimaryKeyboardDevice, PresentationSource.FromVisual(Me), 0, Key.Enter))
        End If

        cLorsatroDevice.LoadDeviceKeylist(fi)

        cLorsatroDevice.Connect = True
        cLorsatroDevice.Run = True

        cLorsatroDevice.TransferProgrammFrequencyItems = New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        For i As Integer = 1 To 40 Step 1
            Dim frq As New FrequencyInterfaceLibrary.FrequencySet()

            ' Each frequency is the two-digit index followed by a five-digit random part; for
            ' example, i = 3 and a random part of 1234.6 give "03" & "01235", which is 301235.
            frq.Frequency = CDbl(i.ToString("00") & (Rnd() * 9999).ToString("00000"))
            cLorsatroDevice.TransferProgrammFrequencyItems.Add(frq)
        Next

        dgvDeviceValues.ItemsSource = cLorsatroDevice.DeviceValues
    End Sub


    ''' <summary>
    ''' Any visual the device hands over is added to the grid that hosts it.
    ''' </summary>
    Private Sub cDocuboxDevice_DeviceManagerReceived(dev As DependencyObject) Handles cLorsatroDevice.DeviceManagerReceived
        HyperTerminalGrid.Children.Add(dev)
    End Sub

    Private Sub btnSaveDeviceValues_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveDeviceValues.Click
        Try
            cLorsatroDevice.SaveDeviceKeylist(fi)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' The box is refreshed from fi even when saving failed and the message box was shown.
        Me.txtLoadSaveFile.Text = fi.FullName
    End Sub

    Private Sub btnLoadDeviceValues_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadDeviceValues.Click
        cLorsatroDevice.LoadDeviceKeylist(fi)
        Me.txtLoadSaveFile.Text = fi.FullName
    End Sub

    Private Sub dgvDeviceValues_LoadingRow(sender As Object, e As DataGridRowEventArgs) Handles dgvDeviceValues.LoadingRow
        ' Even rows are white and odd rows light gray, so neighboring rows alternate.
        If e.Row.GetIndex Mod 2 = 0 Then
            e.Row.Background = New SolidColorBrush(Colors.White)
        Else
            e.Row.Background = New SolidColorBrush(Colors.LightGray)
        End If
    End Sub

    Private Sub txtLoadSaveFile_KeyDown(sender As Object, e As KeyEventArgs) Handles txtLoadSaveFile.KeyDown
        If e.Key = Key.Enter Then
            Try
                Dim path As String = Me.txtLoadSaveFile.Text
                ' Trims double quotes from both ends, so a pasted "C:\a.xml" becomes C:\a.xml.
                path = path.Trim(Chr(34))
                fi = New IO.FileInfo(path)
                txtLoadSaveFile.Background = New SolidColorBrush(Colors.White)

                MySettings.Default.LastFile = fi.FullName
                MySettings.Default.Save()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub txtLoadSaveFile_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLoadSaveFile.TextChanged
        ' Orange marks a path that has not yet been taken over with Enter.
        txtLoadSaveFile.Background = New SolidColorBrush(Colors.Orange)
    End Sub

    Private Sub btnProgram_Click(sender As Object, e As RoutedEventArgs) Handles btnProgram.Click

    End Sub
End Class
