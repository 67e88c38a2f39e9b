' Draws each plugin's public properties as small coloured dots placed around the plugin's position
' and draws the connections between properties as lines with arrowheads. It also handles mouse,
' keyboard, zoom and scroll input on the canvas. ForPaint_DrawPublicProperties both paints and
' hit-tests: called with a Graphics it draws, and called with Nothing (from mouse down and from
' deletion) it only records which property dot is under the cursor in the plugin's
' SelectedPublicProperty. Mouse down either fills the from or to end of _CurrentConnection or
' starts a drag through the shadow object _ObjectMovingPaintProp, and mouse up drops it onto the
' grid and calls AddConnectionOnCurrentMousePosition. While TimerRefreshHQ is enabled the view is
' in a cheaper drawing phase that reuses the cached font and skips some values, arrowheads and the
' debug text.
Imports JalteRio.PaintPlugin
Imports JalteRio.Editor
Imports System.Linq
Imports TB.ComponentModel
Imports MAINInterface.TB
Imports TB.ComponentModel.Boxes
Imports MAINInterface.TB.Projects.PluginManager

Partial Public Class ucEditor
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns True only when _CurrentMousePos lies on one of the plugin's shown property dots, and
    ''' False on any exception. As a side effect it rebuilds PaintProp.Path as the outline through
    ''' the dot centres.
    ''' </summary>
    Private Function ForPaint_DrawPublicProperties(bm As Bitmap, gr As Graphics, PaintProp As clsPaintPlugin) As Boolean
        If PaintProp.PublicProperties Is Nothing Then Return False
        ' While a plugin is being dragged, no dots are drawn or hit-tested, so hovering cannot
        ' change the selected property mid-drag.
        If Me._ObjectMovingPaintProp IsNot Nothing Then Return False
        Try
            Dim i As Integer
            Dim cEllipseSize As New Size(3, 3)
            Dim OldPoint As PointF
            Dim p As PointF
            Dim GP As New Drawing2D.GraphicsPath
            Dim sKey As String
            Dim blnContainsPoint As Boolean = False


            Dim cBrush As SolidBrush = Nothing
            Dim cPen As Pen = Nothing
            Dim oValue As Object
            Dim sFilterList As List(Of String) = Nothing
            ' The small font is rebuilt on every pass outside the cheap phase so that it follows
            ' the current zoom. During the cheap phase the cached font is reused.
            If Me.TimerRefreshHQ.Enabled = False Then
                If _FntSmall IsNot Nothing Then _FntSmall.Dispose()
                _FntSmall = Nothing
            End If
            If _FntSmall Is Nothing Then
                ' The size is 10 divided by the zoom factor, passed through myTrim with 2.5 and
                ' 10. At 200 % zoom the raw value is 10 / 2 = 5 pixels.
                _FntSmall = New Font("Arial", MAINInterface.TB.Math.modMath.myTrim(10 / (Me.TrackBarZoomMain.Value / 100), 2.5, 10), FontStyle.Regular, GraphicsUnit.Pixel)
            End If
            ' sFilterList starts as Nothing, and the loop relies on this call to fill it with the
            ' property names shown for this plugin's Guid.
            Me.FilterBasePropertyList(sFilterList, PaintProp.Plugin.Guid)


            OldPoint = Point.Empty
            ' l counts only the shown properties and places the dots, while i counts all
            ' properties and is what gets stored as the selected unfiltered index.
            Dim l As Integer = 0

            For i = 0 To PaintProp.PublicProperties.Count - 1
                sKey = PaintProp.GetPropertyNameFromIndex(i)

                If sFilterList.Contains(sKey) = False Then Continue For

                ' The 3×3 rectangle starts at the truncated plugin position and is shifted by the
                ' dot offset minus half its size so the dot is centred. With position (100,50) and
                ' p = (10.2,-4), X becomes 100 + 10.2 − 1.5 = 108.7, stored as 109.
                Dim SmallRect As New Rectangle(Point.Truncate(PaintProp.Position), cEllipseSize)
                ' The offset is relative to the plugin's position and depends on the dot's place
                ' among sFilterList.Count shown properties.
                p = IndexToAnglePos(l, sFilterList.Count, PaintProp)
                SmallRect.X += p.X - cEllipseSize.Width / 2
                SmallRect.Y += p.Y - cEllipseSize.Height / 2


                'Colors
                If cBrush IsNot Nothing Then cBrush.Dispose()
                If cPen IsNot Nothing Then cPen.Dispose()
                ' The value is read by reflection from the plugin property named sKey. A missing
                ' property makes GetProperty return Nothing, and the resulting exception ends the
                ' pass through the outer Catch with False.
                oValue = PaintProp.Plugin.GetType.GetProperty(sKey).GetValue(PaintProp.Plugin)
                cBrush = New SolidBrush(GetColor(oValue))
                cPen = New Pen(Darken(cBrush.Color))

                ' On hover the dot is drawn white with a 2-pixel outline. The plugin remembers the
                ' property name and value, and listeners get the value as text, with an empty
                ' string for Nothing.
                If ContainsPluginInfoObject(Me._CurrentMousePos, SmallRect) Then
                    'Mouse detected
                    If gr IsNot Nothing Then
                        cPen.Width = 2
                        gr.FillEllipse(Brushes.White, SmallRect)
                        gr.DrawEllipse(cPen, SmallRect)
                    End If


                    PaintProp.SelectedPublicProperty = sKey
                    PaintProp.SelectedPublicPropertyValue = oValue
                    ' Exceptions thrown by event handlers are swallowed so that the hover still
                    ' counts and drawing continues.
                    Try
                        If oValue Is Nothing Then
                            RaiseEvent SelectedPublicPropertyChanged(PaintProp.Plugin.Guid, PaintProp.Plugin.ClassName, sKey, String.Empty)
                        Else
                            RaiseEvent SelectedPublicPropertyChanged(PaintProp.Plugin.Guid, PaintProp.Plugin.ClassName, sKey, oValue.ToString)
                        End If
                    Catch ex As Exception

                    End Try

                    ' PaintPropertySelected fires only when the unfiltered index differs from the
                    ' last stored one, so resting on the same dot does not repeat it.
                    If Me._SelectedPublicPropertyIndexWithoutFilter <> i Then
                        RaiseEvent PaintPropertySelected(PaintProp)
                        Me._SelectedPublicPropertyIndexWithoutFilter = i
                    End If

                    blnContainsPoint = True
                Else

                    ' Dots whose property PublicPropertyIsSelectedByConnection reports for this
                    ' plugin's RecommendedGuid get a 2-pixel outline.
                    If PublicPropertyIsSelectedByConnection(PaintProp.RecommendedGuid, sKey) Then
                        cPen.Width = 2

                    Else
                        ' When some plugin is selected and it is not this one (or the stored index
                        ' is out of range), the outline alpha drops to 90 so the selected plugin
                        ' stands out.
                        If Me._SelectedPaintPluginIndex > -1 Then
                            If Me._SelectedPaintPluginIndex >= Me._LPaintPlugins.Count OrElse Me._LPaintPlugins(Me._SelectedPaintPluginIndex) IsNot PaintProp Then
                                cPen.Color = Color.FromArgb(90, cPen.Color.R, cPen.Color.G, cPen.Color.B)
                            End If
                        End If
                        cPen.Width = 1
                    End If


                    If gr IsNot Nothing Then
                        gr.FillEllipse(cBrush, SmallRect)
                        gr.DrawEllipse(cPen, SmallRect)
                    End If

                End If

                ' Values are drawn when _DrawValues is on and any of these holds: the cheap phase
                ' is off, AutoRefreshView is on, or the dot lies within 100 pixels of the scaled
                ' mouse on both axes. For example, a dot at (300,200) with the mouse at (350,260)
                ' is drawn, since 50 < 100 and 60 < 100.
                If Me._DrawValues AndAlso ((Me.TimerRefreshHQ.Enabled = False) OrElse _
                        (System.Math.Abs(SmallRect.Left - Me.CurrentMousePosScaled.X) < 100 And System.Math.Abs(SmallRect.Top - Me.CurrentMousePosScaled.Y) < 100) OrElse _
                        (Me.AutoRefreshView = True)) Then
                    If gr IsNot Nothing Then
                        Dim sValue As String = Nothing
                        ' Booleans are shown as "I" or "0" to fit beside the 3-pixel dot.
                        If TypeOf oValue Is Boolean Then
                            If CBool(oValue) Then
                                sValue = "I"
                            Else
                                sValue = "0"
                            End If
                        ElseIf MAINInterface.TB.String.IsNumeric(oValue) Then
                            ' A Single or Double with a fractional part is shown with one decimal
                            ' and dropped beyond 5 characters: 3.14159 gives "3.1", and 12345.6
                            ' gives nothing. Whole floats and other numeric values are dropped
                            ' beyond 4 characters, so 12345 shows nothing.
                            If TypeOf oValue Is Single Or TypeOf oValue Is Double Then
                                If MAINInterface.TB.Math.modMath.GetDecimals(System.Math.Abs(CSng(oValue))) > 0 Then
                                    sValue = String.Format("{0:0.0}", oValue)
                                    If sValue.Length > 5 Then sValue = Nothing
                                Else
                                    sValue = String.Format("{0:0}", oValue)
                                    If sValue.Length > 4 Then sValue = Nothing
                                End If
                            Else
                                sValue = oValue.ToString
                                If sValue.Length > 4 Then sValue = Nothing
                            End If
                        ElseIf TypeOf oValue Is clsImageInfo Then
                            ' For image values the thumbnail or placeholder appears only when
                            ' _ShowImages is on, but the ImageId text is set in every image case.
                            ' The image is held under Lock while it is read.
                            Dim ci = CType(oValue, clsImageInfo)
                            If Me._ShowImages Then
                                If ci.Image IsNot Nothing Then
                                    ci.Lock()
                                    Try

                                    ' For a 60×40 image this gives 40 / 60 * 40, about 27. The
                                    ' thumbnail is 40 wide and at least 1 high.
                                    Dim sngRatio As Single = System.Math.Max(1, 40 / ci.Image.Width * ci.Image.Height)

                                    ' An image only 1 pixel wide or high gets an orange block
                                    ' instead of a thumbnail. A missing image gets a red block.
                                    If ci.Image.Width > 1 And ci.Image.Height > 1 Then
                                        ' The Single height is converted to Integer for
                                        ' GetThumbnailImage, and the Using block disposes the
                                        ' thumbnail right after drawing.
                                        Using thumb As Image = ci.Image.GetThumbnailImage(40, sngRatio, Nothing, IntPtr.Zero)
                                            gr.DrawImage(thumb, SmallRect.Location)
                                        End Using
                                    Else
                                        gr.FillRectangle(Brushes.Orange, SmallRect.Left, SmallRect.Top, 30, 22)
                                    End If

                                    Finally
                                        ' Unlocking in Finally releases the image even if
                                        ' thumbnail creation or drawing throws.
                                        ci.Unlock()
                                    End Try
                                Else
                                    gr.FillRectangle(Brushes.Red, SmallRect.Left, SmallRect.Top, 40, 22)
                                End If
                            End If
                            ' The image's ID replaces any number as the text drawn at the dot's
                            ' corner.
                            sValue = ci.ImageId.ToString
                        End If
                        If sValue IsNot Nothing Then
                            gr.DrawString(sValue, Me._FntSmall, Brushes.Black, SmallRect.Location)
                        End If
                    End If
                End If


                ' Property names are drawn 2 pixels right of the dot and half the font size above
                ' it. A 10-pixel font lifts the name by 5 pixels.
                If Me._DrawPropertyNames Then
                    If gr IsNot Nothing Then
                        Dim sValueKey As String = sKey
                        Dim RectKeyPos As New Point(SmallRect.Left + 2, SmallRect.Top - _FntSmall.Size / 2)
                        Dim cSmallBrush As SolidBrush

                        ' When another plugin is selected, names use PropBrush1. The selected
                        ' plugin, or every plugin when nothing is selected, uses PropBrush2.
                        If Me._SelectedPaintPluginIndex > -1 Then
                            If Me._SelectedPaintPluginIndex >= Me._LPaintPlugins.Count OrElse Me._LPaintPlugins(Me._SelectedPaintPluginIndex) IsNot PaintProp Then
                                cSmallBrush = PropBrush1
                            Else
                                cSmallBrush = PropBrush2
                            End If
                        Else
                            cSmallBrush = PropBrush2
                        End If

                        If sValueKey IsNot Nothing Then gr.DrawString(sValueKey, Me._FntSmall, cSmallBrush, RectKeyPos)
                    End If
                End If

                ' OldPoint starts empty, so the first dot only starts the path and each later dot
                ' adds a line from the previous centre.
                If OldPoint.IsEmpty = False Then
                    GP.AddLine(OldPoint, p)
                End If
                OldPoint = p
                l += 1
            Next

            ' Two shown properties yield a single line with 2 points, so that path is disposed and
            ' the plugin keeps its previous Path. Three or more replace it; mouse down clones this
            ' Path as the drag shadow.
            GP.CloseFigure()
            If GP.PointCount > 2 Then
                PaintProp.Path = GP
            Else
                GP.Dispose()
            End If


            ' Brushes and pens from earlier iterations are disposed at the top of the loop, which
            ' leaves only the last pair to release here.
            If cBrush IsNot Nothing Then cBrush.Dispose()
            If cPen IsNot Nothing Then cPen.Dispose()
            Return blnContainsPoint
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws every connection from its from-property dot to its to-property dot, or to the scaled
    ''' mouse while the to end is still unset. The colour comes from the current value of the target
    ''' property, and the dashed line and arrow are drawn only when _DrawLines is on or the
    ''' connection is selected.
    ''' </summary>
    Private Sub ForPaint_DrawConnections(bm As Bitmap, gr As Graphics)
        Dim GuidFrom As String, GuidTo As String
        Dim IndexFrom As Integer, IndexTo As Integer
        Dim IndexFromOnlyFiltered As Integer, IndexToOnlyFiltered As Integer
        Dim PosOfIndexFrom As PointF, PosOfIndexTo As PointF
        Dim p1 As Pen
        Dim ConnectionIsValid As Boolean
        ' Both lists are created once and handed to FilterBasePropertyList for each connection
        ' that has a plugin on that end.
        Dim sFilterListFrom As New List(Of String)
        Dim sFilterListTo As New List(Of String)
        Dim ConnectionIsSelected As Boolean = False
        Dim ConnectionIsFound As Boolean = False


        Try
            ' Arrowheads have no outline and a 10×10 scale; their fill is set per connection
            ' below.
            _cArrow.Pen = Pens.Transparent
            Me._cArrow.Scale = New SizeF(10, 10)

            Dim i As Integer = 0
            While i <= Me._LConnections.Count - 1
                Dim ccn As PropertyConnection = Me._LConnections(i)

                ConnectionIsValid = True
                ConnectionIsSelected = False
                ConnectionIsFound = False

                If ccn.PaintPluginFrom Is Nothing Then
                    ConnectionIsValid = False
                End If

                If String.IsNullOrEmpty(ccn.PaintPluginFrom_SelectedPublicProperty) Then
                    ConnectionIsValid = False
                End If

                If ccn.PaintPluginFrom IsNot Nothing AndAlso ccn.PaintPluginFrom.Plugin IsNot Nothing Then
                    Me.FilterBasePropertyList(sFilterListFrom, ccn.PaintPluginFrom.Plugin.Guid)
                End If

                ' A from plugin with no shown properties has no dot to start a line from.
                If sFilterListFrom.Count < 1 Then
                    ConnectionIsValid = False
                End If

                If ConnectionIsValid Then
                    ' The filtered index places the dot the same way as the dot drawing. The
                    ' unfiltered index is compared with _SelectedPublicPropertyIndexWithoutFilter
                    ' for selection.
                    IndexFromOnlyFiltered = ccn.PaintPluginFrom.GetIndexFromKey(ccn.PaintPluginFrom_SelectedPublicProperty, sFilterListFrom)
                    IndexFrom = ccn.PaintPluginFrom.GetIndexFromKey(ccn.PaintPluginFrom_SelectedPublicProperty)
                    ConnectionIsValid = (IndexFromOnlyFiltered > -1)

                    If ConnectionIsValid Then
                        ' The offset is turned into canvas coordinates by adding the plugin's
                        ' position, matching where ForPaint_DrawPublicProperties put the dot.
                        PosOfIndexFrom = IndexToAnglePos(IndexFromOnlyFiltered, ccn.PaintPluginFrom)
                        PosOfIndexFrom = PointF.Add(PosOfIndexFrom, _
                                                        New Drawing.Size(ccn.PaintPluginFrom.Position.X, ccn.PaintPluginFrom.Position.Y))

                        ' There are three cases for the to end. A finished connection ends at the
                        ' to dot, a to property that is not shown ends at Point.Empty (the
                        ' origin), and an unfinished connection follows CurrentMousePosScaled.
                        If String.IsNullOrEmpty(ccn.PaintPluginTo_SelectedPublicProperty) = False AndAlso ccn.PaintPluginTo IsNot Nothing Then
                            If ccn.PaintPluginTo.Plugin IsNot Nothing Then
                                Me.FilterBasePropertyList(sFilterListTo, ccn.PaintPluginTo.Plugin.Guid)
                            End If
                            IndexToOnlyFiltered = ccn.PaintPluginTo.GetIndexFromKey(ccn.PaintPluginTo_SelectedPublicProperty, sFilterListTo)
                            IndexTo = ccn.PaintPluginTo.GetIndexFromKey(ccn.PaintPluginTo_SelectedPublicProperty)
                            If IndexToOnlyFiltered > -1 Then
                                PosOfIndexTo = IndexToAnglePos(IndexToOnlyFiltered, ccn.PaintPluginTo)
                                PosOfIndexTo = PointF.Add(PosOfIndexTo, _
                                                          New Drawing.Size(ccn.PaintPluginTo.Position.X, ccn.PaintPluginTo.Position.Y))
                            Else
                                PosOfIndexTo = Point.Empty
                            End If
                        Else
                            PosOfIndexTo = Me.CurrentMousePosScaled
                        End If
                        ' A connection is found when either end's Guid equals the selected
                        ' plugin's RecommendedGuid. It is selected when, on that end, the property
                        ' index also equals the selected unfiltered index.
                        If Me._SelectedPaintPluginIndex > -1 Then
                            If ccn.GuidFrom = Me._LPaintPlugins(Me._SelectedPaintPluginIndex).RecommendedGuid Then
                                If IndexFrom = Me._SelectedPublicPropertyIndexWithoutFilter Then ConnectionIsSelected = True
                                ConnectionIsFound = True
                            End If
                            If ccn.GuidTo = Me._LPaintPlugins(Me._SelectedPaintPluginIndex).RecommendedGuid Then
                                If IndexTo = Me._SelectedPublicPropertyIndexWithoutFilter Then ConnectionIsSelected = True
                                ConnectionIsFound = True
                            End If
                        End If

                        ' The pen takes the colour of the to-property value, or of the
                        ' from-property value when no to property is set. It falls back to red
                        ' when there is no to plugin or reflection throws.
                        Try
                            If ccn.PaintPluginTo Is Nothing Then
                                p1 = New Pen(Brushes.Red)
                            Else
                                If String.IsNullOrEmpty(ccn.PaintPluginTo_SelectedPublicProperty) = False Then
                                    Dim oValue As Object = ccn.PaintPluginTo.Plugin.GetType.GetProperty(ccn.PaintPluginTo_SelectedPublicProperty).GetValue(ccn.PaintPluginTo.Plugin)
                                    p1 = New Pen(GetColor(oValue))
                                Else
                                    Dim oValue As Object = ccn.PaintPluginFrom.Plugin.GetType.GetProperty(ccn.PaintPluginFrom_SelectedPublicProperty).GetValue(ccn.PaintPluginFrom.Plugin)
                                    p1 = New Pen(GetColor(oValue))
                                End If
                            End If

                        Catch ex As Exception
                            p1 = New Pen(Color.Red)
                        End Try

                        ' Selected connections pass alpha + 65 to TransCalc and others pass alpha
                        ' − 65, so a fully opaque pen passes 320 or 190. Connections not touching
                        ' the selected plugin lose 75 more and become 0.5 pixels wide.
                        If (Me._DrawLines Or ConnectionIsSelected) Then
                            p1.DashStyle = Drawing2D.DashStyle.Dash
                            If ConnectionIsSelected Then
                                p1.Color = Color.FromArgb(TransCalc(p1.Color.A + 65), p1.Color.R, p1.Color.G, p1.Color.B)
                                ' With several selected connections, the last one in list order is
                                ' the one remembered.
                                Me.LastSelectedConnectionIndex = i
                            Else
                                p1.Color = Color.FromArgb(TransCalc(p1.Color.A - 65), p1.Color.R, p1.Color.G, p1.Color.B)
                            End If
                            If Me._SelectedPaintPluginIndex > -1 And ConnectionIsFound = False Then
                                p1.Color = Color.FromArgb(TransCalc((p1.Color.A - 75)), p1.Color.R, p1.Color.G, p1.Color.B)
                                p1.Width = 0.5

                            End If
                            Me._cArrow.FillBrush = New SolidBrush(Color.FromArgb(TransCalc(90), p1.Color.R, p1.Color.G, p1.Color.B))

                            gr.DrawLine(p1, PosOfIndexFrom, PosOfIndexTo)

                            ' The arrowhead sits at the to end and is drawn unless the cheap phase
                            ' is on, the quality is not GoodQuality and _DrawLines is off.
                            If Me.TimerRefreshHQ.Enabled = False Or Me._Quality = QualityStyle.GoodQuality Or Me._DrawLines Then
                                Me._cArrow.Location = PosOfIndexTo
                                ' The angle from GetAngle is converted from radians to degrees, so
                                ' π/2 becomes 90.
                                Me._cArrow.Rotation = MAINInterface.TB.Math.modMath.GetAngle(PosOfIndexFrom, PosOfIndexTo) * 180 / System.Math.PI
                                Me._cArrow.Draw(gr, True)
                            End If
                        End If

                        If p1 IsNot Nothing Then p1.Dispose()
                    End If

                End If
                ' The Try encloses the whole loop, so one exception stops drawing for all
                ' remaining connections.
                i += 1
            End While
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' A diagnostic overlay shows the screen and canvas cursor positions and the moving,
    ''' selected-plugin and selected-property indexes. It is drawn only outside the cheap phase or
    ''' at GoodQuality.
    ''' </summary>
    Private Sub ForPaint_DrawMousePos(bm As Bitmap, gr As Graphics)
        If Me.TimerRefreshHQ.Enabled = False Or Me._Quality = QualityStyle.GoodQuality Then
            Dim s As String
            s = Cursor.Position.ToString & vbCrLf _
            & pic.PointToClient(Cursor.Position).ToString & vbCrLf _
            & "Me._ObjectMovingIndex: " & Me._ObjectMovingIndex & vbCrLf _
            & "Me._SelectedPropertyIndex: " & Me._SelectedPaintPluginIndex & vbCrLf _
            & "Me._SelectedPublicPropertyIndex: " & Me._SelectedPublicPropertyIndexWithoutFilter

            gr.DrawString(s, Me._Fnt, Brushes.CadetBlue, 5, 5)

        End If
    End Sub

    ''' <summary>
    ''' A left click does two separate things. It records a connection end from the selected
    ''' plugin's hovered property, and it may start dragging the plugin under the cursor.
    ''' </summary>
    Private Sub pic_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseDown
        Me._CurrentMousePos = pic.PointToClient(Windows.Forms.Cursor.Position)

        If e.Button = MouseButtons.Left Then
            ' The from end is filled first. Once it holds a property name, later clicks overwrite
            ' the to end. The property name comes from the last hover pass of
            ' ForPaint_DrawPublicProperties.
            If Me._SelectedPaintPluginIndex > -1 Then
                If String.IsNullOrEmpty(Me._CurrentConnection.PaintPluginFrom_SelectedPublicProperty) Then
                    Me._CurrentConnection.PaintPluginFrom = Me._LPaintPlugins(Me._SelectedPaintPluginIndex)
                    Me._CurrentConnection.PaintPluginFrom_SelectedPublicProperty = Me._CurrentConnection.PaintPluginFrom.SelectedPublicProperty
                Else
                    Me._CurrentConnection.PaintPluginTo = Me._LPaintPlugins(Me._SelectedPaintPluginIndex)
                    Me._CurrentConnection.PaintPluginTo_SelectedPublicProperty = Me._CurrentConnection.PaintPluginTo.SelectedPublicProperty
                End If
            End If

            ' A drag starts only when none is running, a plugin lies under the cursor, and the hit
            ' test (run with no graphics) finds the cursor off that plugin's property dots. Clicks
            ' on a dot are left to connection building.
            If Me._ObjectMovingPaintProp Is Nothing Then
                Me._OldMousePos = Me._CurrentMousePos
                Dim i As Integer = Me.GetPaintPluginIndexFromPos(e.Location)
                If i > -1 Then
                    If ForPaint_DrawPublicProperties(Nothing, Nothing, _LPaintPlugins(i)) = False Then
                        ' The shadow is a new clsPaintPlugin holding a cloned path, so moving it
                        ' never alters the real plugin's outline. It also gets a translucent black
                        ' fill and border. _ObjectMovingIndex tells mouse up which real plugin to
                        ' move.
                        Me._ObjectMovingPaintProp = New clsPaintPlugin(Nothing, Nothing)
                        Me._ObjectMovingPaintProp.Path = CType(Me._LPaintPlugins(i).Path.Clone, Drawing2D.GraphicsPath)
                        Me._ObjectMovingPaintProp.Position = Me._LPaintPlugins(i).Position
                        Me._ObjectMovingPaintProp.FillColor = New SolidBrush(Color.FromArgb(TransCalc(90), 0, 0, 0))
                        Me._ObjectMovingPaintProp.BorderColor = Color.FromArgb(TransCalc(160), 0, 0, 0)
                        Me._ObjectMovingPaintProp.Title = Me._LPaintPlugins(i).Title
                        Me._ObjectMovingPaintProp.PluginClassName = Me._LPaintPlugins(i).PluginClassName
                        Me._ObjectMovingIndex = i

                        ' Running the move handler at once starts TimerMouseMove without waiting
                        ' for the first real mouse movement.
                        pic_MouseMove(sender, e)
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub pic_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseMove
        If Me._ObjectMovingPaintProp IsNot Nothing Then
            ' While dragging, the cheap phase lasts longer, 3000 ms; TimerRefreshHQ_Tick sets the
            ' interval back to 1000.
            Me.TimerRefreshHQ.Interval = 3000
        End If

        Me._CurrentMousePos = pic.PointToClient(Windows.Forms.Cursor.Position)
        If Me._OldMousePos = Me._CurrentMousePos Then
        End If

        ' While the lock label is shown (Ctrl held at the last key down), moves are not passed on
        ' to TimerMouseMove.
        If Me.lblLocked.Visible = True Then Exit Sub
        Me.TimerMouseMove.Enabled = True
        Me._OldMouseButton = e.Button
    End Sub
    Private Sub pic_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseUp

        ' The last position is processed synchronously before the drop, so the shadow's final
        ' position is current.
        pic_MouseMove(sender, e)
        Me.TimerMouseMove_Tick(Nothing, Nothing)

        If Me.lblLocked.Visible = True Then Exit Sub
        ' Dropping moves the real plugin to the grid-snapped position of the shadow and starts a
        ' fresh, empty connection.
        If Me._ObjectMovingIndex > -1 Then
            If Me._ObjectMovingPaintProp IsNot Nothing Then
                Me._LPaintPlugins(Me._ObjectMovingIndex).Position = PosToGridPos(Me._ObjectMovingPaintProp.Position)
            End If
            Me._ObjectMovingIndex = -1

            Me._CurrentConnection = New PropertyConnection
        Else


            ' A right click during a started connection cancels it through ClearAction. A right
            ' click on empty canvas opens the context menu at the cursor and stores the position
            ' in _OldMousePos.
            If e.Button = System.Windows.Forms.MouseButtons.Right AndAlso String.IsNullOrEmpty(Me._CurrentConnection.PaintPluginFrom_SelectedPublicProperty) = False Then
                ClearAction()
            Else
                Dim l As Integer = Me.GetPaintPluginIndexFromPos(e.Location)
                If l = -1 And e.Button = System.Windows.Forms.MouseButtons.Right Then
                    Me.ContextMenuStrip1.Show(Cursor.Position)
                    Me._OldMousePos = Me._CurrentMousePos
                End If
            End If
        End If

        ' This runs after every mouse up, including after a drop or a cancelled connection.
        AddConnectionOnCurrentMousePosition()
        RefreshUserControl()
    End Sub
    Private Sub pic_Click(sender As Object, e As EventArgs) Handles pic.Click
        RefreshUserControlNow()
    End Sub
    ''' <summary>
    ''' The tick acts as a one-shot. It disables itself, sets the next interval (30 ms with
    ''' AutoRefreshView, otherwise 150) and re-enables only under AutoRefreshView.
    ''' </summary>
    Private Sub TimerRefreshUserControl_Tick(sender As Object, e As EventArgs) Handles TimerRefreshUserControl.Tick
        Me.TimerRefreshUserControl.Enabled = False
        If AutoRefreshView Then
            Me.TimerRefreshUserControl.Interval = 30
        Else
            Me.TimerRefreshUserControl.Interval = 150
        End If
        ' In Mixed quality each refresh starts the cheap phase again, and TimerRefreshHQ_Tick ends
        ' it. Other qualities leave it off.
        Me.TimerRefreshHQ.Enabled = False
        If Me.Quality = QualityStyle.Mixed Then
            Me.TimerRefreshHQ.Enabled = True
        End If

        RefreshUserControlNow()
        If AutoRefreshView Then
            Me.TimerRefreshUserControl.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' A second press within 250 ms of the previous one counts as a double click and resets the
    ''' zoom to 100 %.
    ''' </summary>
    Private Sub TrackBarZoom_MouseDown(sender As Object, e As MouseEventArgs) Handles TrackBarZoomMain.MouseDown

        If Now.Subtract(Me._ZoomDoubleClickDate).TotalMilliseconds < 250 Then
            Me.TrackBarZoomMain.Value = 100
            Me.RefreshUserControl()
        End If
        Me._ZoomDoubleClickDate = Now
    End Sub

    Private Sub TrackBarZoom_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackBarZoomMain.Scroll
        RefreshUserControl()
    End Sub

    Private Sub VScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar1.Scroll
        RefreshUserControl()
    End Sub

    Private Sub HScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HScrollBar1.Scroll
        RefreshUserControl()
    End Sub
    Private Sub TrackBarZoom_ValueChanged(sender As Object, e As EventArgs) Handles TrackBarZoomMain.ValueChanged
        RefreshUserControl()
        ' The label shows "ZOOM" and, on the next line, the percentage, for example "150%".
        Me.lblZoom.Text = "ZOOM" & vbCrLf & Me.TrackBarZoomMain.Value.ToString("0") & "%"
    End Sub

    Private Sub pic_Resize(sender As Object, e As EventArgs) Handles pic.Resize
        ' The zoom is recalculated against the current image; no Graphics is passed.
        ForPaint_CalcZoom(CType(Me.pic.Image, Bitmap), Nothing)
    End Sub

    Private Sub ClearAllConnectionsNewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearAllConnectionsNewToolStripMenuItem.Click
        ' "No" is the default button, so pressing Enter keeps the connections.
        Dim d As DialogResult = MessageBox.Show("Clear all connections?", "New connection list", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If d = Windows.Forms.DialogResult.No Then Exit Sub
        ClearAllConnections()
    End Sub
    ''' <summary>
    ''' Connections are removed from the front, one at a time. Each raises ConnectionChanged with
    ''' False while it is still in the list.
    ''' </summary>
    Private Sub ClearAllConnections()
        While Me._LConnections.Count > 0
            Dim l = Me._LConnections(0)
            RaiseEvent ConnectionChanged(l, False)
            Me._LConnections.RemoveAt(0)
            l = Nothing
        End While
    End Sub

    Private Sub pic_KeyDown(sender As Object, e As KeyEventArgs)
        ' The handler is attached to the parent form, so keys are ignored while the editor is
        ' hidden or the mouse is not over the canvas.
        If Me.Visible = False OrElse pic.Bounds.Contains(Me.PointToClient(Cursor.Position)) = False Then
            Exit Sub
        End If

        ' Escape cancels the current action, and Delete acts on the selected plugin. Both mark the
        ' key handled so the form does not process it further.
        Select Case e.KeyCode
            Case Keys.Escape
                ClearAction()
                e.Handled = True
            Case Keys.Delete
                DeleteConnection(Me._SelectedPaintPluginIndex)
                e.Handled = True
        End Select

        ' The lock label follows the Ctrl key on each key down that reaches this point.
        Me.lblLocked.Visible = e.Control
    End Sub

    ''' <summary>
    ''' When the hit test finds the cursor on a property dot of the plugin, the first matching
    ''' connection found from the end of the list is detached. Otherwise the whole plugin is removed
    ''' and its operating plugin stopped. Both paths finish by cleaning the connection list and
    ''' refreshing.
    ''' </summary>
    Private Sub DeleteConnection(PluginIndex As Integer)
        Dim GuidToDelete As String = String.Empty
        ' Index −1 or any index past the end is ignored.
        If PluginIndex = -1 Or PluginIndex > Me._LPaintPlugins.Count - 1 Then Exit Sub

        Dim s As String
        Dim blnRemoved As Boolean = False
        Dim log As New System.Text.StringBuilder
        log.AppendLine("Connections before: " & Me._LConnections.Count)
        Try
            ' If the Guid cannot be read, the plugin is stopped and removed, and nothing further
            ' is done with PluginIndex.
            Try
                ' If the Guid cannot be read, the plugin is stopped and disconnected when present,
                ' then removed, and the rest of the Try is skipped.
                GuidToDelete = Me._LPaintPlugins(PluginIndex).Plugin.Guid
            Catch ex As Exception
                If Me._LPaintPlugins(PluginIndex).Plugin IsNot Nothing Then
                    Me._LPaintPlugins(PluginIndex).Plugin.Run = False
                    Me._LPaintPlugins(PluginIndex).Plugin.Connect = False
                End If
                log.AppendLine("PluginIndex: " & PluginIndex & ", " & Me._LPaintPlugins(PluginIndex).ToString)
                Me._LPaintPlugins.RemoveAt(PluginIndex)
                blnRemoved = True
            End Try
            If blnRemoved Then Exit Try
            ' s holds the property selected before the hit test below refreshes
            ' SelectedPublicProperty.
            s = Me._LPaintPlugins(PluginIndex).SelectedPublicProperty
            ' The second condition needs a non-empty selection after the hit test; without it the
            ' whole plugin is deleted.
            If ForPaint_DrawPublicProperties(Nothing, Nothing, Me._LPaintPlugins(PluginIndex)) AndAlso String.IsNullOrEmpty(Me._LPaintPlugins(PluginIndex).SelectedPublicProperty) = False Then
                Dim blnFound As Boolean = False
                ' The loop runs from the end and exits after the first connection whose from or to
                ' end matches this Guid and property, so each Delete press detaches one
                ' connection.
                For i = Me._LConnections.Count - 1 To 0 Step -1
                    If Me._LConnections(i).GuidFrom = GuidToDelete Then
                        If Me._LConnections(i).PaintPluginFrom_SelectedPublicProperty = s Then
                            Dim test = Me._LConnections(i)
                            If test.PaintPluginTo IsNot Nothing And test.PaintPluginFrom IsNot Nothing Then
                                ' Both branches call SetPropertyValue with False on the from end's
                                ' property, and only when both ends have plugins.
                                SetPropertyValue(test.PaintPluginFrom.RecommendedGuid, test.PaintPluginFrom.PluginClassName, test.PaintPluginFrom_SelectedPublicProperty, False)
                            End If
                            log.AppendLine("Conn (1): " & i & ", " & test.ToString)
                            ' The connection is emptied rather than removed, so both property
                            ' names become empty and list indexes stay valid during the loop.
                            test.PaintPluginFrom_SelectedPublicProperty = ""
                            test.PaintPluginTo_SelectedPublicProperty = ""
                            blnFound = True
                        End If
                    End If
                    If Me._LConnections(i).GuidTo = GuidToDelete Then
                        If Me._LConnections(i).PaintPluginTo_SelectedPublicProperty = s Then
                            Dim test = Me._LConnections(i)
                            If test.PaintPluginTo IsNot Nothing And test.PaintPluginFrom IsNot Nothing Then
                                SetPropertyValue(test.PaintPluginFrom.RecommendedGuid, test.PaintPluginFrom.PluginClassName, test.PaintPluginFrom_SelectedPublicProperty, False)
                            End If
                            log.AppendLine("Conn (2): " & i & ", " & test.ToString)
                            test.PaintPluginFrom_SelectedPublicProperty = ""
                            test.PaintPluginTo_SelectedPublicProperty = ""
                            blnFound = True
                        End If
                    End If
                    If blnFound Then Exit For
                Next
            Else
                log.AppendLine("Deleting whole object: " & Me._LPaintPlugins(PluginIndex).ToString)
                Me._LPaintPlugins.RemoveAt(PluginIndex)
                ' The plugin itself stops too, so its connections no longer fire.
                cPiaPlugins.RemoveOperatingPlugin(GuidToDelete)
            End If
        Catch ex As Exception
            ' Failures are reported through OnError together with the plugin index, not thrown to
            ' the key handler.
            RaiseEvent OnError(Me, New Exception("Error in ucEditor:DeleteConnection: Pluginindex=" & PluginIndex & ", " & ex.Message))
        End Try

        log.AppendLine("Connections after: " & Me._LConnections.Count)
        ' Cleaning and refreshing also run after an error.
        CleanConnectionList()
        RefreshUserControl()

        log.AppendLine("Connections after cleaning: " & Me._LConnections.Count)


    End Sub

    ''' <summary>
    ''' The plugin manager is disposed together with the control.
    ''' </summary>
    Private Sub ucEditor_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If Me.cPiaPlugins IsNot Nothing Then
            Me.cPiaPlugins.Dispose()
        End If
    End Sub

    Private Sub ucEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' KeyPreview lets the form see keys before its focused child. The handler is attached to
        ' the parent even when the parent is not a Form.
        Dim ParentForm As Control = Me.Parent
        If TypeOf ParentForm Is Form Then
            CType(ParentForm, Form).KeyPreview = True
        End If

        ' Deletion and Escape work through this parent-level handler, which pic_KeyDown then
        ' filters by visibility and mouse position.
        AddHandler ParentForm.KeyDown, AddressOf pic_KeyDown

        Me.TimerStartFocus.Enabled = True
        Me.TimerPicFocus.Enabled = True

        RefreshRecentLoadedFiles()

    End Sub

    ''' <summary>
    ''' Rebuilds the Recent menu and the LRecent list from the semicolon-separated RecentFiles
    ''' setting, then writes the setting back. Any exception leaves the menu as far as it was built.
    ''' </summary>
    Private Sub RefreshRecentLoadedFiles()
        Try

            'Recent files
            Dim LRecentFiles As String = My.MySettings.Default.RecentFiles
            Dim NewLRecentFiles As String = ""
            Me.RecentToolStripMenuItem.DropDownItems.Clear()
            Me.LRecent.Clear()

            Dim c As Integer = 0
            ' c counts empty segments too, and entries stop once c exceeds 30, so at most 31
            ' segments are read.
            For Each line In LRecentFiles.Split(";"c)
                If c > 30 Then Exit For
                If String.IsNullOrEmpty(line) = False Then
                    Dim FI As New IO.FileInfo(line)
                    Me.LRecent.Add(FI)

                    ' Paths are shortened to two thirds of the screen width.
                    Dim sMenuItem As String = MAINInterface.TB.FileSystem.TrimPath(FI, Nothing, My.Computer.Screen.Bounds.Width / 3 * 2)
                    ' Files that no longer exist still appear, wrapped in parentheses.
                    If FI.Exists = False Then
                        sMenuItem = "(" & sMenuItem & ")"
                    End If
                    Dim ca As New ToolStripMenuItem(sMenuItem, Nothing, AddressOf LoadRecentToolStripMenuItem_Click)
                    ca.Tag = FI

                    sMenuItem = (c + 1).ToString("00") & ": " & sMenuItem

                    ' Each item is inserted at the top, so the last entry in the setting appears
                    ' first in the menu.
                    Me.RecentToolStripMenuItem.DropDownItems.Insert(0, ca)

                    NewLRecentFiles &= FI.FullName & ";"
                End If
                c += 1
            Next
            ' Only non-empty entries are written back, each followed by ";", so "a;;b;" is saved
            ' as "a;b;".
            My.MySettings.Default.RecentFiles = NewLRecentFiles
            My.MySettings.Default.Save()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each menu item's Tag carries its FileInfo, which is passed to LoadSettingFromFile with True.
    ''' </summary>
    Private Sub LoadRecentToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim ca As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim fi As IO.FileInfo = CType(ca.Tag, IO.FileInfo)
        LoadSettingFromFile(fi, True)
    End Sub


    Private Sub ucEditor_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        RefreshUserControl()
    End Sub


    ''' <summary>
    ''' Ends the cheap phase and resets the interval that dragging raised to 3000 ms.
    ''' </summary>
    Private Sub TimerRefreshHQ_Tick(sender As Object, e As EventArgs) Handles TimerRefreshHQ.Tick
        Me.TimerRefreshHQ.Enabled = False
        Me.TimerRefreshHQ.Interval = 1000

    End Sub

    ''' <summary>
    ''' Setting the value raises ValueChanged, which refreshes the view and the zoom label.
    ''' </summary>
    Private Sub lblZoom_DoubleClick(sender As Object, e As EventArgs) Handles lblZoom.DoubleClick
        Me.TrackBarZoomMain.Value = 100
    End Sub
End Class
