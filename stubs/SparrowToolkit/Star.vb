' Stand-in for the Sparrow Toolkit's Star shape (a plain five-pointed star); written from its uses
' in 023_INPUTSimpleDatabase (PageDatabaseView2014.xaml), which set Width/Height, Stretch, Fill,
' Stroke and StrokeThickness. The XAML maps it through xmlns "http://sparrowtoolkit.codeplex.com/wpf".

<Assembly: System.Windows.Markup.XmlnsDefinition("http://sparrowtoolkit.codeplex.com/wpf", "Sparrow.Shapes")>

Namespace Sparrow.Shapes

    ''' <summary>A five-pointed star filling the shape's size.</summary>
    Public Class Star
        Inherits Shape

        Public Sub New()
            Stretch = Stretch.Fill
        End Sub

        Protected Overrides ReadOnly Property DefiningGeometry As Geometry
            Get
                Dim fig As New PathFigure With {.IsClosed = True, .IsFilled = True}
                For i As Integer = 0 To 9
                    Dim r As Double = If(i Mod 2 = 0, 1.0, 0.4)
                    Dim a As Double = -System.Math.PI / 2 + i * System.Math.PI / 5
                    Dim p As New Point(1 + r * System.Math.Cos(a), 1 + r * System.Math.Sin(a))
                    If i = 0 Then fig.StartPoint = p Else fig.Segments.Add(New LineSegment(p, True))
                Next
                Dim g As New PathGeometry
                g.Figures.Add(fig)
                Return g
            End Get
        End Property
    End Class

End Namespace
