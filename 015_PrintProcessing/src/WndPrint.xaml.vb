' Prints a WPF element by moving it out of its current parent into this window's print layout,
' sized to the printer's printable area, and then putting it back. PrintControl shows the print
' dialog, detaches the element, remembers where it was, shows the window and starts TmrStart.
' TmrStart prints only after one idle tick and after PrintLayout has reported a layout update.
' TmrFinish then reattaches the element, hides the window and raises Finished.
Imports System.Windows

Partial Public Class WndPrint
    Private WithEvents TmrStart As Threading.DispatcherTimer
    Private WithEvents TmrFinish As Threading.DispatcherTimer
    Private _Parent As FrameworkElement
    Private _El As FrameworkElement
    Private WithEvents pd As Controls.PrintDialog
    Private _LastPrintSettings As Printing.PrintTicket = Nothing
    Private _WaitForLayoutUpdate As Boolean = False
    Private _ScrollMeasureActive As Boolean
    Private _PosIndex As Integer = 0

    Public Event Finished()

    Public Sub PrintControl(ByVal El As FrameworkElement)
        If El IsNot Nothing Then
            ' The dialog is created once and reused, so the landscape orientation and the choices
            ' made in the dialog carry over to later calls.
            If pd Is Nothing Then
                pd = New Controls.PrintDialog
                pd.PrintTicket.PageOrientation = Printing.PageOrientation.Landscape
            End If

            Try
                If _LastPrintSettings IsNot Nothing Then
                End If
            Catch ex As Exception
                ' catch and let the application run
            End Try

            If pd.ShowDialog Then
                _LastPrintSettings = pd.PrintQueue.DefaultPrintTicket

                _Parent = El.Parent

                If _Parent IsNot Nothing Then
                    ' Grid is tested before Panel even though both take the same path. Only these
                    ' four parent kinds have the element detached.
                    If TypeOf _Parent Is Controls.Grid Then
                        ' The index is kept so that TmrFinish_Tick can insert the element back at
                        ' the same slot. For example, a third child at index 2 returns to index 2.
                        _PosIndex = CType(_Parent, Controls.Grid).Children.IndexOf(El)
                        CType(_Parent, Controls.Grid).Children.Remove(El)
                    ElseIf TypeOf _Parent Is Controls.Panel Then
                        _PosIndex = CType(_Parent, Controls.Panel).Children.IndexOf(El)
                        CType(_Parent, Controls.Panel).Children.Remove(El)
                    ElseIf TypeOf _Parent Is Controls.ContentControl Then
                        CType(_Parent, Controls.ContentControl).Content = Nothing
                    ElseIf TypeOf _Parent Is Controls.Decorator Then
                        CType(_Parent, Controls.Decorator).Child = Nothing
                    End If
                End If

                ' The first TmrStart tick only clears this flag, so printing starts no earlier
                ' than the second tick, about 2.4 seconds after Show.
                _ScrollMeasureActive = True
                PrintArea.Width = pd.PrintableAreaWidth
                PrintArea.Height = pd.PrintableAreaHeight

                PrintLayout.Children.Add(El)
                _El = El
                ' PrintLayout_LayoutUpdated clears this flag. Until then, ticks return without
                ' printing.
                _WaitForLayoutUpdate = True

                Me.Show()
                TmrStart.Start()
            Else
                ' With both fields cleared, the finish tick only hides the window and raises
                ' Finished, so callers get Finished on cancel too.
                _El = Nothing
                _Parent = Nothing

                TmrFinish.Start()
            End If
        End If
    End Sub

    Private Sub Tmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrStart.Tick
        If _ScrollMeasureActive Then
            _ScrollMeasureActive = False
        Else
            If _WaitForLayoutUpdate Then Exit Sub

            TmrStart.Stop()

            ' The whole PrintArea container is printed, not the element alone.
            pd.PrintVisual(PrintArea, "printing")

            TmrFinish.Start()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

        TmrStart = New Threading.DispatcherTimer
        TmrStart.Interval = TimeSpan.FromMilliseconds(1200)
        TmrFinish = New Threading.DispatcherTimer
        TmrFinish.Interval = TimeSpan.FromMilliseconds(1000)
    End Sub

    Private Sub PrintLayout_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrintLayout.LayoutUpdated
        ' wait for next update after print is triggered 
        _WaitForLayoutUpdate = False
    End Sub

    ''' <summary>
    ''' Stopping first makes this run once per print. It reverses the detach done in PrintControl,
    ''' using the same parent order and the saved index.
    ''' </summary>
    Private Sub TmrFinish_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrFinish.Tick
        TmrFinish.Stop()

        If _El IsNot Nothing Then PrintLayout.Children.Remove(_El)

        If _Parent IsNot Nothing Then
            If TypeOf _Parent Is Controls.Grid Then
                CType(_Parent, Controls.Grid).Children.Insert(_PosIndex, _El)
            ElseIf TypeOf _Parent Is Controls.Panel Then
                CType(_Parent, Controls.Panel).Children.Insert(_PosIndex, _El)
            ElseIf TypeOf _Parent Is Controls.ContentControl Then
                CType(_Parent, Controls.ContentControl).Content = _El
            ElseIf TypeOf _Parent Is Controls.Decorator Then
                CType(_Parent, Controls.Decorator).Child = _El
            End If
        End If

        Me.Hide()

        RaiseEvent Finished()
    End Sub
End Class
