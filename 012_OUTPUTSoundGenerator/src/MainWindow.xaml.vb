' Reads the typed frequency on each Play click and hands it to one generator kept for the window's
' lifetime, which is disposed when the window closes so the tone stops.
Imports MAINInterface.TB.Projects
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Threading

Partial Public Class MainWindow
    Sub New()
        InitializeComponent()
    End Sub

    Private cSnd As New clsSnd
    Private Sub btnPlay_Click(sender As Object, e As RoutedEventArgs) Handles btnPlay.Click
        Dim Freq As Double
        ' Text that does not parse is ignored.
        If Double.TryParse(txtFrequency.Text, Freq) Then
            With cSnd
                .Connect = True
                .Frequency = Freq
                .Run = True
            End With
        End If
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        cSnd.Dispose()
    End Sub
End Class
