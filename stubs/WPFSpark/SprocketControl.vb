' Stand-in for WPFSpark's SprocketControl (a spinning "busy" indicator); written from its uses in
' 014_AlteTro (PageMotorola.xaml, ucKeyword.xaml), which only place it and set Width/Height.
' It draws twelve spokes and turns them while it is visible.

''' <summary>A busy indicator: twelve spokes turning while the control is visible.</summary>
Public Class SprocketControl
    Inherits Control

    Private ReadOnly _Timer As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
    Private _Step As Integer

    Public Sub New()
        MinWidth = 16
        MinHeight = 16
        AddHandler _Timer.Tick, Sub()
                                    _Step = (_Step + 1) Mod 12
                                    InvalidateVisual()
                                End Sub
        AddHandler IsVisibleChanged, Sub()
                                         If IsVisible Then _Timer.Start() Else _Timer.Stop()
                                     End Sub
    End Sub

    Protected Overrides Sub OnRender(dc As DrawingContext)
        Dim r As Double = Math.Min(ActualWidth, ActualHeight) / 2
        If r <= 0 Then Return
        Dim c As New Point(ActualWidth / 2, ActualHeight / 2)
        For i As Integer = 0 To 11
            Dim a As Double = (i * 30) * Math.PI / 180
            Dim alpha As Byte = CByte(40 + ((i - _Step + 12) Mod 12) * 18)
            Dim pen As New Pen(New SolidColorBrush(Color.FromArgb(alpha, 60, 60, 60)), System.Math.Max(1, r / 6))
            dc.DrawLine(pen, New Point(c.X + Math.Cos(a) * r * 0.45, c.Y + Math.Sin(a) * r * 0.45),
                        New Point(c.X + Math.Cos(a) * r * 0.95, c.Y + Math.Sin(a) * r * 0.95))
        Next
    End Sub

End Class
