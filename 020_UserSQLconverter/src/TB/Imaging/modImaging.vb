' Provides GDI+ imaging helpers for WinForms code. It draws the formatted text of a RichTextBox
' into a bitmap with word wrap and builds rounded-rectangle paths. It masks, recolors, grays,
' blends, rotates and rescales bitmaps, captures windows through GDI handles, loads icons, cursors
' and bitmaps from files, and encodes JPEG or base64. The raw-pixel helpers share one layout,
' computed by BytesInPixelFormat and GetScanline: bytes in B, G, R (A) order, with each row padded
' to a multiple of four bytes, which ChangeColor also expects. Bitmaps built over caller memory
' depend on that memory, so ArrayToBitmapData pins its array for the bitmap's lifetime and
' ImageDataInfoStructure hands unmanaged memory to the caller.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace TB.Imaging
Public Module modImaging

    ''' <summary>
    ''' Converts a RichTextBox to a Bitmap
    ''' </summary>
    ''' <param name="RtbBase">The RichTextBox</param>
    ''' <param name="bm">Result Bitmap</param>
    Public Sub RtbToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap, RtbDummy As RichTextBox)
        ' Renders in two passes over a private copy of the RTF. The first pass measures every
        ' character in its own font. Whenever a line grows wider than the bitmap minus the
        ' padding, it inserts a line feed into RtbDummy at the nearest earlier space, backspace or
        ' carriage return. The wrapped RTF is then loaded back into the copy, and the second pass
        ' draws each character in its own font, color and paragraph alignment. A caller-supplied
        ' RtbDummy is left holding the wrapped text.
        Dim TextLast As String = String.Empty
        Dim charIndex As Integer = 0
        Dim pLast As PointF = Nothing
        Dim pAlign As PointF = Nothing
        Dim pMeasure As PointF
        Dim fLast As System.Drawing.Font = Nothing
        Dim halign As HorizontalAlignment
        Dim sfFormat As New StringFormat(StringFormat.GenericTypographic)
        ' One brush serves every character; only its color is changed per character.
        Dim BrGraphic As SolidBrush = New SolidBrush(Color.Empty)
        ' Left margin in pixels: each line starts at x = pad, and wrapping triggers once the
        ' measured width passes bm.Width - 1 - pad.
        Dim pad As Integer = 2
        Dim maxCharHeight As Single = 0
        Dim vLineIndex As Integer = 0
        Dim Lines As New List(Of String)
        Dim secondPass As Boolean = False
        Dim getNextLine As Boolean = False
        Dim sz As SizeF = Nothing
        Dim CW As Integer = 0
        Dim CH As Integer = 0
        Dim lastLineBreakIndex As Integer = 0
        ' Working copy, so removing carriage returns and loading the wrapped text never changes
        ' the caller's RtbBase.
        Dim Rtb As RichTextBox = New RichTextBox
        Dim NewLineString As String = vbLf
        Rtb.Rtf = RtbBase.Rtf
        ' Decides in the Finally block whether RtbDummy is disposed here or left to the caller.
        Dim OwnsDummy As Boolean = RtbDummy Is Nothing
        If RtbDummy Is Nothing Then
            RtbDummy = New RichTextBox
            RtbDummy.Size = RtbBase.Size
        End If

        Dim idx As Integer, idxSpace As Integer, idxBreak As Integer, idxCR As Integer
        Dim Chars As String
        Dim runX As Single
        Dim lineEndX As Single
        Dim t2 As Single
        Dim run As Integer
        Dim gph As Graphics
        ' Deletes every carriage return so that line breaks are single line feeds and character
        ' indexes match the counting done below. The For bound is fixed when the loop starts, so
        ' the idx < TextLength check stops reads past the shortened text, and idx -= 1 re-examines
        ' the position that the next character moved into.
        For idx = 0 To Rtb.TextLength - 1
            If idx < Rtb.TextLength AndAlso Rtb.Text.Substring(idx, 1) = vbCr Then
                Rtb.SelectionStart = idx
                Rtb.SelectionLength = 1
                Rtb.SelectedText = String.Empty
                idx -= 1
            End If
        Next
        sfFormat = StringFormat.GenericTypographic
        sfFormat.Trimming = StringTrimming.None
        ' MeasureTrailingSpaces gives a lone space its real width; without it a space string would
        ' add no advance. Assigning FormatFlags replaces the flags that GenericTypographic had
        ' set.
        sfFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
        ' The dummy starts with the carriage-return-free text, so its positions equal those in Rtb
        ' until line feeds are inserted; lastLineBreakIndex tracks that shift.
        RtbDummy.Rtf = Rtb.Rtf
        ' A bitmap created here at the base control's size reaches the caller through the ByRef
        ' parameter; an existing bitmap is drawn on as it is, without clearing.
        If bm Is Nothing Then bm = New Bitmap(RtbBase.Width, RtbBase.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
        gph = Graphics.FromImage(bm)
        Try
            gph.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            gph.SmoothingMode = SmoothingMode.HighQuality
            ' Runs exactly twice: measuring and wrapping with secondPass False, then drawing with
            ' secondPass True, after which Exit While leaves.
            While True
                Lines.Clear()
                ' Splits on line feed only, since carriage returns were removed; in the second
                ' pass the lines include the inserted wrap breaks.
                Lines.AddRange(Rtb.Text.Split(CChar(NewLineString)))
                runX = pad
                t2 = 2
                ' charIndex indexes Rtb's text and restarts at 0 for each pass.
                charIndex = 0
                For vLineIndex = 0 To Lines.Count - 1 Step 1
                    ' The appended space stands for the line feed that followed this line in the
                    ' text, so advancing charIndex once per character of TextLast lands on the
                    ' next line's first character. Example: for lines "ab" and "c", positions 0-1
                    ' hold "ab", the line feed is at 2 and "c" at 3; TextLast "ab " covers 0 to 2.
                    TextLast = Lines(vLineIndex) & " "
                    ' Keeps the line's start point so the drawing round below can rewind to it.
                    pLast = New PointF(runX, t2)
                    lineEndX = runX
                    ' The Do loop visits each line twice: with getNextLine True it measures (and
                    ' wraps in the first pass), then it rewinds and runs again with getNextLine
                    ' False, which draws only in the second pass.
                    getNextLine = True
                    Do
                        For run = 0 To TextLast.Length - 1 Step 1
                            ' Selecting a single character reads its own alignment, text, font and
                            ' color, so mixed formatting within a line is kept; the last
                            ' character's alignment decides how the whole line is aligned.
                            Rtb.SelectionStart = charIndex
                            Rtb.SelectionLength = 1
                            halign = Rtb.SelectionAlignment
                            Chars = Rtb.SelectedText
                            fLast = Rtb.SelectionFont
                            Dim fcolor As Color = Rtb.SelectionColor
                            BrGraphic.Color = fcolor
                            CH = 0
                            CW = 0
                            ' Measured before a space is altered below, so the advance always uses
                            ' the character's own width.
                            pMeasure = gph.MeasureString(Chars, fLast, bm.Size, sfFormat, CW, CH).ToPointF()
                            sz = New Drawing.SizeF(pMeasure.X, pMeasure.Y)
                            ' In the drawing pass a space is drawn with a backspace character
                            ' appended; the position still advances by the space's measured width.
                            If secondPass AndAlso Chars = " " Then Chars = Chars & vbBack
                            If Not getNextLine And secondPass Then
                                ' pAlign shifts the whole line horizontally for centered or right
                                ' alignment; runX was reset to the line start before this round.
                                gph.DrawString(Chars, fLast, BrGraphic, pAlign.X + runX, pAlign.Y + t2, sfFormat)
                            End If
                            runX += sz.Width
                            ' Only the first pass measures for wrapping, so the second pass draws
                            ' the already wrapped lines without inserting more breaks.
                            If getNextLine And Not secondPass Then
                                lineEndX += sz.Width
                                ' Example: a bitmap 200 wide with pad 2 starts a new line once the
                                ' running width exceeds 197.
                                If lineEndX > bm.Width - 1 - pad Then
                                    ' Each line feed already inserted moves later text one
                                    ' position right in the dummy, so adding lastLineBreakIndex
                                    ' maps charIndex in Rtb onto the matching dummy position.
                                    RtbDummy.SelectionStart = charIndex + lastLineBreakIndex
                                    idxSpace = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
                                    idxBreak = RtbDummy.Text.LastIndexOf(ControlChars.Back, RtbDummy.SelectionStart - 1)
                                    idxCR = RtbDummy.Text.LastIndexOf(ControlChars.Cr, RtbDummy.SelectionStart - 1)
                                    ' The largest of the three indexes is the separator nearest
                                    ' the overflowing character; all three are -1 when none occurs
                                    ' before it.
                                    idx = Math.Max(idxSpace, Math.Max(idxBreak, idxCR))
                                    If idx > -1 Then
                                        ' Inserting after the separator keeps it at the end of the
                                        ' earlier line. Without a separator the selection stays at
                                        ' the overflowing character, and the line feed splits the
                                        ' word there.
                                        RtbDummy.SelectionStart = idx + 1
                                    Else
                                        idx = 0
                                    End If
                                    RtbDummy.SelectedText = NewLineString
                                    lastLineBreakIndex += NewLineString.Length
                                    ' Measuring restarts for the new line; the width already
                                    ' counted for characters between the break and here is not
                                    ' carried over.
                                    lineEndX = pad + 1
                                End If
                            End If
                            maxCharHeight = Math.Max(maxCharHeight, sz.Height)
                            charIndex += 1
                        Next run
                        If getNextLine Then
                            charIndex -= TextLast.Length
                            Select Case halign
                                Case HorizontalAlignment.Left
                                    pAlign = New PointF(0, 0)
                                Case HorizontalAlignment.Center
                                    pAlign = New PointF((bm.Width - (runX - pLast.X)) / 2, 0)
                                Case HorizontalAlignment.Right
                                    pAlign = New PointF(bm.Width - (runX - pLast.X), 0)
                            End Select
                            getNextLine = False
                            t2 = pLast.Y
                            runX = pLast.X
                        Else
                            Exit Do
                        End If
                    Loop
                    charIndex += 1
                    charIndex -= 1
                    ' The vertical step to the next line is the height of the last character
                    ' measured on the line, which is the line feed position in Rtb.
                    maxCharHeight = sz.Height
                    runX = pad
                    t2 += maxCharHeight
                Next vLineIndex
                If secondPass Then
                    Exit While
                Else
                    ' Loads the wrapped text, so the drawing pass splits it into the wrapped
                    ' lines.
                    secondPass = True
                    Lines.Clear()
                    Rtb.Rtf = RtbDummy.Rtf
                End If
            End While
        Finally
            ' The working copy is always disposed, but RtbDummy only when it was created here, so
            ' a caller's dummy survives with the wrapped text.
            If gph IsNot Nothing Then gph.Dispose()
            BrGraphic.Dispose()
            Rtb.Dispose()
            If OwnsDummy Then RtbDummy.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same radius for all four corners.
    ''' </summary>
    Public Function RoundRect(ByVal r As System.Drawing.RectangleF, ByVal r1 As Single) As Drawing2D.GraphicsPath
        Return RoundRect(r, r1, r1, r1, r1)
    End Function

    ''' <summary>
    ''' r1 to r4 are the radii of the top-left, top-right, bottom-right and bottom-left corners.
    ''' Each corner is a cubic Bezier whose two inner control points sit on the rectangle's own
    ''' corner, and straight edges join the corners. The path begins at (x, y + r1), and its last
    ''' line ends there again. Example: r = (0, 0, 100, 50) with all radii 10 runs (0,10), curve,
    ''' (10,0) to (90,0), curve, (100,10) to (100,40) and on around. A radius of 0 makes that corner
    ''' square.
    ''' </summary>
    Public Function RoundRect(ByVal r As System.Drawing.RectangleF, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single, ByVal r4 As Single) As Drawing2D.GraphicsPath

        Dim x As Single = r.X, y As Single = r.Y, w As Single = r.Width, h As Single = r.Height
        Dim RetPath As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
        RetPath.AddBezier(x, y + r1, x, y, x + r1, y, x + r1, y)             ' left-top corner
        RetPath.AddLine(x + r1, y, x + w - r2, y)                            ' top line
        RetPath.AddBezier(x + w - r2, y, x + w, y, x + w, y + r2, x + w, y + r2)    ' right-top corner
        RetPath.AddLine(x + w, y + r2, x + w, y + h - r3)                     ' right line
        RetPath.AddBezier(x + w, y + h - r3, x + w, y + h, x + w - r3, y + h, x + w - r3, y + h) ' right-bottom corner
        RetPath.AddLine(x + w - r3, y + h, x + r4, y + h)                     ' bottom line
        RetPath.AddBezier(x + r4, y + h, x, y + h, x, y + h - r4, x, y + h - r4) 'left-bottom corner
        RetPath.AddLine(x, y + h - r4, x, y + r1)                             'left line
        Return RetPath
    End Function

    ''' <summary>
    ''' Maskiert ein Bild mit einer Maske
    ''' </summary>
    ''' <param name="bmSrc">Source Bild</param>
    ''' <param name="bmMask">Maske</param>
    ''' <returns>Maskiertes Bild</returns>
    Public Function MaskImage(ByVal bmSrc As Drawing.Bitmap, ByVal bmMask As Drawing.Bitmap) As Drawing.Bitmap
        ' Keeps the source where the mask is light and makes it transparent where the mask is
        ' dark, in four drawing steps using color keys and remap tables. Grey mask pixels from 0
        ' to 128 make the source transparent, while grey pixels above 128 let it through; colored
        ' mask pixels follow the key ranges of each step. Returns Nothing when either input is
        ' missing, and neither input bitmap is modified.
        If bmSrc Is Nothing Then Return Nothing
        If bmMask Is Nothing Then Return Nothing
        Dim RetBmpx As Bitmap = New Drawing.Bitmap(bmSrc.Width, bmSrc.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim RetBmpx2 As Bitmap = New Drawing.Bitmap(bmSrc.Width, bmSrc.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim RetBmpx3 As Bitmap = New Drawing.Bitmap(bmSrc.Width, bmSrc.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)

        Dim cm As ColorMap() = New ColorMap(0) {}
        ' Replaces the mask with a copy scaled to the source size so every later step lines up
        ' pixel for pixel; this copy is disposed at the end.
        bmMask = bmMask.GetThumbnailImage(bmSrc.Width, bmSrc.Height, Nothing, Nothing)

        Using gph As Graphics = Graphics.FromImage(RetBmpx2)
            ' Step 1: on black, mask pixels whose channels all lie between 0 and 128 are skipped
            ' by the color key, so those areas become pure black while the other mask pixels keep
            ' their colors.
            gph.Clear(Drawing.Color.Black)
            Dim ia2 As ImageAttributes = New ImageAttributes
            ia2.SetColorKey(System.Drawing.Color.Black, System.Drawing.Color.FromArgb(CInt(128), CInt(128), CInt(128)), Drawing.Imaging.ColorAdjustType.Bitmap)

            gph.DrawImage(bmMask, New Rectangle(0, 0, RetBmpx.Width, RetBmpx.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, ia2)
            ia2.Dispose()
        End Using

        Using gph As Graphics = Graphics.FromImage(RetBmpx3)
            ' Step 2: on white, pixels whose channels all lie between 1 and 255 are skipped, so
            ' only pixels with a zero channel, including the black areas of step 1, remain and
            ' everything else turns white.
            gph.Clear(Drawing.Color.White)
            Dim ia3 As ImageAttributes = New ImageAttributes
            ia3.SetColorKey(System.Drawing.Color.FromArgb(CInt(1), CInt(1), CInt(1)), System.Drawing.Color.White, Drawing.Imaging.ColorAdjustType.Bitmap)
            gph.DrawImage(RetBmpx2, New Rectangle(0, 0, RetBmpx.Width, RetBmpx.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, ia3)
            ia3.Dispose()
        End Using
        Using gph As Graphics = Graphics.FromImage(RetBmpx)
            Dim ia As ImageAttributes = New ImageAttributes
            ' Step 3 first remaps the source's own opaque black to (1, 1, 1), so that in step 4
            ' only mask areas are pure black when black becomes transparent.
            cm(0) = New ColorMap
            cm(0).OldColor = Drawing.Color.Black
            cm(0).NewColor = Drawing.Color.FromArgb(CInt(1), CInt(1), CInt(1))
            ia.SetRemapTable(cm)
            gph.DrawImage(bmSrc, New Rectangle(0, 0, RetBmpx.Width, RetBmpx.Height), 0, 0, bmSrc.Width, bmSrc.Height, GraphicsUnit.Pixel, ia)
            ia.Dispose()
            Dim ia1 As ImageAttributes = New ImageAttributes
            ' Mask pixels with every channel from 128 to 255, including the white of step 2, are
            ' skipped, so the source shows there and the black areas paint over it.
            ia1.SetColorKey(System.Drawing.Color.FromArgb(CInt(128), CInt(128), CInt(128)), System.Drawing.Color.White, Drawing.Imaging.ColorAdjustType.Bitmap)
            gph.DrawImage(RetBmpx3, New Rectangle(0, 0, RetBmpx.Width, RetBmpx.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, ia1)
            ia1.Dispose()
        End Using
        RetBmpx2.Dispose()
        ' The clone gives step 4 a separate source to draw from while RetBmpx is recreated empty.
        RetBmpx2 = RetBmpx.Clone
        RetBmpx.Dispose()
        RetBmpx = New Drawing.Bitmap(bmSrc.Width, bmSrc.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Using gph As Graphics = Graphics.FromImage(RetBmpx)
            Dim ia As ImageAttributes = New ImageAttributes
            ' Step 4 turns exact opaque black into Color.Empty, whose ARGB value is 0, so masked
            ' areas become fully transparent. Example: a mask grey of 100 turns black in step 1,
            ' stays black through steps 2 and 3, and ends transparent here; a grey of 200 turns
            ' white in step 2 and shows the source.
            cm(0) = New ColorMap
            cm(0).OldColor = Drawing.Color.Black
            cm(0).NewColor = Drawing.Color.Empty
            ia.SetRemapTable(cm)
            gph.DrawImage(RetBmpx2, New Rectangle(0, 0, RetBmpx.Width, RetBmpx.Height), 0, 0, RetBmpx.Width, RetBmpx.Height, GraphicsUnit.Pixel, ia)
            ia.Dispose()
        End Using
        RetBmpx2.Dispose()
        RetBmpx3.Dispose()
        bmMask.Dispose()
        Return RetBmpx
    End Function

    ''' <summary>
    ''' Passt eine Größe unter Beibehaltung des Seitenverhältnisses in einen Container ein
    ''' </summary>
    ''' <param name="SContainer">gesamte Größe</param>
    ''' <param name="SObject">Einzelgröße</param>
    Public Function SizeInRectWithRatio(ByVal SContainer As Size, ByVal SObject As Size, ByVal FitFull As Boolean) As Size
        ' Scales the object to the largest size with its own aspect ratio that fits the container,
        ' enlarging small objects too. When the container is relatively wider, its height is the
        ' limit: a 200 x 100 container with a 50 x 50 object gives 100 x 100. Otherwise its width
        ' is: a 400 x 100 object gives 200 x 50. Fractional results are rounded to whole pixels by
        ' the Size conversion.
        Dim cRatio As Single = SContainer.Width / SContainer.Height
        Dim oRatio As Single = SObject.Width / SObject.Height
        If cRatio > oRatio Then
            Return New Size(SContainer.Height * oRatio, SContainer.Height)
        Else
            Return New Size(SContainer.Width, SContainer.Width / oRatio)
        End If
    End Function


    ''' <summary>
    ''' Verändert Farben des BMP-shadow
    ''' </summary>
    ''' <param name="ImgArray1">Byte-Array</param>
    ''' <param name="ImgArray2">Byte-Array</param>
    ''' <param name="ImageSize">Bildgröße</param>
    ''' <param name="Value">Value</param>
    Public Function ChangeColor(ByRef ImgArray1 As Byte(), ByRef ImgArray2 As Byte(), ImageSize As Size, PixelFormat As Drawing.Imaging.PixelFormat, ByVal Value() As Integer) As Integer
        ' Applies one of eight pixel operations, chosen by Value(0), to a raw B, G, R (A) byte
        ' array whose rows are padded to four bytes. The result is written back into ImgArray1
        ' through the ByRef parameter, and ImgArray2 supplies the original pixels for the modes
        ' that compare or blend with them. Returns 0, or -1 to -4 for a missing array, a
        ' non-positive width or height, or a missing Value array.
        If ImgArray1 Is Nothing Then Return -1
        If ImageSize.Width <= 0 Then Return -2
        If ImageSize.Height <= 0 Then Return -3
        If Value Is Nothing Then Return -4
        Dim B As Byte = Nothing, G As Byte = Nothing, R As Byte = Nothing
        Dim oB As Integer = Nothing, oG As Integer = Nothing, oRed As Integer = Nothing
        Dim BufferArray() As Byte
        Dim newb As Integer = Nothing, newr As Integer = Nothing
        Dim oldb As Integer = Nothing
        Dim mR As Integer = Nothing, mG As Integer = Nothing, mB As Integer = Nothing
        Dim correct As Single
        Dim loopx As Integer = 1
        Dim passIndex As Single
        Dim imge As Byte = Nothing
        Dim oImge As Integer = Nothing
        Dim mImge As Integer
        Dim newImge As Integer
        Dim loopy As Integer = Nothing, loopx2 As Integer = Nothing, offset As Integer = Nothing
        Dim imgSize As Size = ImageSize
        Dim byts2 As Integer
        Dim bpp As Integer
        ' byts is the last valid index; the output buffer has the same length, so positions the
        ' pixel loop never writes stay zero.
        Dim byts As Integer = UBound(ImgArray1)
        ReDim BufferArray(byts)

        Select Case PixelFormat 'Source.
            ' Only 24bpp RGB and 32bpp ARGB are told apart; every other format is read as three
            ' bytes per pixel.
            Case Drawing.Imaging.PixelFormat.Format24bppRgb : bpp = 3
            Case Drawing.Imaging.PixelFormat.Format32bppArgb : bpp = 4
            Case Else : bpp = 3
        End Select

        ' Per-mode preparation. The modes read these entries of Value: mode 1 reads 1; mode 2
        ' reads 1 and 2; mode 3 reads 2, 3 and an optional 4; mode 4 reads 1 to 3; mode 5 reads 1;
        ' mode 6 reads 1 to 6; mode 7 reads 1 and 2; mode 8 reads 1 to 4.
        Select Case Value(0)

            Case 1 'HSB
                correct = Value(1) 'XYZ

            Case 2 'SAT: green
                ' Example: Value(2) = 50 makes the strength 0.5.
                correct = Value(2) / 100

            Case 3 'shadow
                ' The pass count is Value(2)/100 rounded to a whole number, with ties going to the
                ' even neighbour: 150 gives 2 passes and 250 also 2. A value below 50 gives no
                ' pass and leaves the array unchanged. Every other mode runs once.
                loopx = Value(2) / 100

            Case 4 'srcvalue

            Case 5 'srcleuchtkraft
                ' Mode 5 needs an ImgArray2 of the same length. Otherwise Value(0) is set to 0 in
                ' the caller's array, no case below runs, and every written pixel receives 0 in
                ' its color and alpha bytes.
                If ImgArray2 Is Nothing OrElse ImgArray1.Length <> ImgArray2.Length Then Value(0) = 0

            Case 6 'colortobw

            Case 7 '??
                ' A zero or negative strength in mode 7 is replaced by 100, that is, a factor of
                ' 1.
                If Value(2) <= 0 Then Value(2) = 100
                correct = Value(2) / 100
        End Select


        ' The row length is rounded up to a multiple of four bytes, the padding used by bitmap
        ' data. Example: width 3 at 3 bytes per pixel is 9 bytes, padded to 12.
        byts2 = (imgSize.Width * bpp + 3) And Not &H3

        ' Each pass reads ImgArray1 and writes BufferArray, so neighbour reads within a pass see
        ' unmodified input. The copy back at the end of a pass lets the next pass work on the
        ' previous result.
        For passIndex = 1 To loopx

            For loopy = 0 To imgSize.Height + 1
                For loopx2 = 0 To imgSize.Width + 1

                    offset = loopy * byts2 + loopx2 * bpp
                    ' Ends a row once the pixel would reach past the array's last byte, and the
                    ' check after the row then ends the whole pass.
                    If offset + bpp > byts + 1 Then Exit For

                    If bpp = 4 Then
                        imge = ImgArray1(offset + 3)
                    End If

                    B = ImgArray1(offset + 0)
                    G = ImgArray1(offset + 1)
                    R = ImgArray1(offset + 2)

                    'ORIGINAL WERTE
                    If ImgArray2 IsNot Nothing Then
                        If bpp = 4 Then
                            oImge = ImgArray2(offset + 3)
                        End If
                        oB = ImgArray2(offset + 0)
                        oG = ImgArray2(offset + 1)
                        oRed = ImgArray2(offset + 2)
                    End If

                    ' Results go through newb (blue byte), oldb (green byte), newr (red byte) and
                    ' newImge (alpha byte), in the order they are written to the buffer below.
                    Select Case Value(0)

                        Case 1 'HSB
                            newImge = imge
                            Select Case correct
                                ' In mode 1, Value(1) from 1 to 4 selects which input channel
                                ' lands in which output byte. Values 2 and 4 give the same
                                ' mapping, with blue and green exchanged, and 3 exchanges red and
                                ' green.
                                Case 1
                                    newb = R
                                    oldb = B
                                    newr = G
                                Case 2
                                    newb = G
                                    oldb = B
                                    newr = R
                                Case 3

                                    newb = B
                                    oldb = R
                                    newr = G
                                Case 4

                                    newb = G
                                    oldb = B
                                    newr = R
                            End Select

                        Case 2 'SAT: green

                            newImge = imge

                            ' Mode 2 samples the pixel Value(1) positions to the left and the one
                            ' Width x Value(1) pixels earlier. It takes the pixel itself when an
                            ' offset would fall at or before the array start, and mixes the two as
                            ' half the left value plus the earlier one.
                            If offset - bpp * Value(1) > 0 Then
                                newb = ImgArray1(offset - bpp * Value(1) + 0)
                                oldb = ImgArray1(offset - bpp * Value(1) + 1)
                                newr = ImgArray1(offset - bpp * Value(1) + 2)
                            Else
                                newb = ImgArray1(offset + 0)
                                oldb = ImgArray1(offset + 1)
                                newr = ImgArray1(offset + 2)
                            End If

                            If offset - bpp * (imgSize.Width * Value(1)) > 0 Then
                                newb = (0.5 * newb) + ImgArray1(offset - bpp * (imgSize.Width * Value(1)) + 0)
                                oldb = (0.5 * oldb) + ImgArray1(offset - bpp * (imgSize.Width * Value(1)) + 1)
                                newr = (0.5 * newr) + ImgArray1(offset - bpp * (imgSize.Width * Value(1)) + 2)
                            Else
                                newb = (0.5 * newb) + ImgArray1(offset + 0)
                                oldb = (0.5 * oldb) + ImgArray1(offset + 1)
                                newr = (0.5 * newr) + ImgArray1(offset + 2)
                            End If

                            ' Each channel is raised by 1.5 times the strength and lowered by the
                            ' strength times the neighbour mix. Example: strength 0.5, blue 100,
                            ' left 60, earlier 80: the mix is 30 + 80 = 110, the raised value 175,
                            ' and the result 175 - 55 = 120.
                            mB = B + (correct * (B * 1.5))
                            mG = G + (correct * (G * 1.5))
                            mR = R + (correct * (R * 1.5))

                            newb = mB - (correct * newb)
                            oldb = mG - (correct * oldb)
                            newr = mR - (correct * newr)

                        ' Mode 3 averages the pixel with its left, right, upper and lower
                        ' neighbours, five samples; with Value(4) set it uses only the right and
                        ' lower ones, three samples. Near the array's ends a missing neighbour is
                        ' replaced by the pixel itself. Example: blue 100 with neighbours 80, 120,
                        ' 90 and 110 gives 500 / 5 = 100.
                        Case 3 'shadow
                            newImge = imge
                            newb = B
                            oldb = G
                            newr = R

                            If Value.Length < 5 OrElse Value(4) = 0 Then

                                If offset - bpp * 1 > 0 Then
                                    If bpp = 4 Then
                                        newImge = newImge + ImgArray1(offset - bpp * 1 + 3)
                                    End If
                                    newb = newb + ImgArray1(offset - bpp * 1 + 0)
                                    oldb = oldb + ImgArray1(offset - bpp * 1 + 1)
                                    newr = newr + ImgArray1(offset - bpp * 1 + 2)
                                Else
                                    If bpp = 4 Then
                                        newImge = newImge + ImgArray1(offset + 3)
                                    End If
                                    newb = newb + ImgArray1(offset + 0)
                                    oldb = oldb + ImgArray1(offset + 1)
                                    newr = newr + ImgArray1(offset + 2)
                                End If
                            End If

                            If offset + bpp * 1 < byts - bpp Then
                                If bpp = 4 Then
                                    newImge = newImge + ImgArray1(offset + bpp * 1 + 3)
                                End If
                                newb = newb + ImgArray1(offset + bpp * 1 + 0)
                                oldb = oldb + ImgArray1(offset + bpp * 1 + 1)
                                newr = newr + ImgArray1(offset + bpp * 1 + 2)
                            Else
                                If bpp = 4 Then
                                    newImge = newImge + ImgArray1(offset + 3)
                                End If
                                newb = newb + ImgArray1(offset + 0)
                                oldb = oldb + ImgArray1(offset + 1)
                                newr = newr + ImgArray1(offset + 2)
                            End If

                            If Value.Length < 5 OrElse Value(4) = 0 Then
                                If offset - bpp * (imgSize.Width * 1) > 0 Then
                                    If bpp = 4 Then
                                        newImge = newImge + ImgArray1(offset - bpp * (imgSize.Width * 1) + 3)
                                    End If
                                    newb = newb + ImgArray1(offset - bpp * (imgSize.Width * 1) + 0)
                                    oldb = oldb + ImgArray1(offset - bpp * (imgSize.Width * 1) + 1)
                                    newr = newr + ImgArray1(offset - bpp * (imgSize.Width * 1) + 2)
                                Else
                                    If bpp = 4 Then
                                        newImge = newImge + ImgArray1(offset + 3)
                                    End If
                                    newb = newb + ImgArray1(offset + 0)
                                    oldb = oldb + ImgArray1(offset + 1)
                                    newr = newr + ImgArray1(offset + 2)
                                End If
                            End If

                            If offset + bpp * (imgSize.Width * 1) < byts - bpp Then
                                If bpp = 4 Then
                                    newImge = newImge + ImgArray1(offset + bpp * (imgSize.Width * 1) + 3)
                                End If
                                newb = newb + ImgArray1(offset + bpp * (imgSize.Width * 1) + 0)
                                oldb = oldb + ImgArray1(offset + bpp * (imgSize.Width * 1) + 1)
                                newr = newr + ImgArray1(offset + bpp * (imgSize.Width * 1) + 2)
                            Else
                                If bpp = 4 Then
                                    newImge = newImge + ImgArray1(offset + 3)
                                End If
                                newb = newb + ImgArray1(offset + 0)
                                oldb = oldb + ImgArray1(offset + 1)
                                newr = newr + ImgArray1(offset + 2)
                            End If

                            mImge = imge * (1 - correct)
                            mB = B * (1 - correct)
                            mG = G * (1 - correct)
                            mR = R * (1 - correct)


                            If Value.Length < 5 OrElse Value(4) = 0 Then
                                ' Dividing with / gives a fractional value that is rounded when it
                                ' is stored back as an Integer.
                                newImge /= 5
                                newb /= 5
                                oldb /= 5
                                newr /= 5
                            Else
                                newImge /= 3
                                newb /= 3
                                oldb /= 3
                                newr /= 3
                            End If

                            ' Value(3) = 1 keeps the pixel's own alpha instead of the averaged
                            ' one.
                            If Value(3) = 1 Then newImge = imge

                        ' Mode 4 turns the pixel grey: the mean of the channels selected by
                        ' Value(1) for red, Value(2) for green and Value(3) for blue goes to all
                        ' three. Example: red 30 and green 60 selected give 45; with nothing
                        ' selected the pixel becomes black.
                        Case 4 'srcvalue
                            newImge = imge

                            correct = 0
                            mB = 0

                            If Value(1) = 1 Then
                                mB += R
                                correct += 1
                            End If
                            If Value(2) = 1 Then
                                mB += G
                                correct += 1
                            End If
                            If Value(3) = 1 Then
                                mB += B
                                correct += 1
                            End If

                            If correct > 0 Then mB /= correct

                            newb = mB
                            oldb = mB
                            newr = mB
                        ' Mode 5 mixes the current pixel with the original in ImgArray2, giving
                        ' the current one Value(1) parts per thousand. Example: Value(1) = 250
                        ' gives a quarter of the current and three quarters of the original value.
                        Case 5 'ormalpha
                            newImge = imge
                            newb = CInt(B / 1000 * Value(1) + (oB / 1000 * (1000 - Value(1))))
                            oldb = CInt(G / 1000 * Value(1) + (oG / 1000 * (1000 - Value(1))))
                            newr = CInt(R / 1000 * Value(1) + (oRed / 1000 * (1000 - Value(1))))

                        ' Mode 6 applies a threshold: the mean of the selected channels, as in
                        ' mode 4, is compared with Value(4). Below it, each selected channel takes
                        ' the matching component of the ARGB color Value(5), otherwise of
                        ' Value(6). Alpha comes from Value(5) when the mean was below and at least
                        ' one channel is selected, else from Value(6). Example: threshold 128 and
                        ' a mean of 100 paint the pixel in Value(5).
                        Case 6 'bwtocolor
                            newImge = imge

                            correct = 0
                            mB = 0

                            If Value(1) = 1 Then
                                mB += R
                                correct += 1
                            End If
                            If Value(2) = 1 Then
                                mB += G
                                correct += 1
                            End If
                            If Value(3) = 1 Then
                                mB += B
                                correct += 1
                            End If

                            If correct > 0 Then mB /= correct

                            correct = 0

                            If Value(1) = 1 Then
                                If mB < Value(4) Then
                                    newr = Drawing.Color.FromArgb(Value(5)).R
                                    correct += 1
                                Else
                                    newr = Drawing.Color.FromArgb(Value(6)).R
                                End If
                            End If
                            If Value(2) = 1 Then
                                If mB < Value(4) Then
                                    oldb = Drawing.Color.FromArgb(Value(5)).G
                                    correct += 1
                                Else
                                    oldb = Drawing.Color.FromArgb(Value(6)).G
                                End If
                            End If
                            If Value(3) = 1 Then
                                If mB < Value(4) Then
                                    newb = Drawing.Color.FromArgb(Value(5)).B
                                    correct += 1
                                Else
                                    newb = Drawing.Color.FromArgb(Value(6)).B
                                End If
                            End If

                            If correct > 0 Then
                                newImge = Drawing.Color.FromArgb(Value(5)).A
                            Else
                                newImge = Drawing.Color.FromArgb(Value(6)).A
                            End If

                        ' Mode 7 always outputs opaque pixels. With Value(1) = 0 each channel is
                        ' the absolute difference to the original times the strength: 200 against
                        ' 50 at strength 1 gives 150. Otherwise the pixel is averaged with the
                        ' inverted original and spread around 127 by the strength: 200 with
                        ' original 50 averages to 202.5, stored as 202, and strength 2 gives 277,
                        ' clamped to 255.
                        Case 7 '?????
                            newImge = &HFF
                            If Value(1) = 0 Then
                                newb = Math.Abs(B - oB)
                                oldb = Math.Abs(G - oG)
                                newr = Math.Abs(R - oRed)

                                newb *= correct
                                oldb *= correct
                                newr *= correct
                            Else
                                newb = B * 0.5 + (255 - oB) * 0.5
                                oldb = G * 0.5 + (255 - oG) * 0.5
                                newr = R * 0.5 + (255 - oRed) * 0.5


                                newb = (newb - 127) * correct + 127

                                oldb = (oldb - 127) * correct + 127

                                newr = (newr - 127) * correct + 127
                            End If

                        ' Mode 8 adds the original pixel channel by channel, capped at 255;
                        ' Value(1) to Value(4) switch the addition on for alpha, blue, green and
                        ' red in that order.
                        Case 8 'addzieg
                            If Value(1) = 1 Then newImge = Math.Min(255, (imge + oImge)) Else newImge = imge
                            If Value(2) = 1 Then newb = Math.Min(255, (B + oB)) Else newb = B
                            If Value(3) = 1 Then oldb = Math.Min(255, (G + oG)) Else oldb = G
                            If Value(4) = 1 Then newr = Math.Min(255, (R + oRed)) Else newr = R
                    End Select
                    ' Clamps each color result to 0 to 255 before it becomes a byte.
                    BufferArray(offset + 0) = Convert.ToByte(Math.Max(Math.Min(newb, 255), 0))
                    BufferArray(offset + 1) = Convert.ToByte(Math.Max(Math.Min(oldb, 255), 0))
                    BufferArray(offset + 2) = Convert.ToByte(Math.Max(Math.Min(newr, 255), 0))
                    If bpp = 4 Then
                        BufferArray(offset + 3) = newImge
                    End If

                Next
                If offset > byts Then Exit For
            Next

            ' Copying out of the buffer keeps the buffer separate from the array handed back
            ' through ImgArray1.
            ImgArray1 = CType(BufferArray.Clone(), Byte())
        Next
        Return 0
    End Function


    ''' <summary>
    ''' Erzeugt aus irgend einem FarbBild ein Grauwert-BMP
    ''' </summary>
    ''' <param name="bmSrc">Quell-Bild</param>
    ''' <returns>GrauwertBild</returns>
    Public Function GrayScaleImage(ByVal bmSrc As Bitmap) As Bitmap
        ' Returns a grey copy and leaves the source unchanged. Formats other than 32bpp ARGB and
        ' 24bpp RGB are first redrawn into a 24bpp copy, so the byte walk below only meets three
        ' or four bytes per pixel.
        If bmSrc Is Nothing Then Return Nothing
        Dim bmDst As Bitmap = bmSrc.Clone()
        Dim btSrc As System.Drawing.Imaging.BitmapData
        Dim lGray As Integer
        Dim lRed As Integer, lGreen As Integer, lBlue As Integer
        Dim lBytesPerPixel As Integer
        Dim lOffset As Integer
        Dim lXpos As Integer, lYpos As Integer
        If bmDst.PixelFormat <> Drawing.Imaging.PixelFormat.Format32bppArgb And bmDst.PixelFormat <> Drawing.Imaging.PixelFormat.Format24bppRgb Then
            Dim bm2 As Bitmap = New Bitmap(bmDst.Width, bmDst.Height, Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using gr = Graphics.FromImage(bm2)
                gr.DrawImage(bmDst, New Point(0, 0))
            End Using
            bmDst = bm2
        End If
        btSrc = bmDst.LockBits(New Rectangle(0, 0, bmDst.Width, bmDst.Height), Drawing.Imaging.ImageLockMode.ReadWrite, bmDst.PixelFormat)
        lBytesPerPixel = 3
        If bmDst.PixelFormat = Drawing.Imaging.PixelFormat.Format32bppArgb Then lBytesPerPixel = 4
        For lYpos = 0 To bmDst.Height - 1
            For lXpos = 0 To bmDst.Width - 1
                ' Rows are addressed with the locked stride, so padding at the end of each row is
                ' skipped.
                lOffset = (lYpos * btSrc.Stride) + (lXpos * lBytesPerPixel)
                lBlue = System.Runtime.InteropServices.Marshal.ReadByte(btSrc.Scan0, lOffset + 0)
                lGreen = System.Runtime.InteropServices.Marshal.ReadByte(btSrc.Scan0, lOffset + 1)
                lRed = System.Runtime.InteropServices.Marshal.ReadByte(btSrc.Scan0, lOffset + 2)
                ' Takes the plain mean of the three channels, rounded when stored: (30, 60, 90)
                ' gives 60 and (10, 10, 11) gives 10. Alpha in 32bpp images is left untouched.
                lGray = (lRed + lGreen + lBlue) / 3
                System.Runtime.InteropServices.Marshal.WriteByte(btSrc.Scan0, lOffset + 0, CByte(lGray))
                System.Runtime.InteropServices.Marshal.WriteByte(btSrc.Scan0, lOffset + 1, CByte(lGray))
                System.Runtime.InteropServices.Marshal.WriteByte(btSrc.Scan0, lOffset + 2, CByte(lGray))
            Next
        Next
        bmDst.UnlockBits(btSrc)
        Return bmDst
    End Function

    ''' <summary>
    ''' Setzt den Alpha-Wert eines Bitmaps FÜR ALLE PIXEL
    ''' </summary>
    ''' <param name="bm32BppSrc">Ein 32bpp PARGB-BMP</param>
    ''' <param name="NewValue">Der neue Alpha-Wert</param>
    Public Sub SetAlphaValueToImage(ByRef bm32BppSrc As Bitmap, ByVal NewValue As Byte)

        ' Writes the alpha byte of every pixel in place and leaves the color bytes as stored. Any
        ' format other than 32bpp premultiplied ARGB, or a missing bitmap, leaves the image
        ' unchanged; the same bitmap object is modified and the ByRef reference is not replaced.
        Dim Bm As Bitmap = bm32BppSrc
        If Bm Is Nothing Then Exit Sub
        If Bm.PixelFormat <> Drawing.Imaging.PixelFormat.Format32bppPArgb Then Exit Sub

        Dim btDst As System.Drawing.Imaging.BitmapData = Bm.LockBits(New Rectangle(0, 0, Bm.Width, Bm.Height), Drawing.Imaging.ImageLockMode.ReadWrite, Bm.PixelFormat)
        Dim lOffset As Integer
        Dim lBytesPerPixel As Integer = 4
        For lYpos = 0 To Bm.Height - 1
            For lXpos = 0 To Bm.Width - 1
                lOffset = (lYpos * btDst.Stride) + (lXpos * lBytesPerPixel)
                System.Runtime.InteropServices.Marshal.WriteByte(btDst.Scan0, lOffset + 3, NewValue)
            Next
        Next
        Bm.UnlockBits(btDst)

    End Sub


#Region "ImageDataInfoStructure"

    ''' <summary>
    ''' Carries a copy of bitmap pixels in unmanaged memory along with the sizes needed to rebuild a
    ''' bitmap over it; Bitmap_To_ImageDataInfoStructure fills it and
    ''' ImageDataInfoStructure_To_Bitmap reads it.
    ''' </summary>
    Public Structure ImageDataInfoStructure
        ''' <summary>
        ''' The With of the Image
        ''' </summary>
        Public ImageWidth As Integer
        ''' <summary>
        ''' The Height of the Image
        ''' </summary>
        Public ImageHeight As Integer
        ''' <summary>
        ''' Set expliot Image Data Pointer
        ''' </summary>
        Public ImageMemoryIntPtr As System.IntPtr
        ''' <summary>
        ''' The Bitmap/Data "Stride": Scanline Byte/Pixelbounds
        ''' </summary>
        Public ImageStrideCurrent As Integer
        ''' <summary>
        ''' The length of the real BitmapData
        ''' </summary>
        Public ImageDataByteLenght As Integer
        ''' <summary>
        ''' Pixelformat of the Data
        ''' </summary>
        Public BitsPerPixelCurrent As Integer
        ''' <summary>
        ''' Previous Pixelformat Value
        ''' </summary>
        Public BitsPerPixelSource As Integer
        ''' <summary>
        ''' Palette length
        ''' </summary>
        Public PaletteLength As Integer
        ''' <summary>
        ''' Numer of Function
        ''' </summary>
        Public ErrorNumberOfFunction As Integer
        ''' <summary>
        ''' Reserved
        ''' </summary>
        Public Reserved As Integer
    End Structure

    ''' <summary>
    ''' Transform this <see cref="Bitmap">Bitmap</see> into a <see cref="ImageDataInfoStructure">ImageDataInfoStructure Type</see>
    ''' </summary>
    Public Function Bitmap_To_ImageDataInfoStructure(bm As Bitmap) As ImageDataInfoStructure
        ' ErrorNumberOfFunction marks progress: 1 at the start, 2 after the size check, 3 after
        ' the pixels are read, 4 after they are copied and 0 on success. After an exception a
        ' message box is shown and the structure is returned with the step reached; a missing
        ' bitmap ends at 1, because reading its pixel format below throws.
        Dim IDI As New ImageDataInfoStructure With {.ErrorNumberOfFunction = 1}
        Try
            If bm IsNot Nothing Then
                Dim si = bm.Size
                If si.IsEmpty = False Then
                    IDI.ErrorNumberOfFunction = 2
                    ' The pixel fields receive byte counts from BytesInPixelFormat, for example 3
                    ' after conversion to 24bpp.
                    IDI.BitsPerPixelSource = BytesInPixelFormat(bm.PixelFormat)
                    If bm.Palette IsNot Nothing AndAlso bm.Palette.Entries.Length > 0 Then
                        IDI.PaletteLength = bm.Palette.Entries.Length
                    End If
                    ' bm is a ByVal parameter, so the ByRef call replaces only this local
                    ' reference with a 24bpp copy; the caller's bitmap keeps its format.
                    BitmapToNewPixelFormat(bm, Drawing.Imaging.PixelFormat.Format24bppRgb)
                    IDI.BitsPerPixelCurrent = BytesInPixelFormat(bm.PixelFormat)
                End If
            End If
            Dim DataImg As Byte() = BitmapDataToArray(bm, bm.PixelFormat)
            IDI.ErrorNumberOfFunction = 3
            ' A copy in unmanaged memory, which the garbage collector neither moves nor frees. The
            ' caller frees it with Marshal.FreeHGlobal once no bitmap made from it is used.
            IDI.ImageMemoryIntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(DataImg.Length)
            Runtime.InteropServices.Marshal.Copy(DataImg, 0, IDI.ImageMemoryIntPtr, DataImg.Length)
            IDI.ErrorNumberOfFunction = 4
            If DataImg IsNot Nothing Then
                IDI.ImageDataByteLenght = DataImg.Length
                IDI.ImageWidth = bm.Width
                IDI.ImageHeight = bm.Height
                ' Gives the four-byte-aligned row length, for example width 10 at 3 bytes per
                ' pixel gives 30, rounded up to 32.
                IDI.ImageStrideCurrent = GetScanline(bm.Size, bm.PixelFormat)
            End If
            IDI.ErrorNumberOfFunction = 0
            Return IDI
        Catch ex As Exception
            MsgBox("Error in modImaging:Bitmap_To_ImageDataInfoStructure: " & ex.Message)
        End Try
        Return IDI
    End Function
    ''' <summary>
    ''' Converts a ImageDataInfoStructure into a Bitmap
    ''' </summary>
    ''' <param name="ImgInfo">Information to Imagedata</param>
    ''' <returns>Complete Bitmap</returns>
    Public Function ImageDataInfoStructure_To_Bitmap(ImgInfo As ImageDataInfoStructure) As Bitmap
        ' Builds the bitmap directly over ImageMemoryIntPtr without copying, so that memory must
        ' stay allocated while the bitmap is used. BitsPerPixelCurrent / 8 is rounded to an
        ' Integer for PixelFormatInBytes, and any result other than 1, 3 or 4 yields 24bpp RGB.
        ' Errors show a message box and return Nothing.
        Try

            Dim bm As Bitmap = Nothing
            If ImgInfo.ImageDataByteLenght < 1 Or ImgInfo.ImageWidth <= 0 Or ImgInfo.ImageHeight <= 0 Then Return Nothing
            bm = New Bitmap(ImgInfo.ImageWidth, ImgInfo.ImageHeight, ImgInfo.ImageStrideCurrent, PixelFormatInBytes(ImgInfo.BitsPerPixelCurrent / 8), (ImgInfo.ImageMemoryIntPtr))
            Return bm
        Catch ex As Exception
            MsgBox("Error in modImaging:ImageDataInfoStructure_To_Bitmap: " & ex.Message)
        End Try
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Blends a second bitmap over the first one with the given opacity
    ''' </summary>
    ''' <param name="bmSrc1">Background bitmap, receives the result</param>
    ''' <param name="bmSrc2">Foreground bitmap</param>
    ''' <param name="BlendPercent">Opacity of the foreground [0..100]</param>
    Public Function AlphaBlendPicture(ByVal bmSrc1 As Bitmap, ByVal bmSrc2 As Bitmap, ByVal BlendPercent As Single) As Bitmap
        'Alpha blending is a technique of combining images in such a way that the transparent portions of the
        'foreground image take on parts of the background image.
        If bmSrc1 Is Nothing Then Return Nothing
        ' A missing foreground returns the background unchanged. bmSrc1 is drawn on in place and
        ' returned, not copied.
        If bmSrc2 Is Nothing Then Return bmSrc1
        ' The matrix keeps red, green and blue and multiplies alpha by the opacity. Example:
        ' BlendPercent 40 draws a fully opaque foreground pixel with alpha 0.4 x 255 = 102.
        Dim opacty As Single = BlendPercent / 100
        Dim ptsArray()() As Single = {New Single() {1, 0, 0, 0, 0}, New Single() {0, 1, 0, 0, 0}, New Single() {0, 0, 1, 0, 0}, New Single() {0, 0, 0, opacty, 0}, New Single() {0, 0, 0, 0, 1}}
        Dim clrMatrix As ColorMatrix = New ColorMatrix(ptsArray)
        Dim imgAttr As Drawing.Imaging.ImageAttributes = New Drawing.Imaging.ImageAttributes
        Using grphicsNew As Graphics = Graphics.FromImage(bmSrc1)
            ' The foreground is drawn at its own pixel size from the top-left corner; parts beyond
            ' the background are clipped, and a smaller foreground covers only part of it.
            Dim rec As Rectangle = New Rectangle(0, 0, bmSrc2.Width, bmSrc2.Height)
            imgAttr.SetColorMatrix(clrMatrix)
            grphicsNew.DrawImage(bmSrc2, rec, 0, 0, bmSrc2.Width, bmSrc2.Height, GraphicsUnit.Pixel, imgAttr)
        End Using
        imgAttr.Dispose()
        Return bmSrc1
    End Function

    Public Function RotatePicture(bmSrc As Bitmap, Angle As Single, BackGroundBrush As System.Drawing.TextureBrush, Interpolationmode As InterpolationMode, AllowExpandImageSize As Boolean) As Bitmap
        ' Angle 0 returns the very same bitmap rather than a copy, so the caller must not dispose
        ' the input and the result separately. Positive angles turn clockwise on screen about the
        ' center of the target bitmap.
        If Angle = 0 Then Return bmSrc
        Dim MyMatrix As New System.Drawing.Drawing2D.Matrix
        Angle = MyTrimAngle(Angle)
        Dim rScr As Drawing.Rectangle = New Drawing.Rectangle(0, 0, bmSrc.Width, bmSrc.Height)
        Dim rDst As Drawing.Rectangle
        Dim bmDst As Bitmap

        If AllowExpandImageSize Then
            Dim inRad As Double = (Math.PI / 180)
            ' The target is the bounding box of the rotated source. Example: 100 x 50 at 90
            ' degrees gives 50 x 100; at 30 degrees it gives 50 x 0.5 + 100 x 0.866, about 112, by
            ' 50 x 0.866 + 100 x 0.5, about 93.
            Dim x As Single = Math.Abs((rScr.Height * Math.Sin(Angle * inRad))) + (Math.Abs(rScr.Width * Math.Cos(Angle * inRad)))
            Dim y As Single = Math.Abs((rScr.Height * Math.Cos(Angle * inRad))) + (Math.Abs(rScr.Width * Math.Sin(Angle * inRad)))
            bmDst = New Bitmap(Math.Abs(CInt(x)), Math.Abs(CInt(y)), bmSrc.PixelFormat)
        Else
            ' Without expansion, the corners of the rotated source that leave the original size
            ' are cut off.
            bmDst = New Bitmap(bmSrc.Width, bmSrc.Height, bmSrc.PixelFormat)
        End If

        Dim pntRotat As New System.Drawing.PointF(bmDst.Width / 2, bmDst.Height / 2)

        ' Centers the unrotated source in the target, so rotating about the target's center keeps
        ' it centered. Example: a 100 x 50 source in a 112 x 93 target is placed at (6, 22), since
        ' 21.5 rounds to even.
        rDst = New Drawing.Rectangle((bmDst.Width - rScr.Width) / 2, (bmDst.Height - rScr.Height) / 2, rScr.Width, rScr.Height)

        Using grphc As Graphics = Graphics.FromImage(bmDst)
            grphc.InterpolationMode = Interpolationmode
            If BackGroundBrush IsNot Nothing Then
                grphc.FillRectangle(BackGroundBrush, New Rectangle(0, 0, bmDst.Width, bmDst.Height))
            Else
                ' Without a brush, the area the rotated image leaves uncovered is filled with mid
                ' grey.
                grphc.Clear(Drawing.Color.FromArgb(128, 128, 128))
            End If
            MyMatrix.RotateAt(Angle, pntRotat)
            grphc.Transform = MyMatrix : grphc.DrawImage(bmSrc, rDst, rScr, GraphicsUnit.Pixel)
        End Using

        Return bmDst

    End Function
    Private Function MyTrimAngle(ByVal Angle As Single) As Single
        ' Brings the angle into the range 0 to 360: 725 becomes 5 and -30 becomes 330, while
        ' exactly 360 stays 360.
        While Angle > 360
            Angle = (Angle - 360)
        End While
        While Angle < 0
            Angle = (Angle + 360)
        End While
        Return Angle
    End Function


#Region "Screenshot: Take of the screen ScreenShot"

    ''' <summary>
    ''' Native GDI entry points used by CaptureScreen.
    ''' </summary>
    Private Class GDI32
        ''' <summary>
        ''' Raster operation that makes BitBlt copy the source pixels unchanged.
        ''' </summary>
        Public Shared SRCCOPY As Integer = &HCC0020
        <Runtime.InteropServices.DllImport("gdi32.dll")> _
        Public Shared Function BitBlt(hObject As IntPtr, nXDest As Integer, nYDest As Integer, nWidth As Integer, nHeight As Integer, hObjectSource As IntPtr, nXSrc As Integer, nYSrc As Integer, dwRop As Integer) As Boolean
        End Function
        <Runtime.InteropServices.DllImport("gdi32.dll")> _
        Public Shared Function CreateCompatibleBitmap(hDC As IntPtr, nWidth As Int32, nHeight As Int32) As IntPtr
        End Function
        <Runtime.InteropServices.DllImport("gdi32.dll")> _
        Public Shared Function CreateCompatibleDC(hDC As IntPtr) As IntPtr
        End Function
        <Runtime.InteropServices.DllImport("gdi32.dll")> _
        Public Shared Function DeleteDC(hDC As IntPtr) As Boolean
        End Function
        <Runtime.InteropServices.DllImport("gdi32.dll")> _
        Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
        End Function
        <Runtime.InteropServices.DllImport("gdi32.dll")> _
        Public Shared Function SelectObject(hDC As IntPtr, hObject As IntPtr) As IntPtr
        End Function
    End Class

    ''' <summary>
    ''' Native user32 entry points for window handles, device contexts, cursor loading and icon
    ''' cleanup.
    ''' </summary>
    Private Class User32
        ''' <summary>
        ''' Sequential layout with four Int32 fields, so GetWindowRect can fill it like the native
        ''' rectangle.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
        Public Structure RECT
            Public left As Int32
            Public top As Int32
            Public right As Int32
            Public bottom As Int32
        End Structure
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function GetDesktopWindow() As IntPtr
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function GetWindowDC(hWnd As IntPtr) As IntPtr
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As IntPtr
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As IntPtr
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function LoadCursorFromFile(ByVal fileName As String) As IntPtr
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
        End Function
    End Class

    ''' <summary> Returns image of the whole screen </summary>
    Public Function CaptureScreen() As Bitmap
        ' Captures the window returned by GetDesktopWindow.
        Return CaptureScreen(User32.GetDesktopWindow)
    End Function
    Public Sub CaptureScreen(handle As IntPtr, filename As String, format As Drawing.Imaging.ImageFormat)
        ' Saves in the given format and disposes the capture, so nothing is left for the caller to
        ' release.
        Dim img As Image = CaptureScreen(handle)
        img.Save(filename, format)
        img.Dispose()
    End Sub
    ''' <summary> Returns image of the window handle. </summary>
    Public Function CaptureScreen(handle As IntPtr) As Image
        ' The window's own device context includes its non-client area, and GetWindowRect supplies
        ' its size. Pixels are copied into a compatible bitmap selected into a memory DC; the old
        ' object is selected back before the DC is deleted, and the window DC is released.
        ' Image.FromHbitmap makes a GDI+ copy, which lets the GDI bitmap be deleted before
        ' returning.
        Dim hDesk, hSrce As IntPtr : hDesk = User32.GetWindowDC(handle)
        Dim width, height As Int32
        Dim winDCx As IntPtr
        Dim Pointer As IntPtr
        Dim img As Image
        Dim wndRect As User32.RECT = Nothing : User32.GetWindowRect(handle, wndRect)
        width = wndRect.right - wndRect.left : height = wndRect.bottom - wndRect.top
        hSrce = GDI32.CreateCompatibleDC(hDesk) : winDCx = GDI32.CreateCompatibleBitmap(hDesk, width, height)
        Pointer = GDI32.SelectObject(hSrce, winDCx)
        GDI32.BitBlt(hSrce, 0, 0, width, height, hDesk, 0, 0, GDI32.SRCCOPY)
        GDI32.SelectObject(hSrce, Pointer) : GDI32.DeleteDC(hSrce) : User32.ReleaseDC(handle, hDesk)
        img = Image.FromHbitmap(winDCx) : GDI32.DeleteObject(winDCx) : Return img
    End Function


#End Region


#Region "Icon / Image / Cursor: Load from File"

    ''' <summary>
    ''' GetHicon creates a native icon that must be destroyed explicitly, and Icon.FromHandle does
    ''' not take ownership of it. The clone therefore gets its own handle before DestroyIcon
    ''' releases the original in Finally. Any failure, including a missing bitmap, returns Nothing.
    ''' </summary>
    Public Function IconFromBitmap(bm As Bitmap) As Icon
        Try
            Dim hIcon As IntPtr = bm.GetHicon
            Try
                Using ico As Icon = Icon.FromHandle(hIcon)
                    Return CType(ico.Clone(), Icon)
                End Using
            Finally
                User32.DestroyIcon(hIcon)
            End Try
        Catch ex As Exception : Return Nothing : End Try
    End Function
    ''' <summary>
    ''' The cast happens outside the called method's error handling, so an Image that is not a
    ''' Bitmap throws here instead of returning Nothing.
    ''' </summary>
    Public Function IconFromBitmap(img As Image) As Icon
        Return IconFromBitmap(CType(img, Bitmap))
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing file. The Cursor object is created from the file first, then
    ''' the handle loaded by LoadCursorFromFile is written into its non-public "handle" field
    ''' through reflection, so the object uses that native handle.
    ''' </summary>
    Public Function LoadCursor(FileName As String) As Cursor
        If Not IO.File.Exists(FileName) Then Return Nothing
        Dim cur As New Cursor(FileName)
        Dim hcur As IntPtr = User32.LoadCursorFromFile(FileName)
        cur.GetType().InvokeMember("handle", Reflection.BindingFlags.SetField Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, cur, New Object() {hcur})
        Return cur
    End Function

    ''' <summary>Extract the closest bitmap of a file</summary>
    ''' <param name="fi">Fileinfo-object of the file</param>
    ''' <remarks>Extracted bitmap depends on the file extension. The file must exist.
    ''' File extension .ico returns a valid icon and smaller images will be scaled.
    ''' Result is a 16*16 image by default</remarks>
    Public Function ImageFromAssociatedFile(fi As FileInfo) As Bitmap
        ' Uses the default size of 16 x 16.
        Return ImageFromAssociatedFile(fi, New Size(16, 16))
    End Function
    ''' <summary>Extract the closest bitmap of a file</summary>
    ''' <param name="fi">Fileinfo-object of the file</param>
    ''' <param name="ImageSize">Desired size of the result bitmap</param>
    ''' <remarks>Extracted bitmap depends on the file extension. The file must exist.
    ''' File extension .ico returns a valid icon and smaller images will be scaled</remarks>
    Public Function ImageFromAssociatedFile(fi As FileInfo, ImageSize As Size) As Bitmap
        ' The blank bitmap of the requested size is returned when extraction fails, for example
        ' for a missing file.
        Dim bm As New Bitmap(ImageSize.Width, ImageSize.Height)
        Try
            'using the gdi/gdi+ method to get a bitmap out of the associated icon
            bm = CType(Icon.ExtractAssociatedIcon(fi.FullName).ToBitmap().GetThumbnailImage(ImageSize.Width, ImageSize.Height, Nothing, System.IntPtr.Zero), Bitmap)
        Catch ex As Exception
        End Try
        Return bm
    End Function

    ''' <summary>
    ''' Loads a Bitmap from a Filename WITHOUT OBJECT LOCK
    ''' </summary>
    Public Function LoadBitmapWithoutLock(FileName As String, WithDrawingMethode As Boolean) As Bitmap
        ' Returns Nothing for a missing file or any load error. With WithDrawingMethode the pixels
        ' are redrawn into a new bitmap; otherwise the file is read into memory and decoded from
        ' there. Either way the returned bitmap no longer refers to the file.
        If Not IO.File.Exists(FileName) Then Return Nothing
        Dim BitmapHotel As Bitmap = Nothing
        Dim bm As Bitmap = Nothing
        Dim FileStreaming As FileStream = Nothing
        Try
            Try
                ' A GDI+ bitmap built from a stream needs that stream for as long as it lives.
                ' The redrawn copy made below, and the bitmap over the file's bytes in memory,
                ' stay independent of the file once the stream is closed.
                FileStreaming = New FileStream(FileName, FileMode.Open, System.IO.FileAccess.Read)
                BitmapHotel = New Bitmap(FileStreaming)
                If WithDrawingMethode Then
                    Dim PixelFormatX As Drawing.Imaging.PixelFormat = Drawing.Imaging.PixelFormat.Format32bppArgb
                    ' Indexed formats are redrawn as 32bpp ARGB because GDI+ cannot create a
                    ' Graphics on an indexed bitmap; other formats are kept.
                    If (BitmapHotel.PixelFormat And Drawing.Imaging.PixelFormat.Indexed) = 0 Then PixelFormatX = BitmapHotel.PixelFormat
                    bm = New Bitmap(BitmapHotel.Width, BitmapHotel.Height, PixelFormatX)
                    Using gph As Graphics = Graphics.FromImage(bm)
                        ' With equal resolution an unscaled draw copies pixel for pixel; otherwise
                        ' explicit pixel rectangles stop differing DPI values from resizing the
                        ' image.
                        If BitmapHotel.HorizontalResolution = bm.HorizontalResolution And BitmapHotel.VerticalResolution = bm.VerticalResolution Then
                            gph.DrawImageUnscaled(BitmapHotel, 0, 0)
                        Else
                            gph.DrawImage(BitmapHotel, New Rectangle(0, 0, bm.Width, bm.Height), 0, 0, BitmapHotel.Width, BitmapHotel.Height, GraphicsUnit.Pixel)
                        End If
                    End Using
                    ' The stream-backed bitmap is released before the stream closes in Finally.
                    BitmapHotel.Dispose()
                Else
                    BitmapHotel.Dispose()
                    bm = ArrayToBitmap(IO.File.ReadAllBytes(FileName))
                End If
            Catch ex As Exception
            End Try
        Finally
            ' The stream is closed on every path, including after a load error.
            If FileStreaming IsNot Nothing Then FileStreaming.Close()
        End Try
        Return bm
    End Function

    ''' <summary>
    ''' Fills a bitmap with a vertical gradient from Col1 at the top to Col2 at the bottom, both
    ''' given as ARGB integers. -1 selects the default color, and since -1 is also the ARGB value of
    ''' opaque white, passing white as Col2 yields grey.
    ''' </summary>
    Public Function FarbVerlauf(ByVal ObjSize As Size, Optional Col1 As Integer = -1, Optional Col2 As Integer = -1) As Bitmap
        If Col1 = -1 Then Col1 = Color.White.ToArgb
        If Col2 = -1 Then Col2 = Color.Gray.ToArgb
        Dim ObjBm As New Bitmap(ObjSize.Width, ObjSize.Height)
        Dim GrObj As Graphics = Graphics.FromImage(ObjBm)
        Dim Rex As New Rectangle(0, 0, ObjSize.Width, ObjSize.Height)
        Dim Cop As New System.Drawing.Drawing2D.LinearGradientBrush(Rex, Color.FromArgb(Col1), Color.FromArgb(Col2), Drawing2D.LinearGradientMode.Vertical)
        GrObj.FillRectangle(Cop, Rex)
        Cop.Dispose() : GrObj.Dispose()
        Return ObjBm
    End Function

#End Region


#Region "Save images jpg with Quality"

    ''' <summary>
    ''' Converts an Image-object to a Memorystream of a jpeg
    ''' </summary>
    ''' <param name="Img">Image to convert</param>
    ''' <param name="QualityPercent">the encodingquality [0..100]</param>
    ''' <returns><see cref="MemoryStream">MemoryStream</see></returns>
    Public Function SaveJpg(Img As Image, QualityPercent As Long) As MemoryStream
        ' Qualities outside 0 to 100 become 100. The returned stream's position is left where
        ' writing ended, so a reader must rewind it first.
        If QualityPercent < 0 Or QualityPercent > 100 Then QualityPercent = 100
        Dim qualityParams As New Drawing.Imaging.EncoderParameter(Drawing.Imaging.Encoder.Quality, QualityPercent)
        Dim coderINFOS As Drawing.Imaging.ImageCodecInfo = GetEncoderInfo("image/jpeg")
        Dim encoderPARAMS As New Drawing.Imaging.EncoderParameters(1)
        encoderPARAMS.Param(0) = qualityParams
        Dim S As New MemoryStream
        Img.Save(S, coderINFOS, encoderPARAMS)
        Return S
    End Function
    ''' <summary>
    ''' Saves Image to jpg-file
    ''' </summary>
    ''' <param name="FileName">Destination file</param>
    ''' <param name="QualityPercent">the encodingquality [0..100]</param>
    Public Sub SaveJpg(ByVal FileName As String, Img As Image, QualityPercent As Long)
        If QualityPercent < 0 Or QualityPercent > 100 Then QualityPercent = 100
        Dim qualityParams As New Drawing.Imaging.EncoderParameter(Drawing.Imaging.Encoder.Quality, QualityPercent)
        Dim coderINFOS As Drawing.Imaging.ImageCodecInfo = GetEncoderInfo("image/jpeg")
        Dim encoderPARAMS As New Drawing.Imaging.EncoderParameters(1)
        encoderPARAMS.Param(0) = qualityParams
        Img.Save(FileName, coderINFOS, encoderPARAMS)
    End Sub
    ''' <summary> Gets ImageCodecInfo for a known MimeType </summary>
    Private Function GetEncoderInfo(ByVal MimeType As String) As Drawing.Imaging.ImageCodecInfo
        ' Returns the first encoder whose MIME type matches exactly, or Nothing.
        Dim ImageCodecInfos As Drawing.Imaging.ImageCodecInfo() = Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        'Find the correct image codec 
        For i As Integer = 0 To UBound(ImageCodecInfos)
            If ImageCodecInfos(i).MimeType = MimeType Then Return ImageCodecInfos(i)
        Next
        Return Nothing
    End Function

#End Region

    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single) As Bitmap
        ' Uses the fast nearest-neighbour mode.
        Return CreateReScaledImage(SrcBm, Percent, False)
    End Function
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single, ByVal QualityMode As Boolean) As Bitmap
        If SrcBm Is Nothing Then Return Nothing

        Dim w As Integer, h As Integer
        ' Example: 640 x 480 at 50 percent gives 320 x 240; at 33.3 percent it gives 213 x 160.
        w = CInt((SrcBm.Width / 100) * Percent)
        h = CInt((SrcBm.Height / 100) * Percent)

        Return CreateReScaledImage(SrcBm, New Size(w, h), QualityMode)
    End Function
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size) As Bitmap
        ' Uses the fast nearest-neighbour mode.
        Return CreateReScaledImage(SrcBm, NewSize, False)
    End Function
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size, ByVal QualityMode As Boolean) As Bitmap
        If SrcBm Is Nothing Then Return Nothing
        Dim bm As Bitmap

        ' An equal size returns a clone, a separate bitmap that the caller owns.
        If SrcBm.Size = NewSize Then
            bm = CType(SrcBm.Clone, Bitmap)
            Return bm
        End If
        ' The result keeps the source's pixel format.
        bm = New Bitmap(NewSize.Width, NewSize.Height, SrcBm.PixelFormat)

        Using g As Graphics = Graphics.FromImage(bm)
            Dim srcRect As New Rectangle(0, 0, SrcBm.Width, SrcBm.Height)
            Dim dstRect As New Rectangle(0, 0, NewSize.Width, NewSize.Height)
            ' Zero target sizes are raised to 1 for the drawing rectangle, and a source only one
            ' row high is drawn twice as tall. Example: a 100 x 1 source scaled to 50 x 1 draws
            ' into 50 x 2.
            If dstRect.Width < 1 Then dstRect.Width = 1
            If dstRect.Height < 1 Then dstRect.Height = 1
            If srcRect.Height <= 1 Then dstRect.Height *= 2
            ' Quality mode uses bicubic with anti-aliasing; otherwise nearest neighbour copies
            ' pixels without blending.
            If QualityMode Then
                g.InterpolationMode = Drawing2D.InterpolationMode.Bicubic
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Else
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                g.SmoothingMode = Drawing2D.SmoothingMode.None
            End If
            g.DrawImage(SrcBm, dstRect, srcRect, GraphicsUnit.Pixel)
        End Using
        Return bm
    End Function

#Region "Image to Byte-Array"

    ''' <summary>
    ''' Converts Bitmap to Bytes-Array
    ''' </summary>
    Public Function BitmapDataToArray(bmSrc As Bitmap) As Byte()
        ' Keeps the bitmap's own format.
        Return BitmapDataToArray(bmSrc, bmSrc.PixelFormat)
    End Function

    ''' <summary>
    ''' Converiert Bmp-Daten zu einem Byte-Array
    ''' </summary>
    ''' <param name="bmSrc">Bmp-Image-Data</param>
    ''' <param name="NeededDestinationPixelFormat">The new Pixelformat</param>
    Public Function BitmapDataToArray(bmSrc As Bitmap, NeededDestinationPixelFormat As Drawing.Imaging.PixelFormat) As Byte()
        ' The stride result is discarded here.
        Dim DstStride As Integer
        Return BitmapDataToArray(bmSrc, NeededDestinationPixelFormat, DstStride)
    End Function

    ''' <summary>
    ''' Converiert Bmp-Daten zu einem Byte-Array in <paramref name="DstStride">DstStride-Bounds</paramref>
    ''' </summary>
    ''' <param name="bmSrc">Bmp-Image-Data</param>
    ''' <param name="NeededDestinationPixelFormat">The new Pixelformat</param>
    ''' <param name="DstStride">Scanline Pixel width stride (This bounds should be used while creating a new bitmap)</param>
    Public Function BitmapDataToArray(bmSrc As Bitmap, NeededDestinationPixelFormat As Drawing.Imaging.PixelFormat, ByRef DstStride As Integer) As Byte()

        ' Returns the pixels top row first in NeededDestinationPixelFormat, each row Stride bytes
        ' long including padding, and DstStride receives that row length. A bitmap in another
        ' format is first redrawn into a temporary bitmap of the requested format, which is
        ' disposed before returning. Returns Nothing for a missing bitmap or an empty image.
        Dim bytesArray As Byte() = Nothing
        Dim DstBitmap As Bitmap = Nothing

        If bmSrc Is Nothing Then Return bytesArray

        'We don't use a using statement to delay the dispose and the unlock of the image
        Dim bmData As System.Drawing.Imaging.BitmapData
        Dim Stride As Integer, PixelByteSize As Integer, bytes As Integer
        Dim SizeIm As Size = bmSrc.Size

        PixelByteSize = BytesInPixelFormat(NeededDestinationPixelFormat)

        If NeededDestinationPixelFormat <> bmSrc.PixelFormat Then
            DstBitmap = New Bitmap(SizeIm.Width, SizeIm.Height, NeededDestinationPixelFormat)
            Using gfx = Graphics.FromImage(DstBitmap)
                gfx.DrawImage(bmSrc, 0, 0)
            End Using
            bmSrc = DstBitmap
        End If

        With bmSrc
            bmData = .LockBits(New Rectangle(0, 0, SizeIm.Width, SizeIm.Height), Drawing.Imaging.ImageLockMode.ReadOnly, NeededDestinationPixelFormat)
            Stride = bmData.Stride
            'treating vertically flipped images
            'http://www.eggheadcafe.com/software/aspnet/35013384/question-draw-vertically-flip.aspx
            'treating vertically flipped images: end
            If Stride >= 0 Then
                ' A top-down layout is one contiguous block of Height x Stride bytes.
                bytes = SizeIm.Height * Stride
                If bytes > 0 Then
                    ReDim bytesArray(bytes - 1)
                    Runtime.InteropServices.Marshal.Copy(bmData.Scan0, bytesArray, 0, bytesArray.Length)
                End If
            Else
                ' A negative stride means a bottom-up layout: Scan0 still points at the top row
                ' and each further row lies Stride bytes lower in memory. Rows are therefore
                ' copied one at a time walking backwards, while the array is filled top-down with
                ' a positive stride.
                Stride *= -1
                bytes = SizeIm.Height * Stride
                If bytes > 0 Then
                    ReDim bytesArray(bytes - 1)
                    Dim addr As IntPtr : Dim rowOffset As Integer = 0
                    For rowIndex As Integer = 0 To SizeIm.Height - 1
                        addr = IntPtr.Add(bmData.Scan0, -rowOffset)
                        Runtime.InteropServices.Marshal.Copy(addr, bytesArray, (rowIndex * Stride), Stride)
                        rowOffset += Stride
                    Next
                End If
            End If
            .UnlockBits(bmData)
            ' Always the positive row length, matching the array's layout.
            DstStride = Stride
            If DstBitmap IsNot Nothing Then DstBitmap.Dispose()
            Return bytesArray
        End With

    End Function

    ''' <summary>
    ''' Holt die Scanline für das aktuelle Bitmap
    ''' </summary>
    Public Function GetScanline(bm As Bitmap) As Integer
        ' Returns 0 for a missing bitmap.
        If bm Is Nothing Then Return Nothing
        Return GetScanline(bm.Size, bm.PixelFormat)
    End Function

    Public Function GetScanline(ImgSize As Size, PixelFormat As Drawing.Imaging.PixelFormat) As Integer
        Dim ImgPixelSize As Integer = BytesInPixelFormat(PixelFormat)
        ' Rounds the row length up to a multiple of four bytes. Example: width 5 at 3 bytes is 15,
        ' plus 4 - 3 gives 16; width 4 at 4 bytes stays 16.
        If (ImgSize.Width * ImgPixelSize) Mod 4 = 0 Then
            Return (ImgSize.Width * ImgPixelSize)
        Else
            Return ImgSize.Width * ImgPixelSize + 4 - (ImgSize.Width * ImgPixelSize) Mod 4
        End If
    End Function
    ''' <summary>
    ''' Holds the pin of an array whose memory a bitmap from ArrayToBitmapData uses, and frees it
    ''' once that bitmap has been collected.
    ''' </summary>
    Private NotInheritable Class PinnedArray
        ''' <summary>
        ''' Freed by the finalizer, which can only run after the table entry holding this object has
        ''' gone along with its bitmap.
        ''' </summary>
        Public Handle As System.Runtime.InteropServices.GCHandle
        Protected Overrides Sub Finalize()
            Handle.Free()
        End Sub
    End Class
    ''' <summary>
    ''' The table refers to bitmaps weakly, so an entry neither keeps its bitmap alive nor outlives
    ''' it.
    ''' </summary>
    Private ReadOnly PinnedArrays As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Bitmap, PinnedArray)

    ''' <summary>
    ''' Converts a Byte-Array into a BitmapData-Object
    ''' </summary>
    ''' <param name="ArrSrc">Array as Base to creating a Bitmap</param>
    ''' <param name="ImageSize">Size of the Bitmap to bee created (Width*Height)</param>
    ''' <param name="SourceArrayPixelFormat">Pixelformat</param>
    ''' <param name="Stride">The new Stride to be used</param>
    ''' <param name="MakeACopy">Create a copy of the source array</param>
    ''' <returns>Image as Bitmapdata</returns>
    Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As Drawing.Imaging.PixelFormat, ByVal Stride As Integer, ByVal MakeACopy As Boolean) As Bitmap
        ' With MakeACopy the given Stride is ignored and the pixels are copied into a bitmap of
        ' their own. Otherwise the bitmap shares the array: Stride must describe the array's rows,
        ' and later writes to the array appear in the bitmap.
        If MakeACopy Then Return ArrayToBitmapData(ArrSrc, ImageSize, SourceArrayPixelFormat)
        Dim bmRet As Bitmap = Nothing
        ' Pinning stops the garbage collector from moving the array while GDI+ holds its address.
        Dim gchA As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(ArrSrc, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim ipA As IntPtr = gchA.AddrOfPinnedObject
        bmRet = New Bitmap(ImageSize.Width, ImageSize.Height, Stride, SourceArrayPixelFormat, ipA)
        ' The bitmap uses the array's memory, so the pin lasts until the bitmap is collected.
        PinnedArrays.Add(bmRet, New PinnedArray With {.Handle = gchA})
        Return bmRet
    End Function

    ''' <summary>Convert a base64string to image. To avoid memory leaks use Bitmap.Dispose() after using</summary>
    Public Function StringToBitmap(ByVal value As String) As Bitmap
        ' Text starting with "ERROR" returns Nothing.
        If value Is Nothing Then Return Nothing
        If value.StartsWith("ERROR") Then Return Nothing


        Dim bm As Bitmap = Nothing : Try

            ' Base64 is tried first; text that is not valid base64 is taken as its own UTF-16
            ' bytes and decoded as an image file. Any decoding failure returns Nothing.
            Dim bytes As Byte() = Nothing : Try
                bytes = Convert.FromBase64String(value)
            Catch ex As Exception
            End Try
            If bytes Is Nothing Then bytes = System.Text.Encoding.Unicode.GetBytes(value.ToCharArray)
            If bytes IsNot Nothing AndAlso bytes.Length > 0 Then bm = ArrayToBitmap(bytes)


        Catch ex As Exception
        End Try
        Return bm
    End Function

    ''' <summary>
    ''' Convert a image-object to a base64string.
    ''' </summary>
    Public Function BitmapToString(ByVal bm As Bitmap) As String
        ' Encodes the bitmap as a BMP file; any error returns Nothing.
        If bm Is Nothing Then Return Nothing
        Dim bytes As Byte()
        Dim ret As String = Nothing : Try
            bytes = BitmapToArray(bm, Drawing.Imaging.ImageFormat.Bmp)
            ' The BMP bytes themselves go to base64, not their UTF-16 text, which would replace
            ' pairs that are no valid UTF-16. StringToBitmap reverses this.
            ret = Convert.ToBase64String(bytes)
        Catch ex As Exception
        End Try
        Return ret
    End Function


    Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As Drawing.Imaging.PixelFormat) As Bitmap
        ' Copies the array into a bitmap of its own, so the array can be released afterwards. The
        ' array must be laid out with the new bitmap's stride: Height x Stride bytes are copied,
        ' and a shorter array copies nothing and returns the bitmap as created. Example: 5 x 2 at
        ' 24bpp needs 2 x 16 = 32 bytes.
        Dim bmRet As Bitmap = Nothing
        If ArrSrc Is Nothing Then Return bmRet
        Dim bmData As System.Drawing.Imaging.BitmapData
        Dim Stride As Integer, PixelByteSize As Integer, NewBytes As Integer
        With ImageSize
            bmRet = New Bitmap(.Width, .Height, SourceArrayPixelFormat)
            PixelByteSize = BytesInPixelFormat(SourceArrayPixelFormat)
            bmData = bmRet.LockBits(New Rectangle(0, 0, .Width, .Height), Drawing.Imaging.ImageLockMode.WriteOnly, SourceArrayPixelFormat)
            'treating vertically flipped images
            'http://www.eggheadcafe.com/software/aspnet/35013384/question-draw-vertically-flip.aspx
            Stride = GetScanline(ImageSize, SourceArrayPixelFormat)
            'treating vertically flipped images: end
            NewBytes = CInt(.Height * bmData.Stride)
            If ArrSrc.Length >= NewBytes Then
                Runtime.InteropServices.Marshal.Copy(ArrSrc, 0, bmData.Scan0, NewBytes)
            End If
            bmRet.UnlockBits(bmData)
        End With

        Return bmRet

    End Function

    ''' <summary>
    ''' Gibt die Bytes pro Pixel aus PixelFormat wieder"
    ''' </summary>
    ''' <param name="bm">Bmp-PixelFormat</param>
    ''' <returns>PixelBytes (Can be 24Bit->3Bytes or 32Bit->4Bytes)</returns>
    Public Function BytesInPixelFormat(bm As Drawing.Bitmap) As Integer
        ' Returns 0 for a missing bitmap.
        If bm Is Nothing Then Return 0
        Return BytesInPixelFormat(bm.PixelFormat)
    End Function
    ''' <summary>
    ''' Gibt die Bytes pro Pixel aus PixelFormat wieder"
    ''' </summary>
    ''' <param name="PixelFormat">Bmp-PixelFormat</param>
    ''' <returns>PixelBytes (Can be 24Bit->3Bytes or 32Bit->4Bytes)</returns>
    Public Function BytesInPixelFormat(PixelFormat As Drawing.Imaging.PixelFormat) As Integer
        ' The result is bytes per pixel, whatever the variable's name says. Four common formats
        ' are mapped directly; the others are judged by digits in the enum name, checked in order
        ' so that a later match wins. Format48bppRgb matches "8" first and then "48", giving 6;
        ' Format64bppArgb gives 8; a name with none of these digits, such as Format1bppIndexed,
        ' falls back to 3.
        Dim iLenBitsPerPixel As Integer = 0
        Dim BppStr As String
        If iLenBitsPerPixel = 0 Then
            'PixelFormatGeneric:
            Select Case PixelFormat
                Case Drawing.Imaging.PixelFormat.Format8bppIndexed : iLenBitsPerPixel = 1
                Case Drawing.Imaging.PixelFormat.Format24bppRgb : iLenBitsPerPixel = 3
                Case Drawing.Imaging.PixelFormat.Format32bppArgb : iLenBitsPerPixel = 4
                Case Drawing.Imaging.PixelFormat.Format32bppRgb : iLenBitsPerPixel = 4
                Case Else
                    BppStr = PixelFormat.ToString.ToLower
                    If BppStr.Contains("8") Then iLenBitsPerPixel = 1
                    If BppStr.Contains("16") Then iLenBitsPerPixel = 2
                    If BppStr.Contains("24") Then iLenBitsPerPixel = 3
                    If BppStr.Contains("32") Then iLenBitsPerPixel = 4
                    If BppStr.Contains("48") Then iLenBitsPerPixel = 6
                    If BppStr.Contains("64") Then iLenBitsPerPixel = 8
                    If iLenBitsPerPixel = 0 Then iLenBitsPerPixel = 3
            End Select
        End If
        Return iLenBitsPerPixel
    End Function

    ''' <summary>
    ''' Converts a byte count into a pixelformat
    ''' </summary>
    ''' <param name="Bytes">Bytes per Pixel(4->Argb32Bit or 3->Rgb24Bit)</param>
    ''' <returns>supported Bmp-PixelFormat</returns>
    Public Function PixelFormatInBytes(ByVal Bytes As Integer) As Drawing.Imaging.PixelFormat

        ' Only 1, 3 and 4 have their own format; any other count, such as 2 or 6, gives 24bpp RGB.
        Select Case Bytes
            Case 1 : Return Drawing.Imaging.PixelFormat.Format8bppIndexed
            Case 3 : Return Drawing.Imaging.PixelFormat.Format24bppRgb
            Case 4 : Return Drawing.Imaging.PixelFormat.Format32bppArgb
            Case Else : Return Drawing.Imaging.PixelFormat.Format24bppRgb
        End Select

    End Function

    Public Sub BitmapToNewPixelFormat(ByRef bm As Bitmap, ByVal DstPixelFormat As Drawing.Imaging.PixelFormat)
        ' A missing bitmap, or one already in the target format, stays as it is. Otherwise the
        ' caller's variable is replaced by a redrawn copy; the previous bitmap is not disposed
        ' here, so its owner still releases it.
        If bm Is Nothing OrElse bm.PixelFormat = DstPixelFormat Then Return
        Dim ret As New Bitmap(bm.Width, bm.Height, DstPixelFormat)
        Using gph As Graphics = Graphics.FromImage(ret)
            ' Nearest neighbour with equal pixel rectangles copies pixel values without blending
            ' or resizing.
            gph.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            gph.DrawImage(bm, New Rectangle(0, 0, ret.Width, ret.Height), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
        End Using
        Dim bm1 As Bitmap = bm : bm = ret
    End Sub

    ''' <summary>Convert a image-object to a byte array. To avoid memory leaks use MemoryStream.Dispose() after using</summary>
    Public Function BitmapToArray(Bm As Bitmap, ImageFormat As Drawing.Imaging.ImageFormat) As Byte()
        ' The bytes are an encoded image file in the given format, not raw pixels; ToArray copies
        ' them out of the stream.
        If Bm Is Nothing Then Return Nothing
        Dim ms As New MemoryStream
        Bm.Save(ms, ImageFormat)
        Return ms.ToArray
    End Function

    ''' <summary>Convert a array with bytes to a image-object. To avoid memory leaks use Bitmap.Dispose() after using</summary>
    Public Function ArrayToBitmap(B As Byte()) As Bitmap
        ' GDI+ keeps reading from the stream a bitmap was loaded from, so this stream stays open
        ' for as long as the bitmap lives. Invalid image data throws instead of returning Nothing.
        Dim ms As New MemoryStream(B)
        Return CType(Bitmap.FromStream(ms), Bitmap)
    End Function

#End Region

End Module
End Namespace
