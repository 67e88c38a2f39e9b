' Connects plugin properties and paints the editor canvas. Connections are built from plugin GUIDs
' and property names, stored in _LConnections, and pruned of entries with no target property or a
' "!DEL" marker. RefreshUserControl only starts a timer. RefreshUserControlNow sizes a backing
' bitmap to CanvasSize and runs the ForPaint_ steps in a fixed order; the first of these installs
' the zoom-and-scroll transform that every later step draws through. Hit tests map canvas
' rectangles back to control pixels using the same zoom (TrackBarZoomMain) and offsets (the two
' scroll bars), so picking stays aligned with drawing. The paint pass also sets
' SelectedPaintPluginIndex from the plugin under the mouse.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports JalteRio.Editor
Imports MAINInterface.TB.Projects
Partial Public Class ucEditor
    Inherits UserControl

    ''' <summary>
    ''' Places property slot Index evenly on a circle around the plugin's origin and returns an
    ''' offset relative to that origin, not an absolute position. The radius is half the diagonal of
    ''' a square of side PaintProp.Size. For example, Size 100 gives a radius of about 70.71; with 4
    ''' properties, slot 1 lands at (0, 70.71).
    ''' </summary>
    Private Function IndexToAnglePos(ByVal Index As Integer, ByVal PropertyCount As Integer, ByVal PaintProp As clsPaintPlugin) As PointF

        Dim TextDim = New Size(3, 3)
        ' With no properties or a non-positive count there is nothing to lay out, so the origin is
        ' returned instead of dividing by zero.
        If PaintProp.PublicProperties Is Nothing Then Return Point.Empty
        If PaintProp.PublicProperties.Count = 0 Then Return Point.Empty
        If PropertyCount < 1 Then Return Point.Empty


        Dim Distance As Double

        ' Converts the angular step of 360/PropertyCount degrees into radians. For example, 8
        ' properties give 45 degrees per slot.
        Dim OnceAngleInRadians As Double = 360 / PropertyCount * 0.017453292519943295

        Distance = Math.Sqrt((((PaintProp.Size / 2) ^ 2) + ((PaintProp.Size / 2) ^ 2)))

        Dim X As Double
        Dim Y As Double
        Dim Pos As PointF

        X = Math.Cos(OnceAngleInRadians * Index) * Distance
        Y = Math.Sin(OnceAngleInRadians * Index) * Distance
        Pos = New PointF(X, Y)
        Return Pos

    End Function
    ''' <summary>
    ''' Commits the connection that is currently being built interactively.
    ''' </summary>
    Private Sub AddConnectionOnCurrentMousePosition()
        AddConnection(_CurrentConnection)
    End Sub
    ''' <summary>
    ''' Resolves both GUIDs against _LPaintPlugins and wraps the result in a PropertyConnection. A
    ''' property name is attached only to an end whose plugin was found. If the From plugin is not
    ''' found, the From property stays unset, and the public overload then discards the connection.
    ''' </summary>
    Private Sub AddConnection(ByVal FromPluginGuid As String, ByVal FromPluginName As String, ByVal FromPublicProperty As String, ByVal ToPluginGuid As String, ToPluginName As String, ByVal ToPublicProperty As String)
        Dim FromPaintProp As clsPaintPlugin = Nothing
        Dim ToPaintProp As clsPaintPlugin = Nothing

        Dim Cnn As Editor.PropertyConnection = New PropertyConnection


        FromPaintProp = cPluginFinder.GetPaintPluginByGuid(FromPluginGuid, _LPaintPlugins)
        ToPaintProp = cPluginFinder.GetPaintPluginByGuid(ToPluginGuid, _LPaintPlugins)

        Cnn.PaintPluginFrom = FromPaintProp
        If FromPaintProp IsNot Nothing Then
            Cnn.PaintPluginFrom_SelectedPublicProperty = FromPublicProperty
        End If

        Cnn.PaintPluginTo = ToPaintProp
        If ToPaintProp IsNot Nothing Then
            Cnn.PaintPluginTo_SelectedPublicProperty = ToPublicProperty
        End If

        AddConnection(Cnn)
    End Sub
    ''' <summary>
    ''' Adds a connection that may be half-built. It needs at least a From property; an entry with
    ''' no To property is kept only until the next CleanConnectionList call removes it. When both
    ''' ends are set, the interactive connection in _CurrentConnection is restarted.
    ''' </summary>
    Public Sub AddConnection(ByVal Connection As Editor.PropertyConnection)
        If String.IsNullOrEmpty(Connection.PaintPluginFrom_SelectedPublicProperty) Then Exit Sub
        Dim HasValue As Boolean = False
        If Not String.IsNullOrEmpty(Connection.PaintPluginFrom_SelectedPublicProperty) And Not String.IsNullOrEmpty(Connection.PaintPluginTo_SelectedPublicProperty) Then HasValue = True

        ' Cleaning happens before the add, so the entry added here survives this call even if its
        ' To side is still empty.
        CleanConnectionList()

        'Add the connection
        Connection = Connection.Clone

        _LConnections.Add(Connection)

        If HasValue = True Then
            'This connection is completed, clear up and create a new one
            CleanUnusedOrBadConnections(False)
            _CurrentConnection = New Editor.PropertyConnection

        End If

        ' Pushes the From property's value only when both plugins were resolved; a connection to a
        ' missing plugin is stored but triggers nothing.
        If Connection.PaintPluginTo IsNot Nothing And Connection.PaintPluginFrom IsNot Nothing Then
            SetPropertyValue(Connection.PaintPluginFrom.RecommendedGuid, Connection.PaintPluginFrom.PluginClassName, Connection.PaintPluginFrom_SelectedPublicProperty, True)
        End If

    End Sub
    ''' <summary>
    ''' Removes connections with an empty target property or a target property starting with "!DEL".
    ''' It then refreshes GuidFrom/GuidTo from the attached plugins, which
    ''' PublicPropertyIsSelectedByConnection compares against.
    ''' </summary>
    Private Sub CleanConnectionList()
        Dim I As Integer = 0
        Do
            If I > _LConnections.Count - 1 Then
                Exit Do
            End If
            Dim Cnn As PropertyConnection = _LConnections(I)

            If String.IsNullOrEmpty(Cnn.PaintPluginTo_SelectedPublicProperty) OrElse Cnn.PaintPluginTo_SelectedPublicProperty.StartsWith("!DEL") Then
                _LConnections.RemoveAt(I)
                I -= 1
            End If

            I += 1
        Loop
        'Fill GUID if necessary
        For I = 0 To _LConnections.Count - 1
            If _LConnections(I).PaintPluginFrom IsNot Nothing Then
                If _LConnections(I).PaintPluginFrom.Plugin IsNot Nothing Then _LConnections(I).GuidFrom = _LConnections(I).PaintPluginFrom.Plugin.Guid
            End If
            If _LConnections(I).PaintPluginTo IsNot Nothing Then
                If _LConnections(I).PaintPluginTo.Plugin IsNot Nothing Then _LConnections(I).GuidTo = _LConnections(I).PaintPluginTo.Plugin.Guid
            End If
        Next
    End Sub



