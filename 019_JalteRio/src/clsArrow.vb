Imports System.Drawing.Drawing2D

''' <summary>
''' Draws a template path that is scaled, moved and rotated again on every Draw, and keeps the last
''' transformed path for hit tests.
''' </summary>
Public Class clsArrow
    Implements IDisposable

    ''' <summary>
    ''' Arrow starts at 1, so a value of 0 matches no case in the constructor and leaves the
    ''' template empty.
    ''' </summary>
    Enum SimpleObjectEnum
        Arrow = 1
        Flag
        RoundedBox
    End Enum

    Public Sub New(ByVal SimpleObject As SimpleObjectEnum)
        ' Build up the template. Note that the default template
        ' has a height of 1 and a width of 1. The actual path
        ' will be scaled according to the provided scale factor
        _TemplatePath = New System.Drawing.Drawing2D.GraphicsPath

        ' The Arrow and Flag templates use unit coordinates, but RoundedBox spans 0 to 10, so the
        ' same Scale draws it ten times larger.
        Select Case SimpleObject
            Case SimpleObjectEnum.Arrow
                TemplatePath.AddLines(New PointF() {New PointF(0.0F, -0.2F), New PointF(0.6F, -0.2F), New PointF(0.6F, -0.5F), New PointF(1.0F, 0.0F), New PointF(0.6F, 0.5F), New PointF(0.6F, 0.2F), New PointF(0.0F, 0.2F)})
                ' The arc starts at 90 and sweeps 180 through the left half, which rounds the
                ' tail. The template then spans x from -0.2 to 1.0, a width of 1.2.
                TemplatePath.AddArc(New RectangleF(-0.2F, -0.2F, 0.4F, 0.4F), 90.0F, 180.0F)

            Case SimpleObjectEnum.Flag
                TemplatePath.AddLines(New PointF() {New PointF(0.0F, 0.0F), New PointF(0.5F, 0.2F), New PointF(0.1F, 0.4F), New PointF(0.1F, 0.95F), New PointF(0.05F, 1.0F), New PointF(0.0F, 0.95F), New PointF(0.0F, 0.0F)})

            Case SimpleObjectEnum.RoundedBox
                With _TemplatePath
                    .AddLine(1, 0, 9, 0)    ' Top , x,y
                    ' Each corner arc sits in a 2x2 box, giving a radius of 1, and each straight
                    ' edge stops 1 unit short of the corners so it meets the arcs.
                    .AddArc(8, 0, 2, 2, -90, 90)
                    .AddLine(10, 1, 10, 2)  ' Right, x,y
                    .AddArc(8, 8, 2, 2, 0, 90)
                    .AddLine(9, 10, 1, 10)  ' Bottom, x,y
                    .AddArc(0, 8, 2, 2, 90, 90)
                    .AddLine(0, 9, 0, 1)    ' Left, x,y
                    .AddArc(0, 0, 2, 2, 180, 90)
                    .CloseFigure()
                End With
        End Select

    End Sub

    ''' <summary>
    ''' This constructor adds no figures to the template, so nothing is drawn until TemplatePath is
    ''' set.
    ''' </summary>
    Public Sub New()
        Pen.Width = 1.0F
        ' Widen follows the pen's line join, so a round join keeps the widened corners from
        ' forming spikes.
        Pen.LineJoin = Drawing2D.LineJoin.Round
        ' Default location and scale of the shape
        Location = New System.Drawing.Point(10, 10)
        ' With the arrow template 1.2 wide, a scale of 20 draws it about 24 pixels wide and 20
        ' high.
        Scale = New System.Drawing.Size(20, 20)
    End Sub

    ' Here, the default template path is the standard "arrow"
    ' that we have come to know. Use one of the default constructors
    ' unless you really know what you are doing
    Private _TemplatePath As New System.Drawing.Drawing2D.GraphicsPath

    ' This PEN is used to both draw the OULINE of the widened path
    ' and indirectly helps to fill it if the PATH option is used extensively
    Private _Pen As New System.Drawing.Pen(Color.Red, 1.0F)

    ' If FillBrush is set it will fill the body of the arrow.
    ' To simulate a transparent fill, set the color to a transparent color
    Private _FillBrush As SolidBrush = Nothing

    ' Indirectly used to scale and translate the path and point in space
    Private _Matrix As New System.Drawing.Drawing2D.Matrix
    ' The actual fill and stored path information
    Private _pthLine As New System.Drawing.Drawing2D.GraphicsPath
    ' The widened outline of the path.
    Private _pthWidenedLine As New System.Drawing.Drawing2D.GraphicsPath
    ' The rectangle that surrounds this path.
    Private _Bounds As System.Drawing.RectangleF
    ' Angle associated with rotation.
    Private _Rotation As Double = 0
    ' This is the location of the arrow AFTER the rotation has been given.
    Private _Location As New System.Drawing.PointF(100, 100)
    ' The scale of the line. If you have drawn the line first with the
    ' a normal path and THEN use the scale, you can extend the line without
    ' stratching at the ends (like an HP laser usually hacks our documents up)
    Private _Scale As New System.Drawing.SizeF(100.0, 100.0)


    ' Variables used for the "Contains" method, telling us whether a point
    ' is or is not inside of this arrow
    Private _IsSmoothing As Boolean = True
    ''' <summary>
    ''' Only these modes count as antialiased when deciding whether to grow the bounds by half a
    ''' pixel.
    ''' </summary>
    Private _SmoothModes As IList(Of Drawing2D.SmoothingMode) = New SmoothingMode() {SmoothingMode.AntiAlias, SmoothingMode.HighQuality}
    ' This has to be tested after every draw as it can
    ' change on the fly.

    Public Property Pen() As Pen
        Get
            Return _Pen
        End Get
        Set(ByVal Value As Pen)
            _Pen = Value
        End Set
    End Property

    Public Property FillBrush() As SolidBrush
        Get
            Return _FillBrush
        End Get
        Set(ByVal Value As SolidBrush)
            _FillBrush = Value
        End Set
    End Property

    ' This allows all constructors to set this outside of the constructor.
    Public Property TemplatePath() As Drawing2D.GraphicsPath
        Get
            Return _TemplatePath
        End Get
        Set(ByVal Value As Drawing2D.GraphicsPath)
            _TemplatePath = Value
        End Set
    End Property

    Public Property Scale() As SizeF
        Get
            Return _Scale
        End Get
        Set(ByVal Value As SizeF)
            _Scale = Value
        End Set
    End Property

    Public Property Rotation() As Double
        Get
            Return _Rotation
        End Get
        Set(ByVal Value As Double)
            ' Mod keeps the sign, so -450 becomes -90 and 725 becomes 5.
            _Rotation = Value Mod 360.0
        End Set
    End Property

    Public Property Location() As PointF
        Get
            Return _Location
        End Get
        Set(ByVal Value As PointF)
            _Location = Value
        End Set
    End Property

    Public Sub Draw(ByVal gr As System.Drawing.Graphics)
        Draw(gr, False)
    End Sub

    Public Sub Draw(ByVal gr As System.Drawing.Graphics, ByVal SetArrowHeadToLocation As Boolean)
        Dim head As Integer = 0
        If SetArrowHeadToLocation Then
            ' This shifts the shape left by its whole scaled width, for example CInt(1.2 * 20) =
            ' 24 pixels for the arrow.
            head = CInt(_TemplatePath.GetBounds.Width * _Scale.Width)
        End If


        ' Keeps the Transformation set consistent
        _Matrix.Reset()
        ' Scale the matrix relative to the primary scale
        _Matrix.Scale(Me._Scale.Width, Me._Scale.Height, Drawing2D.MatrixOrder.Append)
        ' Translate it to the expected location
        _Matrix.Translate(_Location.X - head, _Location.Y, Drawing2D.MatrixOrder.Append)
        ' Rotate it to the appointed angle.
        _Matrix.RotateAt(CSng(_Rotation), _Location, Drawing2D.MatrixOrder.Append)


        ' Keep the Graphics path as simple as possible
        _pthLine.Reset()
        ' Contains tests against this path, so hit results always reflect the most recent Draw.
        _pthLine.AddPath(_TemplatePath, False)
        ' The steps were appended, so this scales first, then translates, then rotates about
        ' Location.
        _pthLine.Transform(_Matrix)

        ' Make sure the widened path is empty too
        _pthWidenedLine.Reset()
        ' Start with the current, known good path
        _pthWidenedLine.AddPath(_pthLine, False)

        ' Set up the widened path here if we want to fill it first here.
        If _FillBrush IsNot Nothing Then gr.FillPath(_FillBrush, _pthWidenedLine)

        ' This modifies the path itself, in essecence
        ' widening it into a thicker object
        _pthWidenedLine.Widen(_Pen)

        ' Get the Bounds of the widened object
        Dim rc As RectangleF = _pthWidenedLine.GetBounds
        ' Make sure we include everything drawn when
        ' doing the "Contains" tests
        If _IsSmoothing Then rc.Inflate(0.5, 0.5)

        ' May change on draw.
        _IsSmoothing = _SmoothModes.Contains(gr.SmoothingMode)

        ' The outline is filled after the body so the stroke covers the edge of the fill.
        If _Pen IsNot Nothing Then
            Using br As Brush = _Pen.Brush
                gr.FillPath(br, _pthWidenedLine)
            End Using
        End If
    End Sub

    ' This indexer allows you to use the "class(point)" syntax
    ' to see if a point is contained within your arrow.
    Default ReadOnly Property Contains(ByVal Pt As PointF) As Boolean
        Get
            ' Only the unwidened area counts. Before the first Draw the path is empty and this is
            ' False.
            Return _pthLine.IsVisible(Pt)
        End Get
    End Property


#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Static disposedValue As Boolean = False
            ' A Static local in an instance method keeps its value per instance, so a second
            ' Dispose does nothing.
            If Not disposedValue Then
                disposedValue = True
                For Each objDispose As IDisposable In New IDisposable() {_TemplatePath, _pthLine, _pthWidenedLine, _Matrix, _Pen}
                    objDispose.Dispose()
                Next
            End If
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
