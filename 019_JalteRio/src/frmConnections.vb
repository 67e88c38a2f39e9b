' Shows a list of property connections in a grid and lets the user reorder them, reload them, or
' reset their processing state. The list is held by reference, not copied, so moving rows changes
' the caller's list directly. UpdateDgv rebuilds every row from the list and tries to restore the
' previous selection and scroll position. IncreasePosition selects the row at the moved item's new
' position before calling UpdateDgv, which reads that selection and restores it. As a result, the
' moved item stays selected after the rebuild.
Option Explicit On
Option Strict On
Option Infer Off
Imports JalteRio.Editor
Imports JalteRio.TB.Math.modMath
Public Class frmConnections
    Private _L As List(Of PropertyConnection)

    Public Sub SetConnectionList(L As List(Of PropertyConnection))
        _L = L
        Me.UpdateDgv()
    End Sub

    Private Sub UpdateDgv()
        Dim I As Integer = 0
        Dim SelectedIdx As Integer = -1
        Dim oldScrollPos As Integer = dgv.FirstDisplayedScrollingRowIndex
        If Me.dgv.SelectedRows.Count > 0 Then
            SelectedIdx = Me.dgv.SelectedRows(0).Index
        End If
        Me.dgv.Rows.Clear()
        I = 0
        If _L IsNot Nothing Then
            ' VB names are case-insensitive, so this loop drives I, and the first column holds
            ' each item's list index.
            For i = 0 To _L.Count - 1
                Dim AConnection As PropertyConnection = _L(i)
                Me.dgv.Rows.Add(I, AConnection.ProcessingInfo.ProcessingIndex, AConnection.PaintPluginFrom_SelectedPublicProperty & " > " & AConnection.PaintPluginTo_SelectedPublicProperty, AConnection.ToString, AConnection.ProcessingInfo)
            Next
        End If
        Me.dgv.ClearSelection()
        Try
            If oldScrollPos > -1 Then dgv.FirstDisplayedScrollingRowIndex = oldScrollPos
            If SelectedIdx > -1 Then
                Me.dgv.Rows(SelectedIdx).Selected = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        Me.IncreasePosition(-1)
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        Me.IncreasePosition(+1)
    End Sub

    Private Sub IncreasePosition(Numbers As Integer)
        If Me.dgv.SelectedRows.Count = 0 Then Return
        ' Reads the list index stored in the selected row's index cell.
        Dim selectedIDx As Integer = CInt(myVal(CStr(Me.dgv.SelectedRows(0).Cells(dgvConnectionIndex.Index).Value)))
        Dim newIdx As Integer = MAINInterface.TB.Math.modMath.myTrim(selectedIDx + Numbers, 0, Me.dgv.Rows.Count - 1)
        Me.dgv.ClearSelection()
        ' Example: the item at index 2 moved Down gets newIdx 3. It is removed at 2 and reinserted
        ' at 3.
        Dim A As PropertyConnection = _L(selectedIDx)
        Me._L.RemoveAt(selectedIDx)
        Me._L.Insert(newIdx, A)
        Me.dgv.Rows(newIdx).Selected = True
        UpdateDgv()
    End Sub

    Public Event RequestForConnections(ByRef L As List(Of PropertyConnection))

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        Dim PropertiesToListIn As List(Of PropertyConnection) = Nothing
        ' The handler fills the list ByRef. With no handler it stays Nothing and the grid is
        ' emptied.
        RaiseEvent RequestForConnections(PropertiesToListIn)
        _L = PropertiesToListIn
        Me.UpdateDgv()
    End Sub

    Private Sub btnResetMinMax_Click(sender As Object, e As EventArgs) Handles btnResetMinMax.Click
        If _L Is Nothing Then Exit Sub
        Dim I As Integer = 0
        For i = 0 To _L.Count - 1
            Dim AConnection As PropertyConnection = _L(i)
            AConnection.ProcessingInfo.Reset()
            ' Writing the item back keeps the list correct even if PropertyConnection is a value
            ' type. The grid is not redrawn afterwards.
            _L(i) = AConnection
        Next
    End Sub
End Class
