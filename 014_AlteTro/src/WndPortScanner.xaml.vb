''' <summary>
''' The "Search" window of the port settings: scans the serial ports of this computer and lists each
''' with "free" or "in use" (a port counts as free when it can be opened). Hiding instead of closing
''' keeps the one instance the port settings hold.
''' </summary>
Public Class WndPortScanner

    Private Sub WndPortScanner_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Scan()
    End Sub

    Private Sub btnScan_Click(sender As Object, e As RoutedEventArgs) Handles btnScan.Click
        Scan()
    End Sub

    Private Sub Scan()
        lstPorts.Items.Clear()
        For Each PortName As String In System.IO.Ports.SerialPort.GetPortNames.OrderBy(Function(p) p)
            Dim State As String = If(New clsPortInfo(PortName).PortIsFree, "free", "in use")
            lstPorts.Items.Add(PortName & ": " & State)
        Next
        If lstPorts.Items.Count = 0 Then lstPorts.Items.Add("No serial ports found")
    End Sub

    Private Sub WndPortScanner_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Hide()
    End Sub

End Class
