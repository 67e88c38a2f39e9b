''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow

    Private cPrint As New clsPrint

    Private Sub Button_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' printPanel is this window's content, so the window stays empty until printing finishes.
        cPrint.PrintControl(printPanel)
    End Sub

End Class