#Region "COMMON METHODS"

    Private ReadOnly Property CurrentMousePosScaled As PointF
        Get
            Return MousePosScaled(_CurrentMousePos)
        End Get
    End Property
    ''' <summary>
    ''' Converts a control-pixel point into canvas coordinates by dividing by the zoom and adding
    ''' the scroll offset. For example, zoom 200 (Zm 2), point (100,50) and scroll (30,10) give
    ''' (80,35). This is the inverse of the transform set in ForPaint_CalcZoom.
    ''' </summary>
    Private Function MousePosScaled(ByVal Pt As PointF) As PointF
        ' Hidden controls and calls from another thread get the origin, so scroll bars and the
        ' trackbar are only read on the UI thread.
        If Me.Visible = False Then Return Point.Empty
        If Me.InvokeRequired = True Then Return Point.Empty
        Dim Zm As Single = TrackBarZoomMain.Value / 100
        Dim Out As PointF
        Out.X = (Pt.X / Zm) + HScrollBar1.Value
        Out.Y = (Pt.Y / Zm) + VScrollBar1.Value
        Return Out
    End Function
    ''' <summary>
    ''' Cancels any move or half-built connection and clears the selection before repainting.
    ''' </summary>
    Private Sub ClearAction()
        _ObjectMovingPaintProp = Nothing
        _CurrentConnection = New Editor.PropertyConnection
        CleanConnectionList()
        SelectedPaintPluginIndex = -1
        RefreshUserControl()
    End Sub
    ''' <summary>
    ''' Only enables the timer, so several refresh requests in a row just leave the same timer
    ''' enabled; no drawing happens here.
    ''' </summary>
    Public Sub RefreshUserControl()


        TimerRefreshUserControl.Enabled = True
    End Sub

    ''' <summary>
    ''' Size of the backing bitmap; RefreshUserControlNow recreates the bitmap whenever pic.Image
    ''' differs from it.
    ''' </summary>
    Public Property CanvasSize As Size


    Private Sub RefreshUserControlNow()

        Dim FirstTime As Boolean = False
        ' A zero-sized picture box has nothing to show, so drawing is skipped.
        If pic.Width < 1 Or pic.Height < 1 Then Exit Sub
        Dim pSize As Size = CanvasSize
        ' The new bitmap is assigned before the old one is disposed, so pic never holds a disposed
        ' image.
        If pic.Image Is Nothing OrElse pic.Image.Size <> pSize Then
            Dim OldImage As Image = pic.Image
            pic.Image = New Bitmap(pSize.Width, pSize.Height, Imaging.PixelFormat.Format32bppArgb)
            If OldImage IsNot Nothing Then OldImage.Dispose()
            FirstTime = True
        End If
        Dim Bm As Bitmap = pic.Image
        Using gr As Graphics = Graphics.FromImage(Bm)
            RefreshUserControlNow(Bm, gr)
        End Using
        ' A freshly created bitmap is shown as a whole, so partial invalidation is not needed.
        If FirstTime = True Then
            pic.Image = Bm
            Exit Sub
        End If

        Dim R As Rectangle
        If 1 = 1 Or TimerRefreshHQ.Enabled = False Or _Quality = QualityStyle.GoodQuality Then
            'HQ refresh done OR zoom = 100% (no hq refresh done) => update all clientRectangle
            R = Rectangle.Intersect(Me.ClientRectangle, New Rectangle(0, 0, pSize.Width, pSize.Height))
            R.Inflate(-1, -1)
        Else
            Dim Zm As Single = TrackBarZoomMain.Value / 100
            Dim EditorSize As Size
            RaiseEvent ReceivingMessage(Me, "Main", "EditorSize", Nothing, EditorSize)
            R = New Rectangle(0, 0, EditorSize.Width / 1, EditorSize.Height / 1)
            R.Inflate(-20, -20)
        End If

        ' Empty or degenerate regions are not invalidated.
        If R.X > 0 And R.Y > 0 And R.Width > 1 And R.Height > 0 Then
            pic.Invalidate(R)
        End If

    End Sub

    ''' <summary>Process the whole drawing on the image, here the images are definitly created</summary>
    ''' <param name="bm">Target bitmap</param>
    ''' <param name="gr">Graphics to use Graphics.Fromimage(bm)</param>
    Private Sub RefreshUserControlNow(ByVal bm As Bitmap, ByVal gr As Graphics)
        gr.InterpolationMode = InterpolationMode.Bicubic
        gr.SmoothingMode = SmoothingMode.AntiAlias

        ' The smoothing modes are set before the designer check, but in the designer nothing is
        ' drawn.
        If Me.DesignMode = True Then Exit Sub

        ForPaint_CalcZoom(bm, gr)
        ForPaint_DrawBackground(bm, gr)
        ForPaint_DrawGrid(bm, gr)
        ForPaint_DrawPlugins(bm, gr)
        ForPaint_DrawConnections(bm, gr)
        ForPaint_DrawMousePos(bm, gr)

    End Sub
    ''' <summary>
    ''' Returns the index in _LPaintPlugins whose zoomed, scrolled bounds (plus a 6-pixel margin)
    ''' contain Pos, or -1. Later plugins win, matching the drawing order. For example, bounds 40x40
    ''' at position (100,100), scroll (20,0) and Zm 1.5 give (120,150,60,60), inflated to
    ''' (114,144,72,72).
    ''' </summary>
    Private Function GetPaintPluginIndexFromPos(ByVal Pos As Point) As Integer
        Dim Out As Integer = -1

        Dim R As RectangleF
        Dim pPaintProp As clsPaintPlugin
        Dim Zm As Single = TrackBarZoomMain.Value / 100
        For I As Integer = 0 To _LPaintPlugins.Count - 1
            pPaintProp = _LPaintPlugins(I)
            R = pPaintProp.Path.GetBounds
            R.Offset(pPaintProp.Position)
            R.X = R.X - HScrollBar1.Value
            R.Y = R.Y - VScrollBar1.Value
            R.X = R.X * Zm
            R.Y = R.Y * Zm
            R.Width = R.Width * Zm
            R.Height = R.Height * Zm
            R.Inflate(6, 6)
            If R.Contains(Pos) Then Out = I

        Next
        Return Out
    End Function

    ''' <summary>
    ''' Same canvas-to-control mapping as GetPaintPluginIndexFromPos, applied to one canvas
    ''' rectangle with a 2-pixel margin.
    ''' </summary>
    Private Function ContainsPluginInfoObject(ByVal Pos As Point, ByVal RSetting As Rectangle) As Boolean
        Dim out As Boolean = False
        Dim R As RectangleF = RSetting

        Dim Zm As Single = TrackBarZoomMain.Value / 100
        R.X = R.X - HScrollBar1.Value
        R.Y = R.Y - VScrollBar1.Value
        R.X = R.X * Zm
        R.Y = R.Y * Zm
        R.Width = R.Width * Zm
        R.Height = R.Height * Zm
        R.Inflate(2, 2)
        If R.Contains(Pos) Then out = True
        Return out
    End Function


    Public Sub RemovePaintPlugin(ByVal PaintPlugin As clsPaintPlugin)
        If PaintPlugin Is Nothing Then Exit Sub
        _LPaintPlugins.Remove(PaintPlugin)
        RefreshUserControl()
    End Sub

#End Region


#Region "SMALL TOOLS"

    ''' <summary>
    ''' Derives scroll ranges from how much canvas fits in the picture box at the current zoom, then
    ''' installs the transform. For example, a 1000-wide bitmap in a 400-wide box at Zm 0.5 shows
    ''' 800 units, so the H range is 0..200.
    ''' </summary>
    Private Sub ForPaint_CalcZoom(ByVal bm As Bitmap, ByVal gr As Graphics)

        If bm Is Nothing Then Exit Sub

        Dim MatScaleNew As New Matrix
        Dim Zm As Single = TrackBarZoomMain.Value / 100
        Dim xMax As Integer = pic.ClientSize.Width / Zm
        Dim yMax As Integer = pic.ClientSize.Height / Zm
        ' The grid step is reset to 3x3 on every paint, so the grid spacing and PosToGridPos
        ' depend on this value.
        _Grid = New Size(3, 3)

        'H Scroll Bar
        If bm.Width - xMax > 0 Then
            HScrollBar1.Enabled = True
            HScrollBar1.Minimum = 0
            HScrollBar1.Maximum = bm.Width - xMax

        ElseIf bm.Width - xMax < 0 Then
            HScrollBar1.Enabled = True
            HScrollBar1.Minimum = bm.Width - xMax
            HScrollBar1.Maximum = 0
        Else
            HScrollBar1.Enabled = False
        End If

        'V Scroll Bar
        If bm.Height - yMax > 0 Then
            VScrollBar1.Enabled = True
            VScrollBar1.Minimum = 0
            VScrollBar1.Maximum = bm.Height - yMax

        ElseIf bm.Height - yMax < 0 Then
            VScrollBar1.Enabled = True
            VScrollBar1.Minimum = bm.Height - yMax
            VScrollBar1.Maximum = 0
        Else
            VScrollBar1.Enabled = False
        End If

        'If Zoom = 100% .Scale will remain 1 horizontaly and verticaly
        If gr IsNot Nothing Then
            xMax = (bm.Width * 1) / Zm
            yMax = (bm.Height * 1) / Zm
            ' bm.Width/xMax equals Zm apart from integer rounding. Scale followed by Translate
            ' uses the default prepend order, so points are shifted by the scroll value first and
            ' then scaled: screen = (canvas - scroll) * Zm, as the hit tests assume.
            MatScaleNew.Scale(bm.Width / xMax, bm.Height / yMax)
            MatScaleNew.Translate(0 - HScrollBar1.Value, 0 - VScrollBar1.Value)
            gr.Transform = MatScaleNew
        End If

    End Sub
    ''' <summary>
    ''' Grid lines fall every _Grid*10 canvas units, which is 30 with the 3x3 grid. For example, a
    ''' 100-wide bitmap gets vertical lines at 0, 30, 60 and 90. All lines go into one path and are
    ''' drawn with a single DrawPath call.
    ''' </summary>
    Private Sub ForPaint_DrawGrid(ByVal bm As Bitmap, ByVal gr As Graphics)

        Dim Pn As New Pen(Color.FromArgb(TransCalc(190), 190, 190, 190), 1)
        Dim gP As New Drawing2D.GraphicsPath
        Dim MatScaleNew As New Matrix
        Dim bmRealWidth As Integer = (bm.Width * 1)
        Dim bmRealHeight As Integer = (bm.Height * 1)
        For X As Single = 0 To bm.Width - 1 Step _Grid.Width * 10
            gP.AddLine(X, 0, X, bm.Height)
            gP.CloseFigure()
        Next
        For Y As Single = 0 To bm.Height - 1 Step _Grid.Height * 10
            gP.StartFigure()
            gP.AddLine(0, Y, bm.Width, Y)
            gP.CloseFigure()
        Next
        gr.DrawPath(Pn, gP)
        Pn.Dispose()
        gP.Dispose()
        MatScaleNew.Dispose()

    End Sub
    ''' <summary>
    ''' Clamps an alpha value into 30..255. For example, 20 becomes 30 and 300 becomes 255.
    ''' </summary>
    Private Function TransCalc(ByVal value As Integer) As Integer
        value = Math.Max(30, value)
        value = Math.Min(255, value)
        Return value
    End Function
    ''' <summary>
    ''' Below 100% zoom, builds a checkerboard tile whose squares are Zm*20 pixels (at least 1) and
    ''' sets it as pic's background. For example, Zm 0.5 gives 10-pixel squares in a 20x20 tile. The
    ''' bitmap is then cleared to transparent so the tile can show through.
    ''' </summary>
    Private Sub ForPaint_DrawBackground(ByVal bm As Bitmap, ByVal gr As Graphics)
        Dim Zm As Single = TrackBarZoomMain.Value / 100

        Dim XBox As Integer = Math.Max(1, Zm * 20)

        'Background under image
        If Zm < 1 Then
            Dim bmCol As New Bitmap(XBox * 2, XBox * 2, Imaging.PixelFormat.Format32bppArgb)
            Using grCol As Graphics = Graphics.FromImage(bmCol)
                grCol.Clear(Color.FromArgb(20, 220, 220, 220))
                grCol.FillRectangle(Brushes.LightGray, New Rectangle(0, 0, XBox, XBox))
                grCol.FillRectangle(Brushes.LightGray, New Rectangle(XBox, XBox, XBox, XBox))
            End Using

            ' The replaced background image is disposed only after the new one is assigned.
            Dim OldBackground As Image = pic.BackgroundImage
            pic.BackgroundImage = bmCol
            If OldBackground IsNot Nothing Then OldBackground.Dispose()
            gr.Clear(Color.Transparent)
        End If

        ' This local shadows the CanvasSize property within this method and holds the editor size
        ' requested below.
        Dim CanvasSize As Size
        ' Outside the HQ timer phase, or in good quality, the whole canvas is filled.
        If TimerRefreshHQ.Enabled = False Or _Quality = QualityStyle.GoodQuality Then
            'HQ refresh done OR zoom = 100% (no hq refresh done) => update all clientRectangle
            gr.FillRectangle(Brushes.WhiteSmoke, 0, 0, bm.Width, bm.Height)
            Exit Sub
        End If
        RaiseEvent ReceivingMessage(Me, "Main", "EditorSize", Nothing, CanvasSize)

        ' Fills only the visible part of the canvas, in canvas units: the scroll offset plus the
        ' editor size divided by zoom.
        Dim R As New Rectangle(HScrollBar1.Value * 1, VScrollBar1.Value * 1, CanvasSize.Width / Zm, CanvasSize.Height / Zm)
        gr.FillRectangle(Brushes.WhiteSmoke, R)

    End Sub


    ''' <summary>
    ''' Draws every plugin shape with shadow, fill or highlight, icon, title and property markers,
    ''' then records which plugin is highlighted. V starts as the plugin under the mouse.
    ''' </summary>
    Private Sub ForPaint_DrawPlugins(ByVal bm As Bitmap, ByVal gr As Graphics)
        Dim MatTranslateNew As New Matrix
        Dim I As Integer
        Dim V As Integer
        Dim pPaintProp As clsPaintPlugin
        Dim MyPenOut As Pen

        Dim MouseMoveDrawPos As PointF
        Dim MyPath As Drawing2D.GraphicsPath
        Dim MyBrushShadow As New SolidBrush(Color.FromArgb(TransCalc(40), 0, 0, 0))
        Dim MyPathForShadow As Drawing2D.GraphicsPath
        Dim MatTranslateNewForShadow As New Matrix
        Dim llPaintProp As New List(Of clsPaintPlugin)
        V = GetPaintPluginIndexFromPos(_CurrentMousePos)
        Dim txtSize As Size
        Dim Zm As Single = TrackBarZoomMain.Value / 100
        'Avoid the large transparent frame
        Dim DisplaySize As Size
        RaiseEvent ReceivingMessage(Me, "Main", "EditorSize", Nothing, DisplaySize)
        ' Visible canvas area with a 20-unit margin, used below to decide which plugins to draw.
        Dim smallRectOfImage As Rectangle = New Rectangle(HScrollBar1.Value * 1, VScrollBar1.Value * 1, DisplaySize.Width / Zm, DisplaySize.Height / Zm)
        smallRectOfImage.Inflate(20, 20)

        llPaintProp.AddRange(_LPaintPlugins.ToArray)
        ' The plugin being dragged is appended last so it is drawn over the others. Its index in
        ' llPaintProp equals _LPaintPlugins.Count.
        If _ObjectMovingPaintProp IsNot Nothing Then
            llPaintProp.Add(_ObjectMovingPaintProp)
        End If
        'Property plugin
        For I = 0 To llPaintProp.Count - 1
            pPaintProp = llPaintProp(I)
            MatTranslateNew.Reset()
            MouseMoveDrawPos = pPaintProp.Position
            ' Shapes are drawn at their grid-snapped position, while hit testing uses the raw
            ' Position.
            MouseMoveDrawPos = PosToGridPos(MouseMoveDrawPos)
            MatTranslateNew.Translate(MouseMoveDrawPos.X, MouseMoveDrawPos.Y)


            MyPath = pPaintProp.Path.Clone
            MyPath.Transform(MatTranslateNew)
            'Only draw object which are visible inside pixture
            Dim DoPaint As Boolean = False
            ' Plugins are skipped only while the HQ timer runs. Even then, a plugin is drawn if it
            ' is within 300 canvas units of the mouse, inside the visible area, or if auto refresh
            ' or the locked label is on.
            If TimerRefreshHQ.Enabled = False Then DoPaint = True
            If Math.Abs(MouseMoveDrawPos.X - CurrentMousePosScaled.X) < 300 And Math.Abs(MouseMoveDrawPos.Y - CurrentMousePosScaled.Y) < 300 Then DoPaint = True
            If AutoRefreshView = True Then DoPaint = True
            If smallRectOfImage.Contains(Rectangle.Truncate(MyPath.GetBounds)) Then DoPaint = True
            If lblLocked.Visible = True Then DoPaint = True

            If DoPaint = True Then
                MatTranslateNewForShadow.Reset()
                ' The shadow is the same path offset by 1.5 units and filled with a translucent
                ' black brush before the shape itself.
                MatTranslateNewForShadow.Translate(MouseMoveDrawPos.X + 1.5, MouseMoveDrawPos.Y + 1.5)
                MyPathForShadow = pPaintProp.Path.Clone
                MyPathForShadow.Transform(MatTranslateNewForShadow)
                gr.FillPath(MyBrushShadow, MyPathForShadow)
                MyPathForShadow.Dispose()

                ' A plugin whose Plugin object is missing gets a red "x" centred in its shape.
                If pPaintProp.Plugin Is Nothing Then
                    'Message in case plugin not found (when loading project)

                    txtSize = gr.MeasureString("x", _Fnt).ToSize
                    gr.DrawString("x", _Fnt, Brushes.Red, MyPath.GetBounds.Left + ((MyPath.GetBounds.Width - txtSize.Width) / 2), MyPath.GetBounds.Top + ((MyPath.GetBounds.Height - txtSize.Height) / 2))
                End If
                'Object is not moving, MOUSE MOVE
                If ForPaint_DrawPublicProperties(Nothing, Nothing, pPaintProp) = True Then V = I


                Dim MyPenColor As Color = pPaintProp.BorderColor
                MyPenOut = New Pen(MyPenColor)

                ' The highlighted plugin gets a dotted, unfilled outline; others are filled, and a
                ' missing fill brush is replaced by a red one that stays on the plugin.
                If I = V Then
                    MyPenOut.DashStyle = Drawing2D.DashStyle.Dot
                Else
                    If pPaintProp.FillColor Is Nothing Then pPaintProp.FillColor = New SolidBrush(Color.Red)
                    gr.FillPath(pPaintProp.FillColor, MyPath)
                End If

                'Draw Background Img from Guiinfo
                Dim pic As Bitmap = GetPropertyThumbnail(pPaintProp)
                If pic IsNot Nothing Then
                    Dim IconRect As RectangleF = MyPath.GetBounds
                    ' The icon is inset by a seventh of the bounds on each side. For example,
                    ' 70x70 bounds give a 50x50 icon.
                    IconRect.Inflate(New Size(-IconRect.Width / 7, -IconRect.Height / 7))
                    gr.DrawImage(pic, IconRect, New RectangleF(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
                End If


                gr.DrawPath(MyPenOut, MyPath)
                MyPenOut.Dispose()

                If DrawPropertyNames = True Then
                    txtSize = gr.MeasureString(pPaintProp.Title, _Fnt).ToSize
                    '(X,Y) location of text
                    Dim PointTxt As New Point(MyPath.GetBounds.Left + (MyPath.GetBounds.Width / 2) - (txtSize.Width / 2), MyPath.GetBounds.Top - txtSize.Height)
                    If I <> V Then
                        Using TitleBrush As New SolidBrush(Color.FromArgb(120, 255, 0, 0))
                            gr.DrawString(pPaintProp.Title, _Fnt, TitleBrush, PointTxt)
                        End Using
                    Else
                        gr.DrawString(pPaintProp.Title, _Fnt, Brushes.Red, PointTxt)
                    End If
                End If


                ' Drawn after the shape so the property markers appear on top of it.
                If ForPaint_DrawPublicProperties(bm, gr, pPaintProp) = True Then V = I

            End If
            MyPath.Dispose()

        Next
        MyBrushShadow.Dispose()
        MatTranslateNew.Dispose()
        MatTranslateNewForShadow.Dispose()
        'THIS WILL BE THE INDEX OF EXACT OBJECT WHERE USER CLICKED, EVEN IF PLLPAINTPROP WAS Reordered)
        SelectedPaintPluginIndex = V


    End Sub
    ''' <summary>
    ''' Returns the plugin's 64x64 icon, or Nothing when the plugin or its icon is missing.
    ''' </summary>
    Private Function GetPropertyThumbnail(ByVal PaintProp As clsPaintPlugin) As Bitmap
        If PaintProp Is Nothing Then Return Nothing
        If PaintProp.Plugin Is Nothing Then Return Nothing
        If PaintProp.Plugin.Icon64x64 Is Nothing Then Return Nothing
        Return PaintProp.Plugin.Icon64x64
    End Function

    ''' <summary>
    ''' Maps a value's runtime type to a display colour. Nothing maps to black, and every result
    ''' gets alpha 190.
    ''' </summary>
    Private Function GetColor(ByVal O As Object) As Color
        Dim Col As Color = Color.Red

        If O IsNot Nothing Then
            ' Enums are reduced to their underlying type, so an Integer-backed enum gets the
            ' Integer colour.
            If O.GetType.IsEnum Then O = System.Convert.ChangeType(O, System.Enum.GetUnderlyingType(O.GetType))

            ' The first matching case wins. The Object case is last, so unlisted types such as
            ' Double or Short fall through to it.
            Select Case True

                'Common types
                Case TypeOf (O) Is Boolean
                    Col = Color.FromArgb(0, 150, 240)
                Case TypeOf (O) Is Byte
                    Col = Color.FromArgb(0, 150, 200)
                Case TypeOf (O) Is Integer
                    Col = Color.FromArgb(0, 150, 160)
                Case TypeOf (O) Is Long
                    Col = Color.FromArgb(0, 150, 120)
                Case TypeOf (O) Is Single
                    Col = Color.FromArgb(0, 150, 80)
                Case TypeOf (O) Is Decimal
                    Col = Color.FromArgb(0, 150, 40)
                Case TypeOf (O) Is Point
                    Col = Color.FromArgb(50, 140, 140)
                Case TypeOf (O) Is PointF
                    Col = Color.FromArgb(50, 140, 140)
                Case TypeOf (O) Is Size
                    Col = Color.FromArgb(50, 140, 140)
                Case TypeOf (O) Is SizeF
                    Col = Color.FromArgb(50, 140, 140)
                Case TypeOf (O) Is Rectangle
                    Col = Color.FromArgb(50, 140, 140)
                Case TypeOf (O) Is RectangleF
                    Col = Color.FromArgb(50, 140, 140)

                    'Types
                Case TypeOf (O) Is String
                    Col = Color.FromArgb(255, 0, 150)
                Case TypeOf (O) Is Bitmap
                    Col = Color.FromArgb(180, 140, 0)
                Case TypeOf (O) Is Image
                    Col = Color.FromArgb(180, 140, 0)
                Case TypeOf (O) Is Graphics
                    Col = Color.FromArgb(50, 140, 0)
                Case TypeOf (O) Is Drawing2D.Matrix
                    Col = Color.FromArgb(90, 140, 0)
                Case TypeOf (O) Is MAINInterface.TB.Projects.PluginManager.clsImageInfo
                    ' Image info is red when its image is missing, its width is 2 or less, or
                    ' reading them throws; otherwise it is orange.
                    Dim Missing As Boolean = True
                    Dim C As MAINInterface.TB.Projects.PluginManager.clsImageInfo = CType(O, MAINInterface.TB.Projects.PluginManager.clsImageInfo)
                    Try
                        If C.Image IsNot Nothing AndAlso C.ImageSize.Width > 2 Then Missing = False
                    Catch ex As Exception
                        GC.Collect()
                    End Try
                    If Missing = True Then
                        Col = Color.FromArgb(190, 0, 0)
                    Else
                        Col = Color.FromArgb(255, 175, 0)
                    End If
                Case TypeOf (O) Is MAINInterface.TB.Projects.PluginManager.clsGuiInfo
                    Col = Color.FromArgb(225, 115, 0)

                Case TypeOf (O) Is Color
                    Col = Color.FromArgb(0, 0, 255)
                Case TypeOf (O) Is Array
                    Col = Color.FromArgb(80, 180, 40)
                Case TypeOf (O) Is Control
                    Col = Color.FromArgb(150, 150, 190)
                Case TypeOf (O) Is Object
                    Col = Color.FromArgb(180, 120, 120)
            End Select
        Else
            Col = Color.Black
        End If
        Col = Color.FromArgb(190, Col.R, Col.G, Col.B)
        Return Col
    End Function
    ''' <summary>
    ''' Subtracts 40 from each channel, floored at 0, and keeps alpha. For example, (30,150,240)
    ''' becomes (0,110,200).
    ''' </summary>
    Private Function Darken(ByVal Col As Color) As Color
        Dim R As Integer = Col.R
        Dim G As Integer = Col.G
        Dim B As Integer = Col.B
        Return Color.FromArgb(Col.A, Math.Max(0, R - 40), Math.Max(0, G - 40), Math.Max(0, B - 40))
    End Function

    ''' <summary>
    ''' True when Guid/PropName is either end of any connection that touches the selected plugin's
    ''' selected property. The selected property itself therefore matches whenever it has a
    ''' connection.
    ''' </summary>
    Private Function PublicPropertyIsSelectedByConnection(ByVal Guid As String, ByVal PropName As String) As Boolean
        Dim Out As Boolean = False
        Dim cLpropConRel As New List(Of PropertyConnection)
        Try
            If _SelectedPaintPluginIndex > -1 Then
                'Register selected property
                For I As Integer = 0 To _LConnections.Count - 1
                    Dim PropConnRel As PropertyConnection = _LConnections.Item(I)

                    'Left =>Right
                    If PropConnRel.PaintPluginFrom IsNot Nothing Then
                        ' Connection GUIDs (copied from Plugin.Guid in CleanConnectionList) are
                        ' compared against the selected plugin's RecommendedGuid.
                        If PropConnRel.GuidFrom = _LPaintPlugins.Item(_SelectedPaintPluginIndex).RecommendedGuid Then
                            If PropConnRel.PaintPluginFrom_SelectedPublicProperty = _LPaintPlugins.Item(_SelectedPaintPluginIndex).GetPropertyNameFromIndex(_SelectedPublicPropertyIndexWithoutFilter) Then
                                cLpropConRel.Add(PropConnRel)
                            End If
                        End If
                    End If
                    'Right <= Left
                    If PropConnRel.PaintPluginTo IsNot Nothing Then
                        If PropConnRel.GuidTo = _LPaintPlugins.Item(_SelectedPaintPluginIndex).RecommendedGuid Then
                            If PropConnRel.PaintPluginTo_SelectedPublicProperty = _LPaintPlugins.Item(_SelectedPaintPluginIndex).GetPropertyNameFromIndex(_SelectedPublicPropertyIndexWithoutFilter) Then
                                cLpropConRel.Add(PropConnRel)
                            End If
                        End If
                    End If
                Next

                For Each Prop As PropertyConnection In cLpropConRel
                    'Right <= Left
                    If Prop.GuidTo = Guid And Prop.PaintPluginTo_SelectedPublicProperty = PropName Then
                        Out = True
                    End If
                    'Left => Right
                    If Prop.GuidFrom = Guid And Prop.PaintPluginFrom_SelectedPublicProperty = PropName Then
                        Out = True
                    End If
                Next

            End If

        Catch ex As Exception
            ' Any exception while reading the lists clears both selection indexes and returns
            ' False.
            _SelectedPublicPropertyIndexWithoutFilter = -1
            _SelectedPaintPluginIndex = -1
        End Try

        Return Out
    End Function


#End Region





End Class
