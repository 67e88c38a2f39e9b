' Forwards print requests to one lazily created print window. When that window finishes, it hides
' the window and raises PrintFinished.
Imports System.Windows

Public Class clsPrint
    Private WithEvents WndPrint As WndPrint

    Public Event PrintFinished()

    Public Sub PrintControl(ByVal El As FrameworkElement)
        If WndPrint Is Nothing Then WndPrint = New WndPrint

        WndPrint.PrintControl(El)
    End Sub

    Private Sub WndPrint_Finished() Handles WndPrint.Finished
        WndPrint.Hide()
        RaiseEvent PrintFinished()
    End Sub
End Class
