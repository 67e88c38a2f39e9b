' Each left click on the window adds one ball by incrementing ucBall1.BallCount.
Partial Public Class MainWindow
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ucBall1.BallCount += 1
    End Sub
End Class
