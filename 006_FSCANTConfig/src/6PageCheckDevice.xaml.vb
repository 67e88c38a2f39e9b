' Lets the user pick the port the selected device is attached to and writes that port into the
' device's XML settings files. Loading starts a one-second timer that counts down from five. Each
' tick rescans serial port names, or connected IPv4 entries in wireless mode, into a list shown in
' lst1. The continue button stops the timer and finds XML files matching the device chosen on the
' device page. It then updates their SerialPort section and moves to the finish page. Toggling
' wireless mode starts a short countdown so the list is rebuilt for the new mode.
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading

Imports F_SCANT_Config.TB.String.modString
Imports F_SCANT_Config.TB.SystemMain.modSystem
Imports F_SCANT_Config.TB.Web.modWeb

Partial Public Class _6PageCheckDevice

    ''' <summary>
    ''' Ticks once per second. Its handler drives the countdown and calls ScanNow while the count is
    ''' still positive.
    ''' </summary>
    Private WithEvents TmrScanPorts As DispatcherTimer

    ''' <summary>
    ''' Holds the scan results. It is replaced and rebound to lst1 on the tick where the countdown
    ''' reaches 1.
    ''' </summary>
    Dim Items As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Countdown in seconds: 5 on load and 2 after toggling wireless mode. The scan panel is hidden
    ''' once the count drops below 1.
    ''' </summary>
    Dim _ScanTimer As Integer = 5

    Private Sub _6PageCheckDevice_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TmrScanPorts = New DispatcherTimer
        TmrScanPorts.Interval = TimeSpan.FromSeconds(1)
        TmrScanPorts.Start()

        _ScanTimer = 5
        txtCount.Text = _ScanTimer.ToString
        ScanGrid.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

        Dim Root As New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "F-SCANT3\plugins\"))
        ' Only the drive root of the Program Files path is kept, so the search starts at, for
        ' example, C:\Program Files\F-SCANT3\.
        Root = New DirectoryInfo(Path.Combine(Root.Root.Name, "Program Files\F-SCANT3\"))

        ' Stopped first so a tick cannot rebuild the list while its selection is being written.
        TmrScanPorts.Stop()

        If lst1.SelectedItem Is Nothing Then
            MessageBox.Show("No device port selected or found!", "#INFORMATION", MessageBoxButton.OK)
        Else

            If _3PageDevice.SelectedDevice Is Nothing Then
                MessageBox.Show("No device selected", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)

            Else

                Dim pattern As String = ""

                ' Keys 1 to 3 each map to a file name pattern. Any other key leaves the pattern
                ' empty, so no file is touched and the page still moves on.
                Select Case _3PageDevice.SelectedDevice.Key
                    Case 1
                        pattern = "*COMPACT*.xml"
                    Case 2
                        pattern = "*OBBETOR*.xml"
                    Case 3
                        pattern = "*TOUCH*.xml"
                End Select

                Try

                    If Not String.IsNullOrEmpty(pattern) Then

                        Dim list As New List(Of String)
                        ' All subfolders are searched, so every XML file matching the pattern gets
                        ' updated.
                        list.AddRange(My.Computer.FileSystem.GetFiles(Root.FullName, FileIO.SearchOption.SearchAllSubDirectories, pattern))

                        If list.Count > 0 Then
                            For Each item As String In list

                                Try
                                    Dim fi As New FileInfo(item)

                                    If fi.Exists Then
                                        Dim xbuilder As New clsXmlBuilder

                                        ' In wireless mode the list holds "ip, interface" and the IP is what is written.
                                        Dim Key As String = If(chkWireless.IsChecked, "TelnetIp", "PortName")
                                        Dim Selected As String = If(chkWireless.IsChecked, lst1.SelectedItem.ToString.Split(","c)(0).Trim, lst1.SelectedItem.ToString)
                                        Dim OldCom As String = ""
                                        ' The old value is read first so the result can be
                                        ' reported by comparing it with the new one.
                                        xbuilder.ReadSingleValue(fi.FullName, "Settings", "SerialPort", Key, OldCom)

                                        Dim fa As FileAttributes = fi.Attributes

                                        ' Attributes such as read-only are cleared so Modify can
                                        ' write. The original attributes are restored once the
                                        ' writes are done.
                                        fi.Attributes = FileAttributes.Normal

                                        ' Wireless mode turns telnet on and writes the IP with a
                                        ' fixed port value of 2000. Serial mode turns telnet off
                                        ' and writes the port name.
                                        If chkWireless.IsChecked Then
                                            xbuilder.Modify(fi.FullName, "Settings", "SerialPort", "TelnetActive", "1")
                                            xbuilder.Modify(fi.FullName, "Settings", "SerialPort", "TelnetIp", Selected)
                                            xbuilder.Modify(fi.FullName, "Settings", "SerialPort", "TelnetPort", "2000")
                                        Else
                                            xbuilder.Modify(fi.FullName, "Settings", "SerialPort", "TelnetActive", "0")
                                            xbuilder.Modify(fi.FullName, "Settings", "SerialPort", "PortName", lst1.SelectedItem.ToString)
                                        End If

                                        fi.Attributes = fa

                                        Dim NewCOM As String = ""
                                        xbuilder.ReadSingleValue(fi.FullName, "Settings", "SerialPort", Key, NewCOM)

                                        ' A changed value is reported as success. An unchanged
                                        ' value counts as an error only when it still differs from
                                        ' the selection, so choosing the port already set stays
                                        ' silent.
                                        If OldCom <> NewCOM Then
                                            MessageBox.Show("Port successfully set from " & OldCom & " to " & NewCOM, "Success", MessageBoxButton.OK)
                                        Else
                                            If NewCOM <> Selected Then
                                                MessageBox.Show("The old value was " & OldCom & " and in case of permission issue it was not able to set it to " & Selected, "#ERROR", MessageBoxButton.OK)
                                            End If
                                        End If

                                    End If
                                Catch ex As Exception
                                    ' A failure on one file is shown, and the loop continues with
                                    ' the next file.
                                    MessageBox.Show("#Error 8981 in 6PageCheckDevice.xaml: " & vbCrLf & ex.Message)
                                End Try

                            Next
                        End If
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try

            End If
        End If

        ' Reached on every path, including no selection and caught errors, so this button always
        ' ends on the finish page.
        MainWindow.NavigationService.Navigate(New Uri("9PageFinish.xaml", UriKind.Relative))

    End Sub

    Private Sub ScanNow()

        ' On the last scan of a countdown, the list object is replaced and rebound. A plain List
        ' raises no change notifications, so this rebind is what makes lst1 show the current
        ' contents.
        If _ScanTimer = 1 Then
            Try
                Items = New List(Of String)

                If lst1.ItemsSource IsNot Items Then
                    lst1.ItemsSource = Nothing
                    lst1.Items.Clear()
                    lst1.ItemsSource = Items
                End If

            Catch ex As Exception

            End Try

        End If

        Items.Clear()

        ' The selection index is kept across the rebuild and restored. If nothing ends up selected
        ' and entries exist, the first entry is selected.
        Dim idx As Integer = lst1.SelectedIndex

        If chkWireless.IsChecked Then

            Dim ip As String = "192.168.1.1"

            For Each item As String In GetConnectedIpsV4()

                If item.Split(","c)(0).Trim = ip Then
                    ' Entries of the device default address go first, so index 0 picks them.
                    Items.Insert(0, item)
                Else
                    Items.Add(item)
                End If

            Next
        Else

            For Each item In My.Computer.Ports.SerialPortNames
                Items.Add(item)
            Next

        End If

        lst1.SelectedIndex = idx

        If lst1.SelectedIndex < 0 And Items.Count > 0 Then
            lst1.SelectedIndex = 0
        End If

        ' The error panel shows unless exactly one entry is listed, so it appears for no ports as
        ' well as for several.
        If lst1.Items.Count <> 1 Then
            ErrorGrid1.Visibility = Windows.Visibility.Visible

        Else
            ErrorGrid1.Visibility = Windows.Visibility.Collapsed

        End If

    End Sub

    Private Sub TmrScanPorts_Tick(sender As Object, e As EventArgs) Handles TmrScanPorts.Tick

        _ScanTimer -= 1

        ' Below 1 the scan panel is hidden. The timer keeps ticking and the count keeps falling,
        ' so no more scans run until the count is reset.
        If _ScanTimer < 1 Then

            Dim cnt As Integer = Items.Count

            ScanGrid.Visibility = Windows.Visibility.Collapsed

        Else

            ' After loading, the counts 4, 3, 2 and 1 each trigger a scan, with the rebind
            ' happening on 1.
            txtCount.Text = _ScanTimer.ToString

            ScanNow()

        End If

    End Sub

    Private Sub btnDevMgr_Click(sender As Object, e As RoutedEventArgs) Handles btnDevMgr.Click
        Try
            ' Opens Windows Device Manager. If it fails to start, the failure is ignored.
            Process.Start("devmgmt.msc")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click
        Try
            ' Returns to the previous page. A failure, such as having no page to go back to, is
            ' ignored.
            MainWindow.NavigationService.GoBack()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub chkWireless_Checked(sender As Object, e As RoutedEventArgs) Handles chkWireless.Checked, chkWireless.Unchecked
        ' Setting 2 gives one tick at 1, which rescans and rebinds for the new mode. The next
        ' tick, at 0, hides the scan panel.
        _ScanTimer = 2
        TmrScanPorts.Start()
    End Sub

End Class
