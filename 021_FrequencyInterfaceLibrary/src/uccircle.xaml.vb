' Hides the ellipse when built; StartNow looks up the Storyboard1 resource from the ellipse and
' starts it.
Imports System.Windows.Media.Animation

Partial Public Class ucCircle

    Private Sub Storyboard1_Completed(sender As Object, e As EventArgs)

    End Sub

    Private Sub StartStb()
        Dim stb1 As Storyboard = Ell1.FindResource("Storyboard1")
        stb1.Begin()
    End Sub

    Public Sub StartNow()
        StartStb()
    End Sub
    Public Sub New()
        InitializeComponent()
        Ell1.Opacity = 0.0

    End Sub
End Class
