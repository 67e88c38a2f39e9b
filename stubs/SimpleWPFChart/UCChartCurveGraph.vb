' Stand-in for SimpleWPFChart's curve chart; written from its use in 014_AlteTro (ucDevicePage: the
' IN/OUT counter chart). UCChartCurveGraph draws each ChartRequestInfo's values as a line scaled to the
' largest value, with the maximum as text in the left margin; RefreshAll redraws.

''' <summary>How a data series is drawn.</summary>
Public Enum ChartLineType
    Lines
End Enum

''' <summary>One data series: colour, values, line type and title.</summary>
Public Class ChartRequestInfo
    Public Property Brush As Brush
    Public Property Values As ObservableCollection(Of Double)
    Public Property LineType As ChartLineType
    Public Property Title As String

    Public Sub New(Brush As Brush, Values As ObservableCollection(Of Double), LineType As ChartLineType, Title As String)
        Me.Brush = Brush
        Me.Values = Values
        Me.LineType = LineType
        Me.Title = Title
    End Sub
End Class

''' <summary>A simple line chart of one or more series.</summary>
Public Class UCChartCurveGraph
    Inherits Control

    Public Property RequestData As ObservableCollection(Of ChartRequestInfo)
    Public Property LeftWidth As Double = 40
    Public Property BottomWidth As Double
    Public Property TopWidth As Double
    Public Property LeftTextVisible As Boolean = True
    Public Property BottomTextVisible As Boolean
    Public Property LineVisible As Boolean

    ''' <summary>Redraws the chart from the current values.</summary>
    Public Sub RefreshAll()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnRender(dc As DrawingContext)
        dc.DrawRectangle(If(Background, Brushes.Transparent), Nothing, New Rect(0, 0, ActualWidth, ActualHeight))
        If RequestData Is Nothing Then Return
        Dim w As Double = ActualWidth - LeftWidth
        Dim h As Double = ActualHeight - TopWidth - BottomWidth
        If w <= 0 OrElse h <= 0 Then Return
        Dim Max As Double = 1
        For Each r As ChartRequestInfo In RequestData
            If r.Values IsNot Nothing AndAlso r.Values.Count > 0 Then Max = System.Math.Max(Max, r.Values.Max)
        Next
        If LineVisible Then dc.DrawLine(New Pen(Brushes.Gray, 1), New Point(LeftWidth, TopWidth + h), New Point(LeftWidth + w, TopWidth + h))
        If LeftTextVisible Then
            Dim ft As New FormattedText(Max.ToString("0"), Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                                        New Typeface("Segoe UI"), 10, Brushes.Black)
            dc.DrawText(ft, New Point(2, TopWidth))
        End If
        For Each r As ChartRequestInfo In RequestData
            If r.Values Is Nothing OrElse r.Values.Count < 2 Then Continue For
            Dim pen As New Pen(If(r.Brush, Brushes.Black), 1)
            Dim dx As Double = w / (r.Values.Count - 1)
            Dim Prev As Point = Nothing
            For i As Integer = 0 To r.Values.Count - 1
                Dim p As New Point(LeftWidth + i * dx, TopWidth + h - r.Values(i) / Max * h)
                If i > 0 Then dc.DrawLine(pen, Prev, p)
                Prev = p
            Next
        Next
    End Sub

End Class
