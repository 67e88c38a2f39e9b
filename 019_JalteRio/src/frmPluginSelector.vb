' Shows plugin details in a grid with a detail panel. ListPlugins fills the grid, keeps each
' plugin structure in its row's Tag and blanks the panel. Clicking a row reads that Tag back and
' passes it to ShowPlugInInfo. The window hides instead of closing until ExitActive is true.
Imports System.Text

Public Class frmPluginSelector
    ' Pass the newly selected dongle to all objects able to handle it
    Public Event SetDongle(ByVal PluginInfo As clsPiaPlugins.PluginInfoStructure)
    Public Property ExitActive As Boolean = False

    Public Sub ListPlugins(ByVal L As List(Of clsPiaPlugins.PluginInfoStructure))
        ' Load data to datagrid
        dgv.Rows.Clear()
        For Each P As clsPiaPlugins.PluginInfoStructure In L
            ' Rows.Add returns the new row's index, so the Tag is set on the row just added.
            dgv.Rows(dgv.Rows.Add(New Object() {P.OrderIndex, P.Active, P.ClassName, P.Description, P.Dongle.ToString})).Tag = P
        Next
        dgv.ClearSelection()
        ' Nothing passed as a structure arrives as its default value, which ShowPlugInInfo treats
        ' as "no selection".
        ShowPlugInInfo(Nothing)
    End Sub

    Public Sub ShowPlugInInfo(ByVal PlugInInfo As clsPiaPlugins.PluginInfoStructure)
        ' Updates plugin info area
        Dim SB As New StringBuilder
        ' A default structure means nothing is selected, so every field of the panel is blanked.
        If PlugInInfo.Equals(New clsPiaPlugins.PluginInfoStructure) Then
            lblKey.Text = ""
            lblVendor.Text = ""
            picIcon.Image = Nothing
            rtb.Text = ""
            Exit Sub
        End If
        lblKey.Text = PlugInInfo.ClassName
        lblVendor.Text = PlugInInfo.AboutInfo
        If PlugInInfo.Icon48x48 IsNot Nothing Then
            ' Clone gives the picture box its own copy of the icon.
            picIcon.Image = PlugInInfo.Icon48x48.Clone
        Else
            picIcon.Image = Nothing
        End If
        SB.AppendLine("Description: " & PlugInInfo.Description)
        SB.AppendLine(" ")
        SB.AppendLine("Vendor: " & PlugInInfo.AboutInfo)
        SB.AppendLine("Version: " & PlugInInfo.Version)
        SB.AppendLine("Dongle: " & PlugInInfo.Dongle.ToString)
        SB.AppendLine("Time to activate new assembly: " & PlugInInfo.TimeToLoadMs & "ms")
        SB.AppendLine("Time to unload assembly: " & PlugInInfo.TimeToUnLoadMs & "ms")
        rtb.Text = SB.ToString
    End Sub

    Private Sub frmPlugins_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing only hides the window, so it can be shown again. Setting ExitActive lets the
        ' form really close.
        If Not ExitActive And Me.Visible Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    Private Sub dgv_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellClick
        ' Header clicks have a RowIndex of -1 and are ignored.
        If e.RowIndex > -1 Then ShowPlugInInfo(CType(dgv.Rows(e.RowIndex).Tag, clsPiaPlugins.PluginInfoStructure))
    End Sub
End Class
