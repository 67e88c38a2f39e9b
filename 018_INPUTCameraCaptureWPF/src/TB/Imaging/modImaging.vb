' Collects GDI+ and Win32 helpers for bitmaps: drawing rich text into a bitmap, rounded-rectangle
' paths, masking, per-pixel filters on raw byte buffers, grayscale and alpha changes, rotation,
' screen capture, icons and cursors, loading files without keeping them locked, JPEG encoding,
' rescaling, and conversions between bitmaps, byte arrays, unmanaged memory and Base64 strings.
' The byte-level routines share GetScanline and BytesInPixelFormat for row length (rounded up to 4
' bytes) and bytes per pixel, so arrays from BitmapDataToArray fit ArrayToBitmapData and
' ChangeColor. Bitmap_To_ImageDataInfoStructure and the no-copy ArrayToBitmapData hand out bitmaps
' that use external memory directly, so that memory must outlive the bitmap. Screen capture goes
' through the private User32 and GDI32 declarations.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace TB.Imaging
Public Module modImaging

    ''' <summary>
    ''' Win32 entry points for windows and device contexts, used only by CaptureScreen and
    ''' LoadCursor in this module.
    ''' </summary>
    Private Class User32

        ''' <summary>
        ''' Returns a cursor handle loaded straight from a .cur or .ani file; LoadCursor puts this
        ''' handle into a managed Cursor object.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="LoadCursorFromFile")>
        Public Shared Function LoadCursorFromFile(ByVal fileName As String) As IntPtr
        End Function

        Public Declare Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow" () As IntPtr
        Public Declare Function GetWindowDC Lib "user32.dll" Alias "GetWindowDC" (ByVal hWnd As IntPtr) As IntPtr
        ''' <summary>
        ''' The rect argument is ByRef so Windows can write the window's screen-coordinate bounds
        ''' into the caller's RECT variable.
        ''' </summary>
        Public Declare Function GetWindowRect Lib "user32.dll" Alias "GetWindowRect" (ByVal hWnd As IntPtr, ByRef rect As RECT) As IntPtr
        Public Declare Function ReleaseDC Lib "user32.dll" Alias "ReleaseDC" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As IntPtr

        ''' <summary>
        ''' The field order left, top, right, bottom of four 32-bit integers must match the Win32
        ''' RECT layout, since the structure is marshalled by position.
        ''' </summary>
        Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer
        End Structure

    End Class

#Region "GDI Constants"

    ''' <summary>
    ''' GDI entry points for copying the screen into an off-screen bitmap; CaptureScreen calls them
    ''' in a fixed create, select, copy, restore, delete order.
    ''' </summary>
    Private Class GDI32

        Public Declare Function BitBlt Lib "gdi32.dll" Alias "BitBlt" (ByVal hObject As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hObjectSource As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
        Public Declare Function CreateCompatibleBitmap Lib "gdi32.dll" Alias "CreateCompatibleBitmap" (ByVal hDC As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
        Public Declare Function CreateCompatibleDC Lib "gdi32.dll" Alias "CreateCompatibleDC" (ByVal hDC As IntPtr) As IntPtr
        Public Declare Function DeleteDC Lib "gdi32.dll" Alias "DeleteDC" (ByVal hDC As IntPtr) As Boolean
        Public Declare Function DeleteObject Lib "gdi32.dll" Alias "DeleteObject" (ByVal hObject As IntPtr) As Boolean
        Public Declare Function SelectObject Lib "gdi32.dll" Alias "SelectObject" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr

        ''' <summary>
        ''' Raster operation for BitBlt that copies source pixels to the destination unchanged.
        ''' </summary>
        Public Shared SRCCOPY As Integer = &HCC0020

    End Class

#End Region

#Region "Self-Declares"

    ''' <summary>
    ''' Describes a pixel block held in unmanaged memory together with its layout;
    ''' Bitmap_To_ImageDataInfoStructure fills it and ImageDataInfoStructure_To_Bitmap turns it back
    ''' into a Bitmap over the same memory.
    ''' </summary>
    Public Structure ImageDataInfoStructure
        Public ImageWidth As Integer
        Public ImageHeight As Integer
        ''' <summary>
        ''' Points to memory from Marshal.AllocHGlobal; whoever holds the structure owns that block.
        ''' </summary>
        Public ImageMemoryIntPtr As IntPtr
        Public ImageStrideCurrent As Integer
        Public ImageDataByteLenght As Integer
        ''' <summary>
        ''' Despite the names, BitsPerPixelCurrent and BitsPerPixelSource receive bytes per pixel
        ''' from BytesInPixelFormat, e.g. 3 for 24bpp RGB.
        ''' </summary>
        Public BitsPerPixelCurrent As Integer
        Public BitsPerPixelSource As Integer
        Public PaletteLength As Integer
        ''' <summary>
        ''' Progress marker set to 1 to 4 as Bitmap_To_ImageDataInfoStructure advances and to 0 when
        ''' it finishes, so a nonzero value shows the step that was reached.
        ''' </summary>
        Public ErrorNumberOfFunction As Integer
        Public Reserved As Integer
    End Structure

#End Region

#Region "Color"

    ''' <summary>
    ''' Formats red, green and blue as two uppercase hex digits each and drops alpha; for R=255,
    ''' G=10, B=200 the result is "FF0AC8".
    ''' </summary>
    Public Function ColorToHexConverter(ByVal col As Color) As String
        Return col.R.ToString("X2") & col.G.ToString("X2") & col.B.ToString("X2")
    End Function

#End Region

#Region "Rtf to Bitmap"

    ''' <summary>
    ''' Renders the formatted text of RtbBase into bm in two passes: the first measures each
    ''' character with MeasureString and writes line feeds into RtbDummy where a line would exceed
    ''' the bitmap width, the second reloads that wrapped text and draws each character in its own
    ''' font, colour and alignment. bm is ByRef so the caller receives the bitmap created here when
    ''' it passes Nothing.
    ''' </summary>
    Public Sub RtbToBitmap(ByVal RtbBase As System.Windows.Forms.RichTextBox, ByRef bm As Bitmap, ByVal RtbDummy As System.Windows.Forms.RichTextBox)
        Dim RtbLineIndex As Integer
        Dim fmt As New StringFormat(StringFormat.GenericTypographic)
        ' One brush serves every character; its Color is reassigned from each character's
        ' SelectionColor before drawing.
        Dim lineColBrush As New SolidBrush(Color.Empty)

        'Puffer zwischen linkem Rand der Zeile und erstem Zeichen der Zeile
        Dim leftBufferInPixel As Integer = 2

        'Gesamthöhe der "RtbLines"
        Dim totalHeight As Single = 0

        Dim xyOld As PointF, xy As PointF, posX As Single, posY As Single
        Dim t As String
        Dim al As HorizontalAlignment
        Dim printAll As Boolean
        Dim fnt As Font, col As Color
        Dim ptrStart As Integer, chrFitted As Integer
        Dim chrCtr As Integer
        Dim idx As Integer, idxOld As Integer
        Dim lineStarts As New List(Of String)
        Dim nextLineStart As String
        Dim export As Boolean = False
        Dim addedNewLines As Integer = 0
        Dim szAct As PointF
        Dim wi As Single, sze As SizeF
        Dim idxSpace As Integer, idxFeed As Integer, idxCr As Integer

        ' Bereinigen von Rtf als \par & \r
        Dim Rb As New RichTextBox()
        ' The only separator used for splitting lines and for inserting wrap breaks.
        Dim Rb_FeedChar = vbLf

        ' Rb is a working copy, so RtbBase itself is never edited.
        Rb.Rtf = RtbBase.Rtf

        ' A caller may pass its own RtbDummy to see the wrapped result; otherwise a hidden box of
        ' RtbBase's size takes the inserted line feeds.
        If RtbDummy Is Nothing Then
            RtbDummy = New RichTextBox()
            RtbDummy.Size = RtbBase.Size
        End If

        addedNewLines = 0

        For chrCtr = 0 To Rb.TextLength - 1
            If (Rb.Text.Substring(chrCtr) = vbCr) Then
                Rb.SelectionStart = chrCtr
                Rb.SelectionLength = 1
                Rb.SelectedText = (String.Empty)
                chrCtr -= 1
            End If
        Next

        'Für 'blog2.html'
        fmt = StringFormat.GenericTypographic
        ' Without MeasureTrailingSpaces a lone space measures as zero width, and since every
        ' character is measured on its own, words would run together.
        fmt.Trimming = StringTrimming.None
        fmt.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

        ' RtbDummy starts equal to Rb; positions in it drift from Rb by addedNewLines as breaks
        ' are inserted.
        RtbDummy.Rtf = Rb.Rtf

        ' The default bitmap matches the RichTextBox size, so wrapping happens at RtbBase.Width
        ' minus the margins.
        If bm Is Nothing Then
            bm = New Bitmap(RtbBase.Width, RtbBase.Height, PixelFormat.Format32bppArgb)
        End If


        Using g As Graphics = Graphics.FromImage(bm)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality

            ' Runs exactly twice: export False measures and wraps, export True draws; the exit
            ' sits after the second pass over all lines.
            Do
                lineStarts.Clear()

                ' Each element is one line of the current text; inserted line feeds in the second
                ' pass produce extra elements here.
                lineStarts.AddRange(Rb.Text.Split(Rb_FeedChar))

                ' Every line starts at the left buffer; the first line starts 2 pixels below the
                ' top edge.
                posX = leftBufferInPixel
                posY = 2
                ' idxOld is a character index into Rb.Text over all lines; each line advances it
                ' by its length plus one for the separator.
                idxOld = 0

                For RtbLineIndex = 0 To lineStarts.Count - 1
                    '1 Gotcha: The last char of a line starts the next line in line height calculation.
                    nextLineStart = lineStarts(RtbLineIndex) & " "

                    ' Start of the line is kept so the drawing sweep can rewind to it and the
                    ' alignment offset can use the measured width.
                    xyOld = New PointF(posX, posY)
                    wi = posX
                    ' The inner Do sweeps each line twice: first with printAll True to measure
                    ' (and wrap in the first pass), then with printAll False to draw at the
                    ' aligned position.
                    printAll = True

                    Do
                        For idx = 0 To nextLineStart.Length - 1
                            ' A one-character selection exposes that character's alignment, text,
                            ' font and colour.
                            Rb.SelectionStart = idxOld
                            Rb.SelectionLength = 1
                            al = Rb.SelectionAlignment
                            t = Rb.SelectedText
                            fnt = Rb.SelectionFont
                            col = Rb.SelectionColor
                            lineColBrush.Color = col

                            ptrStart = 0
                            chrFitted = 0

                            ' Measures one character at a time within the bitmap's size; the width
                            ' is then used to advance posX.
                            szAct = g.MeasureString(t, fnt, bm.Size, fmt, chrFitted, ptrStart).ToPointF
                            sze = New SizeF(szAct.X, szAct.Y)

                            ' Only the drawing pass alters t, and it does so after measuring, so
                            ' posX still advances by the plain width.
                            If export Then
                                'To Keep CrLf and Tabings.
                                If t = Chr(32) Then t = t & vbBack
                            End If

                            ' Drawing happens only in the second sweep of the second pass, offset
                            ' by the alignment shift xy.
                            If Not printAll And export Then
                                g.DrawString(t, fnt, lineColBrush, xy.X + posX, xy.Y + posY, fmt)
                            End If
                            posX += sze.Width

                            ' Only the measuring sweep of the first pass tracks width and inserts
                            ' breaks.
                            If printAll And Not export Then
                                wi += sze.Width

                                ' For a 200-pixel bitmap and a 2-pixel buffer, a break is inserted
                                ' once the running width exceeds 197.
                                If wi > bm.Width - 1 - leftBufferInPixel Then
                                    'break line for bm.Clone()
                                    RtbDummy.SelectionStart = idxOld + addedNewLines

                                    ' finding the last index of a Backspace or White Space or vbCr to define where to cut the string before an overflow occour.

                                    'ergibt den Index des LETZTEN Spaces vor der Überschreitung
                                    idxSpace = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
                                    ' Searches back from the overflow point for a backspace, the
                                    ' same way as for a space above.
                                    idxFeed = RtbDummy.Text.LastIndexOf(ControlChars.Back, RtbDummy.SelectionStart - 1)
                                    ' Searches back from the overflow point for a carriage return.
                                    idxCr = RtbDummy.Text.LastIndexOf(ControlChars.Cr, RtbDummy.SelectionStart - 1)

                                    ' The largest index is the break character nearest before the
                                    ' overflow; a space at 40 with no backspace or CR (both -1)
                                    ' gives 40, and the feed goes in at 41.
                                    chrCtr = System.Math.Max(idxSpace, System.Math.Max(idxFeed, idxCr)) 'ermittelt konkret den Index

                                    ' When a break character is found, the feed goes right after
                                    ' it so the word moves to the next line whole.
                                    If chrCtr > -1 Then
                                        RtbDummy.SelectionStart = chrCtr + 1
                                    Else
                                        ' Not found at all! > the first word is bigger then whole text width!
                                        ' break word off or overflow!
                                        chrCtr = 0
                                    End If

                                    'create new line
                                    RtbDummy.SelectedText = Rb_FeedChar
                                    ' Keeps later RtbDummy positions aligned, since Rb is not
                                    ' changed during the first pass while RtbDummy grows by one
                                    ' character per break.
                                    addedNewLines += Rb_FeedChar.Length

                                    ' Restarts the running width for the new wrapped line.
                                    wi = leftBufferInPixel + 1
                                End If
                            End If

                            ' Tracks the tallest character measured so far.
                            totalHeight = Math.Max(totalHeight, sze.Height)

                            ' Moves on to the next character of Rb, including the trailing
                            ' separator position.
                            idxOld += 1
                        Next
                        ' The drawing sweep ends the inner Do; the measuring sweep falls through
                        ' to set up alignment.
                        If Not printAll Then Exit Do

                        ' Rewinds to the start of the line so the drawing sweep reads the same
                        ' characters again.
                        idxOld -= nextLineStart.Length

                        ' Uses the alignment of the last character read. For Center with a
                        ' 200-pixel bitmap and a line measured at 80 pixels, xy.X is 60, and
                        ' drawing then starts at 60 plus the reset posX of 2.
                        Select Case al
                            Case HorizontalAlignment.Left
                                xy = New PointF(0, 0)
                            Case HorizontalAlignment.Center
                                xy = New PointF((bm.Width - (posX - xyOld.X)) / 2, 0)
                            Case HorizontalAlignment.Right
                                xy = New PointF(bm.Width - (posX - xyOld.X), 0)
                        End Select
                        ' The next sweep of the inner Do draws instead of measuring.
                        printAll = False

                        ' Resets position to the line start so drawing covers the same span that
                        ' was measured.
                        posY = xyOld.Y
                        posX = xyOld.X

                    Loop
                    'new line
                    'steps back before - can make trouble
                    idxOld += 1
                    'Up to here no needs for overflow in next line
                    idxOld -= 1

                    ' The line height comes from the last measured character, the appended
                    ' separator position, which the next line's top then rests on.
                    totalHeight = sze.Height
                    posX = leftBufferInPixel
                    posY += totalHeight
                Next


                ' After the drawing pass there is nothing more to do.
                If export Then Exit Do
                export = True

                lineStarts.Clear()
                ' The second pass reads the wrapped text from RtbDummy, so the split above yields
                ' one element per wrapped line.
                Rb.Rtf = RtbDummy.Rtf

            Loop
        End Using
    End Sub

#End Region

#Region "RoundRect"

    ''' <summary>
    ''' Gives all four corners the same radius.
    ''' </summary>
    Public Function RoundRect(ByVal r As RectangleF, ByVal r1 As Single) As System.Drawing.Drawing2D.GraphicsPath
        Return RoundRect(r, r1, r1, r1, r1)
    End Function
    ''' <summary>
    ''' Traces the outline clockwise from the left edge below the top-left corner: r1 top-left, r2
    ''' top-right, r3 bottom-right, r4 bottom-left. Each corner is a cubic Bézier whose first
    ''' control point is the rectangle corner and whose second equals the end point. For
    ''' (0,0,100,50) with radius 10 the first curve runs from (0,10) to (10,0) and the top line from
    ''' (10,0) to (90,0). The last line ends at the first curve's start point.
    ''' </summary>
    Public Function RoundRect(ByVal r As RectangleF, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single, ByVal r4 As Single) As System.Drawing.Drawing2D.GraphicsPath
        Dim x As Single = r.X, y As Single = r.Y, w As Single = r.Width, h As Single = r.Height
        Dim gp As New System.Drawing.Drawing2D.GraphicsPath

        'oben links rund
        gp.AddBezier(x, y + r1, x, y, x + r1, y, x + r1, y)

        'zeichne Linie bis rechter Rand minus r2
        gp.AddLine(x + r1, y, x + w - r2, y)

        'oben rechts rund
        gp.AddBezier(x + w - r2, y, x + w, y, x + w, y + r2, x + w, y + r2)

        'rechter Rand mit Länge -r3
        gp.AddLine(x + w, y + r2, x + w, y + h - r3)

        'unten rechts rund
        gp.AddBezier(x + w, y + h - r3, x + w, y + h, x + w - r3, y + h, x + w - r3, y + h)

        'unterer Rand-r4
        gp.AddLine(x + w - r3, y + h, x + r4, y + h)

        'unten links rund
        gp.AddBezier(x + r4, y + h, x, y + h, x, y + h - r4, x, y + h - r4)

        'linker Rand -r1
        gp.AddLine(x, y + h - r4, x, y + r1)

        ' The path is returned without CloseFigure; its last segment returns to its starting
        ' point.
        Return gp
    End Function


#End Region

#Region "Masking"

    ''' <summary>
    ''' Keeps source pixels where the mask is light and makes them transparent where the mask is
    ''' dark (each channel at most 128). Before the dark mask areas are stamped in as pure black,
    ''' black source pixels are shifted to (1,1,1), so that the final pass, which turns pure black
    ''' into Color.Empty, only clears masked areas. Either argument Nothing gives Nothing.
    ''' </summary>
    Public Function MaskImage(ByVal bmSrc As Bitmap, ByVal bmMask As Bitmap) As Bitmap
        If bmSrc Is Nothing Then Return Nothing
        If bmMask Is Nothing Then Return Nothing

        Dim cm(0) As ColorMap
        Dim bmPic As New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
        Dim bmWork As New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
        Dim bmMask2 As New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
        'Bitmap skalieren
        bmMask = CType(bmMask.GetThumbnailImage(bmSrc.Width, bmSrc.Height, Nothing, Nothing), Bitmap)

        Dim ia As ImageAttributes

        'schwarzes Bild als Maske erzeugen (128 ersetzen durch black)
        Using g As Graphics = Graphics.FromImage(bmWork)
            g.Clear(Color.Black)
            ia = New ImageAttributes
            ' Every mask pixel whose channels all lie between black and (128,128,128) is skipped,
            ' leaving bmWork's black background there; lighter pixels are copied over.
            ia.SetColorKey(Color.Black, Color.FromArgb(128, 128, 128), ColorAdjustType.Bitmap)
            g.DrawImage(bmMask, New Rectangle(0, 0, bmPic.Width, bmPic.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, ia)
        End Using

        'weisse Bereiche durch neutralen Platzhalterwert 1,1,1 ersetzen
        'Ergebnis -> neutrale Platzhalter für jene Mask-Bereiche, an denen später die alpha-Bereiche des Masken-Bildes eingezeichnet werden sollen.
        Using g As Graphics = Graphics.FromImage(bmMask2)
            g.Clear(Color.White)
            ' ia is reused; SetColorKey replaces the previous key, so every pixel with all
            ' channels at least 1 is now skipped and only bmWork's pure black areas are drawn onto
            ' the white bmMask2.
            ia.SetColorKey(Color.FromArgb(1, 1, 1), Color.White, ColorAdjustType.Bitmap)
            g.DrawImage(bmWork, New Rectangle(0, 0, bmPic.Width, bmPic.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, ia)
        End Using


        'mit bmMask2 das Quellbild vorbereiten
        Using g As Graphics = Graphics.FromImage(bmPic)
            ia = New ImageAttributes
            'schwarzen Bereich in Quellbild in neutralen Platzhalter 1,1,1 umwandeln (nun sind beide neutral)
            cm(0) = New ColorMap
            cm(0).OldColor = Color.Black
            ' Source black becomes (1,1,1) so it survives the final black-to-transparent remap.
            cm(0).NewColor = Color.FromArgb(1, 1, 1)
            ia.SetRemapTable(cm)
            g.DrawImage(bmSrc, New Rectangle(0, 0, bmPic.Width, bmPic.Height), 0, 0, bmSrc.Width, bmSrc.Height, GraphicsUnit.Pixel, ia)
            'Alpha-Bereiche "aufdrücken"
            ia = New ImageAttributes
            ' White areas of bmMask2 are skipped; its black areas are stamped onto the prepared
            ' source as pure black.
            ia.SetColorKey(Color.FromArgb(128, 128, 128), Color.White, ColorAdjustType.Bitmap)
            g.DrawImage(bmMask2, New Rectangle(0, 0, bmPic.Width, bmPic.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, ia)
        End Using

        ' The final remap draws from a copy into a fresh bitmap, so source and target are separate
        ' images.
        bmWork = CType(bmPic.Clone(), Bitmap)
        bmPic = New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmPic)
            ia = New ImageAttributes
            cm(0) = New ColorMap
            cm(0).OldColor = Color.Black
            ' Color.Empty has all four ARGB components at zero, so the stamped black areas become
            ' fully transparent.
            cm(0).NewColor = Color.Empty
            ia.SetRemapTable(cm)
            'Gewonnenes Bild wieder übertragen
            g.DrawImage(bmWork, New Rectangle(0, 0, bmPic.Width, bmPic.Height), 0, 0, bmPic.Width, bmPic.Height, GraphicsUnit.Pixel, ia)
        End Using

        Return bmPic
    End Function

#End Region

#Region "Image Resizing"

    ''' <summary>
    ''' Returns the largest size with SObject's aspect ratio that fits into SContainer. Container
    ''' 400x300 (ratio 1.33) and object 800x400 (ratio 2) give 400x200; object 300x600 (ratio 0.5)
    ''' gives 150x300.
    ''' </summary>
    Public Function SizeInRectWithRatio(ByVal SContainer As Size, ByVal SObject As Size, ByVal FitFull As Boolean) As Size
        'SContainer: The area which SObject have to be fit into
        'SObject: Original size of the Object, to be changed

        Dim RContainer As Single = CSng(SContainer.Width / SContainer.Height)
        Dim ROb As Single = CSng(SObject.Width / SObject.Height)

        If RContainer > ROb Then
            'Resized Object is Height = SContainer.Height
            Return New Size(CInt(SContainer.Height * ROb), SContainer.Height)
        Else
            'Resized Object is Width = SContainer.Width
            Return New Size(SContainer.Width, CInt(SContainer.Width / ROb))
        End If
    End Function

#End Region

#Region "Changing Color"

    ''' <summary>
    ''' Applies one of eight per-pixel operations, chosen by Value(0), to a raw byte buffer in blue,
    ''' green, red (and alpha) order with rows padded to 4 bytes. Results go into a new array, which
    ''' replaces ImgArray1 through ByRef after each pass. ImgArray2 is a second image of the same
    ''' layout, read by modes 5, 7 and 8. Returns 0 on success and -1 to -4 for a missing array, bad
    ''' size or missing Value.
    ''' </summary>
    Public Function ChangeColor(ByRef ImgArray1() As Byte, ByRef ImgArray2() As Byte, ByVal ImageSize As Size, ByVal PixelFormat As System.Drawing.Imaging.PixelFormat, ByVal Value() As Int32) As Int32
        'Value(0)
        '   1.	Kanäle tauschen, Value(1) = Variante 1 bis 4
        '   2.	Blurr, Value(1) = Abstand, Value(2) = Stärke in %
        '   3.	Smooth, Value(2) / 100 = Anzahl Durchläufe
        '                   Value(3)=1 Alphakanal unverändert lassen
        '                   Value(4)<>0 nur rechts und unten einbeziehen
        '   4.	            Mittelwert der gewählten Kanäle in alle Kanäle schreiben
        '                   Value(1)=1 rot-Kanal, Value(2)=1 grün-Kanal, Value(3)=1 blau-Kanal
        '   5.	            Value(1)= gewichteter Durchschnitt in Promille zwischen ImgArray1 und ImgArray2
        '   6.	            Value(1)=1 rot-Kanal  berechnen
        '                   Value(2)=1 grün-Kanal  berechnen
        '                   Value(3)=1 blau-Kanal berechnen
        '                   Value(4)= Grenzwert des Mittelwerts
        '                   Value(5)= diese Farbe unterhalb des Grenzwerts
        '                   Value(6)= diese Farbe sonst
        '   7.	Darken Value(1)=0 Darken
        '           		 Value(1)=1 Glow
        '                   Value(2)= Stärke in %
        '   8           Intensivieren mit ImgArray2
        '                   Value(1..4)=1 Alpha-, blau-, grün-, rot-Kanal addieren

        Dim pos As Integer
        ' Loop counter over the passes; only mode 3 sets more than one.
        Dim fastpix As Single
        Dim nch As Integer
        ' Used only by mode 2 to amplify the current pixel before its neighbours are subtracted.
        Const Spread As Double = 1.5         'Ausdehnungsfaktor (nach links und oben)
        Dim x As Integer, y As Integer
        Dim ImgSize As Size
        Dim pa As Byte, pb As Byte, pg As Byte, pr As Byte
        Dim ta As Integer, tb As Integer, tg As Integer, tr As Integer
        Dim ba1 As Integer, bb1 As Integer, bg1 As Integer, br1 As Integer
        Dim ba2 As Integer, bb2 As Integer, bg2 As Integer, br2 As Integer
        Dim p As Single
        Dim passes As Integer
        Dim FastBreite As Integer
        Dim ImgArraySize As Int32
        Dim TempArray() As Byte

        If ImgArray1 Is Nothing Then Return -1 'Array not def
        If ImageSize.Width <= 0 Then Return -2 'Image not correct
        If ImageSize.Height <= 0 Then Return -3 'Image not correct
        If Value Is Nothing Then Return -4 'No Operation givven


        '1) Anzahl der Durchläufe
        passes = 1

        'mit ImageSize das Verwendungsgebiet festlegen (nicht alle Bildbereiche behandeln, gilt mit anderer Größe)
        ImgSize = ImageSize

        ' UBound is the last index, Length minus 1; TempArray gets the same length.
        ImgArraySize = UBound(ImgArray1)
        ReDim TempArray(ImgArraySize)

        '2) Bittiefe bestimmen
        Select Case PixelFormat
            Case System.Drawing.Imaging.PixelFormat.Format24bppRgb
                nch = 3
            Case System.Drawing.Imaging.PixelFormat.Format32bppArgb
                nch = 4
            Case Else
                nch = 3
        End Select

        '3) Bezugswerte bestimmen (z.B. Durchschnitt)
        Select Case Value(0)
            Case 1
                p = Value(1)
            Case 2
                p = CSng(Value(2) / 100)
            Case 3
                ' CInt rounds half to even, so Value(2)=250 gives 2 passes and Value(2)=150 also
                ' gives 2; values below 50 give 0 passes, and ImgArray1 is then returned
                ' unchanged.
                passes = CInt(Value(2) / 100)
            Case 4

            Case 5
                ' Switches off the mode 5 branch when there is no equally long second image; Value
                ' is the caller's array, so the caller sees Value(0) = 0 afterwards.
                If ImgArray2 Is Nothing OrElse ImgArray1.Length <> ImgArray2.Length Then Value(0) = 0
            Case 6
            Case 7
                ' A missing or non-positive strength defaults to 100 percent, so p becomes 1.
                If Value(2) <= 0 Then Value(2) = 100
                p = CSng(Value(2) / 100)        'Prozentsatz beachten
        End Select

        'Array durchlaufen
        'faktor für Breitennutzung passt sich der bittiefe an):
        FastBreite = CInt((ImgSize.Width * nch + 3) And -4L)

        For fastpix = 1 To passes

            ' Loops stop through the bounds checks on pos rather than at the last row and column.
            For y = 0 To ImgSize.Height + 1
                For x = 0 To ImgSize.Width + 1

                    'Pixelposition in arr festlegen
                    pos = y * FastBreite + x * nch

                    '4) Kanalwerte in lokalen Variablen festhalten
                    If (pos + nch > ImgArraySize + 1) Then Exit For
                    'Alpha-Kanal (wenn nch = 4) lesen
                    If nch = 4 Then pa = ImgArray1(pos + 3)
                    'Lesen der Farbwerte
                    pb = ImgArray1(pos + 0)
                    pg = ImgArray1(pos + 1)
                    pr = ImgArray1(pos + 2)

                    'Werte aus Array2 festhalten
                    If ImgArray2 IsNot Nothing Then
                        ' ImgArray2 is read at the same offsets as ImgArray1 whenever it is given,
                        ' so it must be at least as long.
                        If nch = 4 Then ta = ImgArray2(pos + 3)
                        tb = ImgArray2(pos + 0)
                        tg = ImgArray2(pos + 1)
                        tr = ImgArray2(pos + 2)
                    End If


                    'Massgebliche Farbe festlegen
                    Select Case Value(0)
                        ' Mode 1 rearranges channels by variant p: 1 gives blue=red, green=blue,
                        ' red=green; 2 swaps blue and green; 3 swaps green and red.
                        Case 1
                            ba1 = pa
                            Select Case p
                                Case 1
                                    bb1 = pr
                                    bg1 = pb
                                    br1 = pg
                                Case 2
                                    bb1 = pg
                                    bg1 = pb
                                    br1 = pr
                                Case 3
                                    bb1 = pb
                                    bg1 = pr
                                    br1 = pg
                                Case 4
                                    bb1 = pg
                                    bg1 = pb
                                    br1 = pr
                            End Select
                        ' Mode 2 mixes the pixel Value(1) positions to the left with the one
                        ' Value(1) rows above, then subtracts that mix, scaled by p, from the
                        ' pixel amplified by 1 + 1.5p. With p=0.5, pb=100, left 80 and above 60:
                        ' 0.5*80+60=100, 100+0.5*150=175, 175-50=125.
                        Case 2  'Blurr
                            ba1 = pa
                            'Wert oberhalb, sofern möglich (sonst eigener wert)
                            If pos - (nch * Value(1)) > 0 Then
                                bb1 = ImgArray1(pos - (nch * Value(1)) + 0)
                                bg1 = ImgArray1(pos - (nch * Value(1)) + 1)
                                br1 = ImgArray1(pos - (nch * Value(1)) + 2)
                            Else
                                bb1 = ImgArray1(pos + 0)
                                bg1 = ImgArray1(pos + 1)
                                br1 = ImgArray1(pos + 2)
                            End If

                            ' When the pixel above lies before the array start, the pixel's own
                            ' value stands in for it.
                            If pos - (nch * ((ImgSize.Width * Value(1)))) > 0 Then
                                bb1 = CInt(0.5 * bb1 + ImgArray1(pos - (nch * ((ImgSize.Width * Value(1)))) + 0))
                                bg1 = CInt(0.5 * bg1 + ImgArray1(pos - (nch * ((ImgSize.Width * Value(1)))) + 1))
                                br1 = CInt(0.5 * br1 + ImgArray1(pos - (nch * ((ImgSize.Width * Value(1)))) + 2))
                            Else
                                bb1 = CInt(0.5 * bb1 + ImgArray1(pos + 0))
                                bg1 = CInt(0.5 * bg1 + ImgArray1(pos + 1))
                                br1 = CInt(0.5 * br1 + ImgArray1(pos + 2))
                            End If

                            ' Amplified current value; Spread scales how far above the original it
                            ' goes before the neighbour term is subtracted.
                            bb2 = CInt(pb + p * (pb * Spread))
                            bg2 = CInt(pg + p * (pg * Spread))
                            br2 = CInt(pr + p * (pr * Spread))

                            bb1 = CInt(bb2 - (p * bb1))
                            bg1 = CInt(bg2 - (p * bg1))
                            br1 = CInt(br2 - (p * br1))

                        ' Mode 3 averages the pixel with its left, right, upper and lower
                        ' neighbours, or with right and lower only when Value(4) is nonzero. A
                        ' neighbour outside the array is replaced by the pixel itself. Centre 100
                        ' with neighbours 80, 120, 90 and 110 gives 500/5 = 100.
                        Case 3      'Superblurr, smooth
                            ba1 = pa
                            bb1 = pb
                            bg1 = pg
                            br1 = pr

                            'ba1, bb1, bg1, br1 sind die summen

                            If Value.Length < 5 OrElse Value(4) = 0 Then
                                If pos - (nch * 1) > 0 Then
                                    If nch = 4 Then ba1 = ba1 + ImgArray1(pos - (nch * 1) + 3)
                                    bb1 = bb1 + ImgArray1(pos - (nch * 1) + 0)
                                    bg1 = bg1 + ImgArray1(pos - (nch * 1) + 1)
                                    br1 = br1 + ImgArray1(pos - (nch * 1) + 2)
                                Else
                                    If nch = 4 Then ba1 = ba1 + ImgArray1(pos + 3)
                                    bb1 = bb1 + ImgArray1(pos + 0)
                                    bg1 = bg1 + ImgArray1(pos + 1)
                                    br1 = br1 + ImgArray1(pos + 2)
                                End If
                            End If

                            ' Right neighbour is used only while a whole pixel beyond it still
                            ' fits in the array.
                            If pos + (nch * 1) < ImgArraySize - nch Then
                                If nch = 4 Then ba1 = ba1 + ImgArray1(pos + (nch * 1) + 3)
                                bb1 = bb1 + ImgArray1(pos + (nch * 1) + 0)
                                bg1 = bg1 + ImgArray1(pos + (nch * 1) + 1)
                                br1 = br1 + ImgArray1(pos + (nch * 1) + 2)
                            Else
                                If nch = 4 Then ba1 = ba1 + ImgArray1(pos + 3)
                                bb1 = bb1 + ImgArray1(pos + 0)
                                bg1 = bg1 + ImgArray1(pos + 1)
                                br1 = br1 + ImgArray1(pos + 2)
                            End If

                            If Value.Length < 5 OrElse Value(4) = 0 Then
                                If pos - (nch * ((ImgSize.Width * 1))) > 0 Then
                                    If nch = 4 Then ba1 = ba1 + ImgArray1(pos - (nch * ((ImgSize.Width * 1))) + 3)
                                    bb1 = bb1 + ImgArray1(pos - (nch * ((ImgSize.Width * 1))) + 0)
                                    bg1 = bg1 + ImgArray1(pos - (nch * ((ImgSize.Width * 1))) + 1)
                                    br1 = br1 + ImgArray1(pos - (nch * ((ImgSize.Width * 1))) + 2)
                                Else
                                    If nch = 4 Then ba1 = ba1 + ImgArray1(pos + 3)
                                    bb1 = bb1 + ImgArray1(pos + 0)
                                    bg1 = bg1 + ImgArray1(pos + 1)
                                    br1 = br1 + ImgArray1(pos + 2)
                                End If
                            End If

                            ' Lower neighbour is one row of Width pixels further on, subject to
                            ' the same end-of-array check.
                            If pos + (nch * ((ImgSize.Width * 1))) < ImgArraySize - nch Then
                                If nch = 4 Then ba1 = ba1 + ImgArray1(pos + (nch * ((ImgSize.Width * 1))) + 3)
                                bb1 = bb1 + ImgArray1(pos + (nch * ((ImgSize.Width * 1))) + 0)
                                bg1 = bg1 + ImgArray1(pos + (nch * ((ImgSize.Width * 1))) + 1)
                                br1 = br1 + ImgArray1(pos + (nch * ((ImgSize.Width * 1))) + 2)
                            Else
                                If nch = 4 Then ba1 = ba1 + ImgArray1(pos + 3)
                                bb1 = bb1 + ImgArray1(pos + 0)
                                bg1 = bg1 + ImgArray1(pos + 1)
                                br1 = br1 + ImgArray1(pos + 2)
                            End If

                            'Aktueller Pixel mit einbeziehen
                            ba2 = CInt(pa * (1 - p))
                            bb2 = CInt(pb * (1 - p))
                            bg2 = CInt(pg * (1 - p))
                            br2 = CInt(pr * (1 - p))

                            'Durchschnitt
                            If Value.Length < 5 OrElse Value(4) = 0 Then
                                ' Five samples in the full cross; CInt rounds the average to the
                                ' nearest integer.
                                ba1 = CInt(ba1 / 5)
                                bb1 = CInt(bb1 / 5)
                                bg1 = CInt(bg1 / 5)
                                br1 = CInt(br1 / 5)
                            Else
                                ' Three samples when only right and lower neighbours are included.
                                ba1 = CInt(ba1 / 3)
                                bb1 = CInt(bb1 / 3)
                                bg1 = CInt(bg1 / 3)
                                br1 = CInt(br1 / 3)
                            End If

                            ' Value(3) is read without a length check, so mode 3 needs at least
                            ' four entries in Value.
                            If Value(3) = 1 Then ba1 = pa       'Alphakanal nicht ändern

                        ' Mode 4 writes the average of the selected channels into blue, green and
                        ' red; red 200 and green 100 selected give 150, and no channel selected
                        ' gives 0.
                        Case 4
                            ba1 = pa
                            'Mittelwert festlegen
                            p = 0
                            bb2 = 0
                            If Value(1) = 1 Then
                                bb2 = bb2 + pr
                                p = p + 1
                            End If
                            If Value(2) = 1 Then
                                bb2 = bb2 + pg
                                p = p + 1
                            End If
                            If Value(3) = 1 Then
                                bb2 = bb2 + pb
                                p = p + 1
                            End If
                            If p > 0 Then bb2 = CInt(bb2 / p)
                            'Kanäle Abhängigkeit ersetzen
                            bb1 = bb2
                            bg1 = bb2
                            br1 = bb2
                        ' Mode 5 blends per mille: Value(1)=250 with pb=200 and tb=40 gives
                        ' 200*0.25 + 40*0.75 = 80.
                        Case 5
                            ba1 = pa
                            bb1 = CInt((pb / 1000) * Value(1) + (tb / 1000) * (1000 - Value(1)))
                            bg1 = CInt((pg / 1000) * Value(1) + (tg / 1000) * (1000 - Value(1)))
                            br1 = CInt((pr / 1000) * Value(1) + (tr / 1000) * (1000 - Value(1)))
                        ' Mode 6 thresholds the average of the selected channels against Value(4)
                        ' and sets each selected channel from the ARGB colour Value(5) below it or
                        ' Value(6) otherwise. Pixel (30,60,90) with all channels selected averages
                        ' 60, so with threshold 128 all channels and alpha come from Value(5).
                        Case 6
                            ba1 = pa
                            'Mittelwert festlegen
                            p = 0
                            bb2 = 0
                            If Value(1) = 1 Then
                                bb2 = bb2 + pr
                                p = p + 1
                            End If
                            If Value(2) = 1 Then
                                bb2 = bb2 + pg
                                p = p + 1
                            End If
                            If Value(3) = 1 Then
                                bb2 = bb2 + pb
                                p = p + 1
                            End If
                            If p > 0 Then bb2 = CInt(bb2 / p)

                            'Ergebnis aus Mittelwert ergibt
                            p = 0
                            If Value(1) = 1 Then
                                If bb2 < Value(4) Then
                                    br1 = System.Drawing.Color.FromArgb(Value(5)).R
                                    p = p + 1
                                Else
                                    br1 = System.Drawing.Color.FromArgb(Value(6)).R
                                End If
                            End If
                            If Value(2) = 1 Then
                                If bb2 < Value(4) Then
                                    bg1 = System.Drawing.Color.FromArgb(Value(5)).G
                                    p = p + 1
                                Else
                                    bg1 = System.Drawing.Color.FromArgb(Value(6)).G
                                End If
                            End If
                            If Value(3) = 1 Then
                                If bb2 < Value(4) Then
                                    bb1 = System.Drawing.Color.FromArgb(Value(5)).B
                                    p = p + 1
                                Else
                                    bb1 = System.Drawing.Color.FromArgb(Value(6)).B
                                End If
                            End If

                            ' p counts selected channels below the threshold; since all share one
                            ' average, it is nonzero only when the pixel is below and some channel
                            ' is selected, which picks Value(5)'s alpha.
                            If p > 0 Then
                                ba1 = System.Drawing.Color.FromArgb(Value(5)).A
                            Else
                                ba1 = System.Drawing.Color.FromArgb(Value(6)).A
                            End If

                        ' Mode 7 always produces opaque pixels.
                        Case 7
                            'Darken
                            ba1 = 255
                            If Value(1) = 0 Then
                                ' Darken: absolute difference to the second image, scaled by
                                ' strength p.
                                bb1 = Math.Abs(pb - tb)
                                bg1 = Math.Abs(pg - tg)
                                br1 = Math.Abs(pr - tr)

                                bb1 = CInt(bb1 * p)
                                bg1 = CInt(bg1 * p)
                                br1 = CInt(br1 * p)
                            Else
                                ' Glow: averages the pixel with the inverted second image, then
                                ' stretches contrast around 127. With p=2, pb=200 and tb=100:
                                ' 0.5*200 + 0.5*155 = 177.5, rounded to 178, and (178-127)*2+127 =
                                ' 229.
                                bb1 = CInt(pb * 0.5 + (255 - tb) * 0.5)
                                bg1 = CInt(pg * 0.5 + (255 - tg) * 0.5)
                                br1 = CInt(pr * 0.5 + (255 - tr) * 0.5)

                                bb1 = CInt(((bb1 - 127) * p) + 127)
                                bg1 = CInt(((bg1 - 127) * p) + 127)
                                br1 = CInt(((br1 - 127) * p) + 127)
                            End If

                        ' Mode 8 adds the second image per selected channel and caps at 255:
                        ' Value(1) alpha, (2) blue, (3) green, (4) red; red 200 plus 100 gives
                        ' 255.
                        Case 8
                            'Intensivieren
                            If Value(1) = 1 Then
                                ba1 = Math.Min(255, pa + ta)
                            Else
                                ba1 = pa
                            End If
                            If Value(2) = 1 Then
                                bb1 = Math.Min(255, pb + tb)
                            Else
                                bb1 = pb
                            End If
                            If Value(3) = 1 Then
                                bg1 = Math.Min(255, pg + tg)
                            Else
                                bg1 = pg
                            End If
                            If Value(4) = 1 Then
                                br1 = Math.Min(255, pr + tr)
                            Else
                                br1 = pr
                            End If
                    End Select

                    ' Clamped to 0..255 because Convert.ToByte throws on values outside that
                    ' range.
                    TempArray(pos + 0) = System.Convert.ToByte(Math.Max(Math.Min(bb1, 255), 0))
                    TempArray(pos + 1) = System.Convert.ToByte(Math.Max(Math.Min(bg1, 255), 0))
                    TempArray(pos + 2) = System.Convert.ToByte(Math.Max(Math.Min(br1, 255), 0))
                    ' Each mode sets ba1 from a byte, a Color.A, 255 or a sum capped at 255, so
                    ' CByte receives a value within range.
                    If nch = 4 Then TempArray(pos + 3) = CByte(ba1)
                Next
                ' Stops the row loop once the offset has passed the array end.
                If pos > ImgArraySize Then Exit For
            Next
            ' From the second pass on, ImgArray1 and TempArray are the same array, so later passes
            ' read pixels already rewritten in that pass.
            ImgArray1 = TempArray
        Next

        Return 0
    End Function
#End Region

#Region "ImageConverting"

    ''' <summary>
    ''' Returns a grayscale copy; the source bitmap is not changed. Formats other than 32bpp ARGB
    ''' and 24bpp RGB are first redrawn into 24bpp RGB. Each pixel gets the plain average of its
    ''' three colour bytes, e.g. 30, 60, 90 gives 60, and alpha is left as is.
    ''' </summary>
    Public Function GrayScaleImage(ByVal bmSrc As Bitmap) As Bitmap
        If bmSrc Is Nothing Then Return Nothing

        Dim pos As Integer, nch As Integer
        Dim br1 As Integer, bg1 As Integer, bb1 As Integer
        Dim tmp As Integer
        Dim bm2 As Bitmap
        Dim dataSrc As BitmapData
        Dim x As Integer, y As Integer

        'Kopie erzeugen
        bm2 = CType(bmSrc.Clone(), Bitmap)

        'prüfung
        If (bm2.PixelFormat <> PixelFormat.Format32bppArgb) And (bm2.PixelFormat <> PixelFormat.Format24bppRgb) Then
            'in 24bpp RGB umwandeln
            Dim bmNew As New Bitmap(bm2.Width, bm2.Height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmNew)
                g.DrawImage(bm2, New Point(0, 0))
            End Using
            bm2 = bmNew
        End If

        'Entsprechend lockBits
        dataSrc = bm2.LockBits(New Rectangle(0, 0, bm2.Width, bm2.Height), ImageLockMode.ReadWrite, bm2.PixelFormat)

        'Bytes pro Pixel bestimmen
        nch = 3
        If bm2.PixelFormat = PixelFormat.Format32bppArgb Then
            nch = 4
        End If

        For y = 0 To bm2.Height - 1                      'y-achse (zeilen)
            For x = 0 To bm2.Width - 1               'x-achse (bildpunkte "spalten")
                'Pixelposition in Array
                pos = y * dataSrc.Stride + x * nch

                br1 = System.Runtime.InteropServices.Marshal.ReadByte(dataSrc.Scan0, pos + 0)
                bg1 = System.Runtime.InteropServices.Marshal.ReadByte(dataSrc.Scan0, pos + 1)
                bb1 = System.Runtime.InteropServices.Marshal.ReadByte(dataSrc.Scan0, pos + 2)
                'Bestehende Manipulation
                tmp = CInt((br1 + bg1 + bb1) / 3)
                System.Runtime.InteropServices.Marshal.WriteByte(dataSrc.Scan0, pos + 0, CByte(tmp))
                System.Runtime.InteropServices.Marshal.WriteByte(dataSrc.Scan0, pos + 1, CByte(tmp))
                System.Runtime.InteropServices.Marshal.WriteByte(dataSrc.Scan0, pos + 2, CByte(tmp))
            Next
        Next

        ' Unlocking writes the changed bytes back into the bitmap before it is returned.
        bm2.UnlockBits(dataSrc)

        Return bm2
    End Function

#End Region

#Region "AlphaSetzen"

    ''' <summary>
    ''' Writes NewValue into the alpha byte of every pixel in place. Only Format32bppPArgb bitmaps
    ''' are handled; any other format or Nothing returns without change. The colour bytes are not
    ''' rescaled for the new alpha.
    ''' </summary>
    Public Sub SetAlphaValueToImage(ByRef bm32BppSrc As Bitmap, ByVal NewValue As Byte)
        Dim pos As Integer, nch As Integer
        Dim bm As Bitmap

        bm = bm32BppSrc
        If bm Is Nothing Then Exit Sub
        If bm.PixelFormat <> PixelFormat.Format32bppPArgb Then Exit Sub
        Dim data As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, bm.PixelFormat)

        nch = 4
        Dim x As Integer, y As Integer
        For y = 0 To bm.Height - 1
            For x = 0 To bm.Width - 1
                'Pixelposition in arr
                pos = y * data.Stride + x * nch
                ' Byte 3 of each 4-byte pixel is alpha in GDI+'s blue, green, red, alpha memory
                ' order.
                System.Runtime.InteropServices.Marshal.WriteByte(data.Scan0, pos + 3, NewValue)
            Next
        Next

        bm.UnlockBits(data)
    End Sub

#End Region

#Region "Bitmap <> ImageDataInfoStructure"

    ''' <summary>
    ''' Copies a bitmap's pixels into unmanaged memory as 24bpp RGB and records its size, stride,
    ''' byte length, source bytes per pixel and palette length. On an exception it shows a message
    ''' box and returns a zeroed structure, whose ImageMemoryIntPtr is zero.
    ''' </summary>
    Public Function Bitmap_To_ImageDataInfoStructure(ByVal bm As Bitmap) As ImageDataInfoStructure
        Dim imgInfoStruc As New ImageDataInfoStructure

        Try
            imgInfoStruc.ErrorNumberOfFunction = 1

            'Bitmap bzw. PixelFormat prüfen
            If bm IsNot Nothing AndAlso Not bm.Size.IsEmpty Then

                imgInfoStruc.ErrorNumberOfFunction = 2

                'Bytes pro Pixel Quelle berechnen
                imgInfoStruc.BitsPerPixelSource = BytesInPixelFormat(bm.PixelFormat)

                'PaletteLänge (nur bei 8bppIndexed)
                If bm.Palette IsNot Nothing AndAlso bm.Palette.Entries.Length > 0 Then
                    imgInfoStruc.PaletteLength = bm.Palette.Entries.Length
                End If

                'BitmapPixelFormat auf 24bppRgb setzen, damit immer 3 bpp vorliegen
                BitmapToNewPixelFormat(bm, PixelFormat.Format24bppRgb)

                'So können wir ab hier immer 3 annehmen
                imgInfoStruc.BitsPerPixelCurrent = BytesInPixelFormat(bm.PixelFormat)
            End If

            'Bildbereich in ByteArray umwandeln
            Dim ImageByteArray() As Byte = BitmapDataToArray(bm, bm.PixelFormat)

            imgInfoStruc.ErrorNumberOfFunction = 3

            'Pointer auf Memory: a copy in unmanaged memory, which the garbage collector neither
            'moves nor frees. The caller frees it with Marshal.FreeHGlobal once no bitmap made from
            'it is used.
            imgInfoStruc.ImageMemoryIntPtr = Marshal.AllocHGlobal(ImageByteArray.Length)
            Marshal.Copy(ImageByteArray, 0, imgInfoStruc.ImageMemoryIntPtr, ImageByteArray.Length)

            imgInfoStruc.ErrorNumberOfFunction = 4

            If ImageByteArray IsNot Nothing Then

                'Rest der Infos
                imgInfoStruc.ImageDataByteLenght = ImageByteArray.Length
                imgInfoStruc.ImageWidth = bm.Width
                imgInfoStruc.ImageHeight = bm.Height
                ' GDI+ pads rows to 4 bytes, as GetScanline does, so this stride matches the
                ' copied rows.
                imgInfoStruc.ImageStrideCurrent = GetScanline(bm.Size, bm.PixelFormat)

            End If

            imgInfoStruc.ErrorNumberOfFunction = 0

            Return imgInfoStruc

        Catch ex As Exception
            MsgBox("Error in modImaging:Bitmap_To_ImageDataInfoStructure: " & ex.Message)

        End Try

        ' Nothing in a function returning a structure yields the zeroed default value.
        Return Nothing

    End Function

    ''' <summary>
    ''' Wraps the structure's unmanaged memory in a Bitmap without copying, so the memory must stay
    ''' allocated as long as the bitmap is used. Empty data or a non-positive width or height gives
    ''' Nothing.
    ''' </summary>
    Public Function ImageDataInfoStructure_To_Bitmap(ByVal ImgInfo As ImageDataInfoStructure) As Bitmap
        Try
            'Rückgabe
            Dim bm As Bitmap = Nothing

            'Datenlänge und Bildabmessungen prüfen
            If ImgInfo.ImageDataByteLenght < 1 Or ImgInfo.ImageWidth <= 0 Or ImgInfo.ImageHeight <= 0 Then
                Return Nothing
            End If


            Dim bmHasBeenStretched As Boolean = False

            ' BitsPerPixelCurrent holds bytes, so 3 / 8 rounds to 0, which PixelFormatInBytes maps
            ' to Format24bppRgb through its Case Else, matching the 24bpp data.
            bm = New Bitmap(ImgInfo.ImageWidth, ImgInfo.ImageHeight, ImgInfo.ImageStrideCurrent, PixelFormatInBytes(CInt(ImgInfo.BitsPerPixelCurrent / 8)), ImgInfo.ImageMemoryIntPtr)

            Return bm

        Catch ex As Exception
            MsgBox("Error in modImaging:ImageDataInfoStructure_To_Bitmap: " & ex.Message)
        End Try

        Return Nothing

    End Function

#End Region

#Region "Blenden"

    ''' <summary>
    ''' Draws bmSrc2 onto bmSrc1 in place at its own pixel size at the top-left corner, with every
    ''' alpha value scaled by BlendPercent/100; 25 makes a fully opaque overlay pixel cover 25
    ''' percent. Returns bmSrc1 itself, or bmSrc1 unchanged when bmSrc2 is Nothing.
    ''' </summary>
    Public Function AlphaBlendPicture(ByVal bmSrc1 As Bitmap, ByVal bmSrc2 As Bitmap, ByVal BlendPercent As Single) As Bitmap
        If bmSrc1 Is Nothing Then Return Nothing
        If bmSrc2 Is Nothing Then Return bmSrc1

        Dim BlendRelation As Single = BlendPercent / 100

        ' Identity matrix except the alpha row, which multiplies source alpha by BlendRelation.
        Dim cm As New ColorMatrix(New Single()() _
        {New Single() {1, 0, 0, 0, 0},
         New Single() {0, 1, 0, 0, 0},
         New Single() {0, 0, 1, 0, 0},
         New Single() {0, 0, 0, BlendRelation, 0},
         New Single() {0, 0, 0, 0, 1}})

        Dim imageAttributes As New ImageAttributes()
        Using g As Graphics = Graphics.FromImage(bmSrc1)
            Dim bmDstRect As New Rectangle(0, 0, bmSrc2.Width, bmSrc2.Height)
            imageAttributes.SetColorMatrix(cm)
            g.DrawImage(bmSrc2, bmDstRect, 0, 0, bmSrc2.Width, bmSrc2.Height, GraphicsUnit.Pixel, imageAttributes)
        End Using
        imageAttributes.Dispose()
        Return bmSrc1
    End Function

#End Region

#Region "Rotation"

    ''' <summary>
    ''' Returns a new bitmap with bmSrc rotated about its centre, filled behind with BackGroundBrush
    ''' or mid-grey. An angle of 0 returns the same instance, not a copy. With AllowExpandImageSize
    ''' the target grows to the rotated bounding box, otherwise the source size is kept and corners
    ''' are cut off.
    ''' </summary>
    Public Function RotatePicture(ByVal bmSrc As Bitmap,
                                  ByVal Angle As Single,
                                  ByVal BackGroundBrush As TextureBrush,
                                  ByVal Interpolationmode As Drawing2D.InterpolationMode,
                                  ByVal AllowExpandImageSize As Boolean) As Bitmap
        If Angle = 0 Then Return bmSrc

        Dim myMatrix As New Drawing2D.Matrix
        Angle = MyTrimAngle(Angle)

        Dim bmDstRect As Rectangle = New Rectangle(0, 0, bmSrc.Width, bmSrc.Height)

        Dim bmNew As Bitmap
        If AllowExpandImageSize Then
            Dim FactorHeight As Single, FactorWidth As Single
            ' Converts degrees to radians for Sin and Cos.
            Dim w As Double = 0.017453292519943295 'Pi / 180
            ' FactorHeight becomes the new width: a 100x50 image at 90 degrees gives 50*1 + 100*0
            ' = 50 wide and 100 high; at 45 degrees both come to about 106.
            FactorHeight = CSng(System.Math.Abs(bmDstRect.Height * System.Math.Sin(Angle * w)) + System.Math.Abs(bmDstRect.Width * System.Math.Cos(Angle * w)))
            FactorWidth = CSng(System.Math.Abs(bmDstRect.Height * System.Math.Cos(Angle * w)) + System.Math.Abs(bmDstRect.Width * System.Math.Sin(Angle * w)))
            bmNew = New Bitmap(Math.Abs(CInt(FactorHeight)), Math.Abs(CInt(FactorWidth)), bmSrc.PixelFormat)
        Else
            bmNew = New Bitmap(bmSrc.Width, bmSrc.Height, bmSrc.PixelFormat)
        End If

        Dim bmDstCenter As New PointF(CSng(bmNew.Width / 2), CSng(bmNew.Height / 2))
        ' Centres the source in the target: 100x50 inside 106x106 starts at (3, 28).
        Dim rectTarget As Rectangle = New Rectangle(CInt((bmNew.Width - bmDstRect.Width) / 2), CInt((bmNew.Height - bmDstRect.Height) / 2), bmDstRect.Width, bmDstRect.Height)

        Using g As Graphics = Graphics.FromImage(bmNew)
            'Modus des Resizings
            g.InterpolationMode = Interpolationmode
            If BackGroundBrush IsNot Nothing Then
                g.FillRectangle(BackGroundBrush, New Rectangle(0, 0, bmNew.Width, bmNew.Height))
            Else
                g.Clear(Color.FromArgb(128, 128, 128))
            End If
            ' GDI+ rotates clockwise on screen for positive angles, about the centre of the new
            ' bitmap so the centred image turns in place.
            myMatrix.RotateAt(Angle, bmDstCenter)

            g.Transform = myMatrix
            g.DrawImage(bmSrc, rectTarget, bmDstRect, GraphicsUnit.Pixel)
        End Using

        Return bmNew

    End Function

    ''' <summary>
    ''' Brings the angle into 0..360 by whole turns: -90 gives 270, 450 gives 90, and 720 stops at
    ''' 360.
    ''' </summary>
    Private Function MyTrimAngle(ByVal Angle As Single) As Single
        While Angle > 360
            Angle -= 360
        End While
        While Angle < 0
            Angle += 360
        End While
        Return Angle
    End Function

#End Region

#Region "Image <> Image"

#Region "Capture Screen"

    ''' <summary>
    ''' Captures the whole desktop window; Image.FromHbitmap produces a Bitmap, so the cast holds.
    ''' </summary>
    Public Function CaptureScreen() As Bitmap
        Return CType(CaptureScreen(User32.GetDesktopWindow), Bitmap)
    End Function

    ''' <summary>
    ''' Captures the window and writes it to filename in the given format.
    ''' </summary>
    Public Sub CaptureScreen(ByVal handle As System.IntPtr, ByVal filename As String, ByVal format As System.Drawing.Imaging.ImageFormat)
        Dim img As Image = CaptureScreen(handle)
        img.Save(filename, format)
    End Sub

    ''' <summary>
    ''' Copies the window's current pixels: a memory DC and compatible bitmap take a BitBlt of the
    ''' window DC, the old bitmap is selected back before the memory DC is deleted, the window DC is
    ''' released, and the GDI bitmap is converted to a managed image and then deleted, since
    ''' FromHbitmap leaves the handle to the caller.
    ''' </summary>
    Public Function CaptureScreen(ByVal handle As System.IntPtr) As Image
        Dim hWndDC As IntPtr = User32.GetWindowDC(handle)
        Dim rect As User32.RECT = Nothing
        User32.GetWindowRect(handle, rect)

        ' Size comes from the window's screen rectangle, e.g. left 100 and right 900 give 800.
        Dim Width As Integer = rect.right - rect.left
        Dim Height As Integer = rect.bottom - rect.top

        Dim hMemDC As IntPtr = GDI32.CreateCompatibleDC(hWndDC)
        Dim hBMP As IntPtr = GDI32.CreateCompatibleBitmap(hWndDC, Width, Height)
        Dim hBMPOld As IntPtr = GDI32.SelectObject(hMemDC, hBMP)

        GDI32.BitBlt(hMemDC, 0, 0, Width, Height, hWndDC, 0, 0, GDI32.SRCCOPY)

        GDI32.SelectObject(hMemDC, hBMPOld)
        GDI32.DeleteDC(hMemDC)
        User32.ReleaseDC(handle, hWndDC)

        Dim result As Image = Image.FromHbitmap(hBMP)
        GDI32.DeleteObject(hBMP)
        Return result
    End Function

#End Region

#Region "Icons und Cursors"

    ''' <summary>
    ''' Builds an Icon from the bitmap's HICON; any exception, such as bm being Nothing, gives
    ''' Nothing.
    ''' </summary>
    Public Function IconFromBitmap(ByVal bm As Bitmap) As Icon
        Dim ico As Icon
        Try
            ico = Icon.FromHandle(bm.GetHicon)
        Catch ex As Exception
            ico = Nothing
        End Try
        Return ico
    End Function

    ''' <summary>
    ''' The cast to Bitmap sits outside the Try, so an Image that is not a Bitmap throws here
    ''' instead of returning Nothing.
    ''' </summary>
    Public Function IconFromBitmap(ByVal img As Image) As Icon
        Return IconFromBitmap(CType(img, Bitmap))
    End Function

    ''' <summary>
    ''' Returns a Cursor whose field named "handle" is set by reflection to the handle from
    ''' LoadCursorFromFile. A missing file gives Nothing; InvokeMember throws if Cursor has no such
    ''' field.
    ''' </summary>
    Public Function LoadCursor(ByVal FileName As String) As Cursor
        If Not File.Exists(FileName) Then Return Nothing
        Dim c As Cursor = New Cursor(FileName)
        Dim h As IntPtr = User32.LoadCursorFromFile(FileName)
        c.GetType().InvokeMember("handle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.SetField, Nothing, c, New Object() {h})
        Return c
    End Function

    ''' <summary>
    ''' Uses the 16x16 size.
    ''' </summary>
    Public Function ImageFromAssociatedFile(ByVal fi As FileInfo) As Bitmap
        Return ImageFromAssociatedFile(fi, New Size(16, 16))
    End Function


    ''' <summary>
    ''' Returns the shell's associated icon for the file scaled to ImageSize; on any failure the
    ''' blank bitmap of that size created first is returned.
    ''' </summary>
    Public Function ImageFromAssociatedFile(ByVal fi As FileInfo, ByVal ImageSize As Size) As Bitmap
        Dim bm As New Bitmap(ImageSize.Width, ImageSize.Height)
        Try
            bm = CType(Icon.ExtractAssociatedIcon(fi.FullName).ToBitmap.GetThumbnailImage(ImageSize.Width, ImageSize.Height, Nothing, IntPtr.Zero), Bitmap)
        Catch ex As Exception

        End Try
        Return bm
    End Function

#End Region

#Region "LoadBitmap from Disk"

    ''' <summary>
    ''' Returns a copy of the image file whose pixels no longer depend on the file, so the stream
    ''' can be closed and the file released. With WithDrawingMethode the image is drawn into a new
    ''' bitmap, with indexed formats raised to 32bpp ARGB because Graphics cannot draw into indexed
    ''' bitmaps; otherwise the Bitmap copy constructor is used. A missing file or any error gives
    ''' Nothing.
    ''' </summary>
    Public Function LoadBitmapWithoutLock(ByVal FileName As String, ByVal WithDrawingMethode As Boolean) As Bitmap
        If Not File.Exists(FileName) Then Return Nothing
        Dim bmSrc As Bitmap = Nothing, bmDst As Bitmap = Nothing
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
            bmSrc = New Bitmap(fs)
            'jetzt Bitmap Freigeben, um FileStream freizugeben
            If WithDrawingMethode Then
                Dim PixelFormat As PixelFormat = Drawing.Imaging.PixelFormat.Format32bppArgb
                If (bmSrc.PixelFormat And PixelFormat.Indexed) = 0 Then
                    PixelFormat = bmSrc.PixelFormat
                End If 'Indexed Formate vorübergehend anheben
                bmDst = New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat)

                Using g As Graphics = Graphics.FromImage(bmDst)
                    ' DrawImageUnscaled sizes by resolution, so when resolutions differ the image
                    ' is drawn with explicit pixel rectangles to keep the pixel size.
                    If bmSrc.HorizontalResolution = bmDst.HorizontalResolution And bmSrc.VerticalResolution = bmDst.VerticalResolution Then
                        g.DrawImageUnscaled(bmSrc, 0, 0)
                    Else
                        g.DrawImage(bmSrc, New Rectangle(0, 0, bmDst.Width, bmDst.Height), 0, 0, bmSrc.Width, bmSrc.Height, GraphicsUnit.Pixel)
                    End If
                End Using
                bmSrc.Dispose()
            Else
                ' The copy holds its own pixels, so the stream can be closed.
                bmDst = New Bitmap(bmSrc)
                bmSrc.Dispose()
            End If
        Catch ex As Exception

        Finally
            ' Runs in every path, so the file is released even after an error.
            If fs IsNot Nothing Then fs.Close()
        End Try
        Return bmDst
    End Function


    ''' <summary>
    ''' Fills a bitmap with a vertical gradient from Col1 at the top to Col2 at the bottom. -1
    ''' selects the defaults white and grey; since opaque white's ARGB value is also -1, passing
    ''' white for Col2 yields grey.
    ''' </summary>
    Public Function FarbVerlauf(ByVal ObjSize As Size, Optional ByVal Col1 As Int32 = -1, Optional ByVal Col2 As Int32 = -1) As Bitmap
        If Col1 = -1 Then Col1 = Color.White.ToArgb
        If Col2 = -1 Then Col2 = Color.Gray.ToArgb

        Dim bmSrc As Bitmap = New Drawing.Bitmap(ObjSize.Width, ObjSize.Height)
        Dim g = Graphics.FromImage(bmSrc)
        Dim rect As Rectangle = New Rectangle(0, 0, ObjSize.Width, ObjSize.Height)
        Dim Verlauf As Drawing.Drawing2D.LinearGradientBrush = New Drawing.Drawing2D.LinearGradientBrush(rect,
            Drawing.Color.FromArgb(Col1),
            Color.FromArgb(Col2),
            Drawing.Drawing2D.LinearGradientMode.Vertical)

        g.FillRectangle(Verlauf, rect)

        Return bmSrc
    End Function

#End Region

#Region "Save as JPG"


    ''' <summary>
    ''' Encodes Img as JPEG at QualityPercent into a new MemoryStream; values outside 0..100 become
    ''' 100. The stream is left positioned at its end after Save, so a reader must reset Position
    ''' first.
    ''' </summary>
    Public Function SaveJpg(ByVal Img As Drawing.Image, ByVal QualityPercent As Long) As MemoryStream
        If (QualityPercent < 0 Or QualityPercent > 100) Then
            QualityPercent = 100
        End If

        ' Quality is passed as a Long, which selects the 64-bit EncoderParameter constructor.
        Dim Einsteller As New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, QualityPercent)
        Dim Encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
        Dim EncoderParams As New EncoderParameters(1)
        EncoderParams.Param(0) = Einsteller

        Dim MSt As New MemoryStream
        Img.Save(MSt, Encoder, EncoderParams)

        Return MSt
    End Function

    ''' <summary>
    ''' Same encoding as the stream overload, written to FileName.
    ''' </summary>
    Public Sub SaveJpg(ByVal FileName As String, ByVal Img As Drawing.Image, ByVal QualityPercent As Long)
        If (QualityPercent < 0 Or QualityPercent > 100) Then
            QualityPercent = 100
        End If

        Dim Einsteller As New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, QualityPercent)
        Dim Encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
        Dim EncoderParams As New EncoderParameters(1)
        EncoderParams.Param(0) = Einsteller
        Img.Save(FileName, Encoder, EncoderParams)
    End Sub

    ''' <summary>
    ''' Linear search of the installed encoders by MIME type; Nothing when none matches.
    ''' </summary>
    Private Function GetEncoderInfo(ByVal MimeType As String) As ImageCodecInfo
        Dim j As Integer
        Dim Encoders() As ImageCodecInfo

        Encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To UBound(Encoders)
            If Encoders(j).MimeType = MimeType Then Return Encoders(j)
        Next

        Return Nothing
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' Scales both sides by Percent: 640x480 at 50 gives 320x240, and 5 pixels at 25 percent give
    ''' CInt(1.25) = 1.
    ''' </summary>
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single) As Bitmap
        Return CreateReScaledImage(SrcBm, Percent, False)
    End Function

    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single, ByVal QualityMode As Boolean) As Bitmap
        'QualityMode bei hohen Skalierungsfaktoren langsam
        If SrcBm Is Nothing Then Return Nothing

        Dim NewSize As Size
        NewSize = New Size
        NewSize.Width = CInt(SrcBm.Width / 100 * Percent)
        NewSize.Height = CInt(SrcBm.Height / 100 * Percent)

        Return CreateReScaledImage(SrcBm, NewSize, QualityMode)
    End Function

    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size) As Bitmap
        Return CreateReScaledImage(SrcBm, NewSize, False)
    End Function

    ''' <summary>
    ''' Draws SrcBm into a new bitmap of NewSize with the same pixel format; an equal size returns a
    ''' clone. QualityMode chooses bicubic with anti-aliasing, otherwise nearest neighbour.
    ''' </summary>
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size, ByVal QualityMode As Boolean) As Bitmap
        'QualityMode bei hohen Skalierungsfaktoren langsam
        If SrcBm Is Nothing Then Return Nothing

        If SrcBm.Size = NewSize Then Return CType(SrcBm.Clone, Bitmap)

        Dim bmSrc As Bitmap = SrcBm
        Dim bmDst As Bitmap
        Dim bmDstRect As Rectangle
        Dim bmSrcRect As Rectangle

        bmDst = New Bitmap(NewSize.Width, NewSize.Height, bmSrc.PixelFormat)
        Using g As Graphics = Graphics.FromImage(bmDst)
            'rects definieren
            bmSrcRect = New Rectangle(0, 0, bmSrc.Width, bmSrc.Height)
            bmDstRect = New Rectangle(0, 0, NewSize.Width, NewSize.Height)

            ' 1- oder 2 Pixelübertrag überlauf verhindern
            If bmDstRect.Width < 1 Then bmDstRect.Width = 1
            If bmDstRect.Height < 1 Then bmDstRect.Height = 1

            'Minimum 2 Pixel Höhe verlangen (Treiberfehler wird behoben)
            If bmSrcRect.Height <= 1 Then bmDstRect.Height *= 2
            If QualityMode Then
                'Modus des Resizings
                g.InterpolationMode = Drawing2D.InterpolationMode.Bicubic
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Else
                'Mit diesen Werten gehts am schnellsten
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                g.SmoothingMode = Drawing2D.SmoothingMode.None
            End If
            g.DrawImage(bmSrc, bmDstRect, bmSrcRect, GraphicsUnit.Pixel)
        End Using
        Return bmDst
    End Function

#End Region

#End Region

#Region "ImageMemory <> ImageData"

#Region "GetScanline und BytesInPixelFormat"

    ''' <summary>
    ''' Copies the pixels in the bitmap's own format.
    ''' </summary>
    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap) As Byte()
        Return BitmapDataToArray(bmSrc, bmSrc.PixelFormat)
    End Function

    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap, ByVal NeededDestinationPixelFormat As PixelFormat) As Byte()
        Dim DstStride As Integer
        Return BitmapDataToArray(bmSrc, NeededDestinationPixelFormat, DstStride)
    End Function

    ''' <summary>
    ''' Copies the raw pixel rows of bmSrc, converted to the requested format by drawing if needed,
    ''' into a top-down byte array and returns the row length through DstStride. The length is
    ''' height times stride including padding, e.g. 5 pixels wide at 24bpp and 2 rows give 16 * 2 =
    ''' 32 bytes. Nothing yields Nothing.
    ''' </summary>
    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap, ByVal NeededDestinationPixelFormat As PixelFormat, ByRef DstStride As Integer) As Byte()
        Dim ImgByteArray() As Byte = Nothing
        Dim ImgSize As Size
        Dim bytecount As Integer
        Dim lnStride As Integer
        Dim lConvertedBitmap As Bitmap = Nothing

        If bmSrc Is Nothing Then Return ImgByteArray

        'ImageSize sichern
        ImgSize = bmSrc.Size
        bytecount = BytesInPixelFormat(NeededDestinationPixelFormat)

        'ggf. FormatKonvertieren
        If NeededDestinationPixelFormat <> bmSrc.PixelFormat Then
            lConvertedBitmap = New Bitmap(ImgSize.Width, ImgSize.Height, NeededDestinationPixelFormat)
            Using g As Graphics = Graphics.FromImage(lConvertedBitmap)
                g.DrawImage(bmSrc, 0, 0)
            End Using
            bmSrc = lConvertedBitmap
        End If

        'Locking and unlocking bitmap memory
        Dim myBitmapData1 As BitmapData = bmSrc.LockBits(New Rectangle(0, 0, ImgSize.Width, ImgSize.Height), ImageLockMode.ReadOnly, NeededDestinationPixelFormat)

        'GetScanline
        lnStride = myBitmapData1.Stride()

        'Corrections for Stride < 0 (Reversed Line Order)
        If lnStride < 0 Then
            lnStride *= -1
            bytecount = ImgSize.Height * lnStride
            If bytecount > 0 Then
                ReDim ImgByteArray(bytecount - 1)
                Dim lnReverseOffset As Integer = 0
                For Y As Integer = 0 To ImgSize.Height - 1
                    ' Scan0 addresses the top row, and with a negative stride each following row
                    ' lies one stride lower in memory.
                    Dim lpBuffer As IntPtr = IntPtr.Add(myBitmapData1.Scan0, -lnReverseOffset)
                    Marshal.Copy(lpBuffer, ImgByteArray, Y * lnStride, lnStride)
                    lnReverseOffset += lnStride
                Next Y
            End If
        Else
            bytecount = ImgSize.Height * lnStride
            If bytecount > 0 Then
                ReDim ImgByteArray(bytecount - 1)
                Marshal.Copy(myBitmapData1.Scan0, ImgByteArray, 0, ImgByteArray.Length)
            End If
        End If

        bmSrc.UnlockBits(myBitmapData1)
        ' DstStride receives the positive stride, matching the array's row layout.
        DstStride = lnStride

        If lConvertedBitmap IsNot Nothing Then
            lConvertedBitmap = Nothing
        End If


        Return ImgByteArray
    End Function

    ''' <summary>
    ''' Row length for a bitmap's size and format; Nothing gives 0.
    ''' </summary>
    Public Function GetScanline(ByVal bm As Bitmap) As Integer
        If bm Is Nothing Then Return 0
        Return GetScanline(bm.Size, bm.PixelFormat)
    End Function

    ''' <summary>
    ''' Width times bytes per pixel, rounded up to a multiple of 4: width 5 at 24bpp gives 15 + 1 =
    ''' 16, width 4 gives 12.
    ''' </summary>
    Public Function GetScanline(ByVal ImgSize As Size, ByVal PixelFormat As PixelFormat) As Integer
        Dim lnStride As Integer
        Dim Channels As Integer

        'Channels berechnen
        Channels = BytesInPixelFormat(PixelFormat)

        If (ImgSize.Width * Channels) Mod 4 = 0 Then
            lnStride = ImgSize.Width * Channels

        Else
            lnStride = (ImgSize.Width * Channels) + (4 - (ImgSize.Width * Channels) Mod 4)
        End If

        Return lnStride
    End Function

#Region "protected only function"

    ''' <summary>
    ''' Creates a bitmap of ImageSize and copies height times stride bytes from ArrSrc into it, so
    ''' the array must use GDI+'s padded row layout as produced by BitmapDataToArray. A shorter
    ''' array leaves the bitmap's initial content.
    ''' </summary>
    Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat) As Bitmap
        Dim Channels As Integer
        Dim bmp As Bitmap = Nothing
        If ArrSrc Is Nothing Then Return bmp
        'ImageSize sichern
        Dim ImgSize As Size = ImageSize
        bmp = New Bitmap(ImgSize.Width, ImgSize.Height, SourceArrayPixelFormat)
        'Bytes pro Pixel berechnen
        Channels = BytesInPixelFormat(SourceArrayPixelFormat)

        'Bitmapdata sperren
        Dim myBitmapData As BitmapData = bmp.LockBits(New Rectangle(0, 0, ImgSize.Width, ImgSize.Height), ImageLockMode.WriteOnly, SourceArrayPixelFormat)
        Dim Stride = GetScanline(ImgSize, SourceArrayPixelFormat)

        Dim bytecount As Integer = ImgSize.Height * myBitmapData.Stride

        'Array > ImageData
        If ArrSrc.Length >= bytecount Then
            Runtime.InteropServices.Marshal.Copy(ArrSrc, 0, myBitmapData.Scan0, bytecount)
        End If

        bmp.UnlockBits(myBitmapData)

        Return bmp
    End Function

#End Region

#End Region


    ''' <summary>
    ''' The memory management as well is available as WPS and WPF version.
    ''' Therefore modImaging is able to turn Strings to Bitmaps.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Function StringToBitmap(value As String) As Bitmap
        If value Is Nothing Then Return Nothing
        ' A string starting with "ERROR" is treated as no image.
        If value.StartsWith("ERROR") Then Return Nothing

        Dim Bmp As Bitmap = Nothing

        Try
            Dim arr() As Byte = Nothing

            ' Base64 is tried first; if decoding fails, the string's UTF-16 bytes are used
            ' instead.
            Try
                arr = Convert.FromBase64String(value)
            Catch ex As Exception
            End Try


            If (arr Is Nothing) Then
                arr = System.Text.Encoding.Unicode.GetBytes(value.ToCharArray())
            End If

            If arr IsNot Nothing AndAlso arr.Length > 0 Then
                ' The bytes are parsed as an encoded image file by Image.FromStream; any failure
                ' leaves Bmp as Nothing.
                Bmp = ArrayToBitmap(arr)
            End If
        Catch ex2 As Exception

        End Try

        Return Bmp

    End Function


    ''' <summary>
    ''' The memory management as well is available as WPS and WPF version.
    ''' Therefore modImaging is able to turn Bitmaps to Strings to Bitmap.
    ''' </summary>
    ''' <param name="bm"></param>
    ''' <returns></returns>
    Public Function BitmapToString(ByVal bm As Bitmap) As String
        ' Encodes bm as a BMP and Base64-encodes those bytes, not their UTF-16 text, which would
        ' replace pairs that are no valid UTF-16. StringToBitmap reverses this. Any error gives Nothing.
        If bm Is Nothing Then Return Nothing

        Dim ImgByteArray() As Byte = Nothing
        Dim str As String = Nothing

        Try
            ' BMP is lossless, so the pixels round-trip exactly through StringToBitmap.
            ImgByteArray = BitmapToArray(bm, ImageFormat.Bmp)
            str = Convert.ToBase64String(ImgByteArray)

        Catch ex As Exception

        End Try

        Return str

    End Function


    ''' <summary>
    ''' Holds the pin of an array whose memory a bitmap from ArrayToBitmapData uses, and frees it
    ''' once that bitmap has been collected.
    ''' </summary>
    Private NotInheritable Class PinnedArray
        Public Handle As GCHandle
        ''' <summary>
        ''' Runs when the PinnedArray is collected, which the weak table allows only after its
        ''' bitmap is unreachable, releasing the pin.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Handle.Free()
        End Sub
    End Class
    ''' <summary>
    ''' A ConditionalWeakTable keeps each value alive as long as its key bitmap is reachable without
    ''' keeping the bitmap itself alive.
    ''' </summary>
    Private ReadOnly PinnedArrays As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Bitmap, PinnedArray)

    ''' <summary>
    ''' With MakeACopy False the bitmap uses the pinned array's memory directly, so pixel writes
    ''' through the bitmap change ArrSrc, and Stride must describe the array's row layout. With
    ''' MakeACopy True the copying overload is used and Stride is ignored.
    ''' </summary>
    Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat, ByVal Stride As Integer, ByVal MakeACopy As Boolean) As Bitmap
        If MakeACopy Then Return ArrayToBitmapData(ArrSrc, ImageSize, SourceArrayPixelFormat)

        Dim bmp As Bitmap = Nothing
        'Zeiger auf Speicherbereich (fixieren)
        Dim gch As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(ArrSrc, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim ptr As IntPtr = gch.AddrOfPinnedObject
        'Bitmap erzeugen
        bmp = New Bitmap(ImageSize.Width, ImageSize.Height, Stride, SourceArrayPixelFormat, ptr)
        ' The bitmap uses the array's memory, so the pin lasts until the bitmap is collected.
        PinnedArrays.Add(bmp, New PinnedArray With {.Handle = gch})
        Return bmp
    End Function


    Public Function BytesInPixelFormat(ByVal bm As Bitmap) As Integer
        If bm Is Nothing Then Return 0
        Return BytesInPixelFormat(bm.PixelFormat)
    End Function

    ''' <summary>
    ''' Maps a pixel format to bytes per pixel. Listed formats are explicit; others are matched by
    ''' digits in the enum name, with later tests winning: Format48bppRgb contains both "8" and "48"
    ''' and gives 6, Format64bppArgb gives 8, and Format1bppIndexed matches nothing and falls back
    ''' to 3.
    ''' </summary>
    Public Function BytesInPixelFormat(ByVal PixelFormat As PixelFormat) As Integer
        Dim nch As Integer = 0

        If nch = 0 Then
            Select Case PixelFormat
                Case System.Drawing.Imaging.PixelFormat.Format8bppIndexed
                    nch = 1
                Case System.Drawing.Imaging.PixelFormat.Format24bppRgb
                    nch = 3
                Case System.Drawing.Imaging.PixelFormat.Format32bppArgb
                    nch = 4
                Case System.Drawing.Imaging.PixelFormat.Format32bppRgb
                    nch = 4
                Case Else
                    Dim st As String = PixelFormat.ToString
                    st = st.ToLower
                    If (st.Contains("8")) Then nch = 1
                    If (st.Contains("16")) Then nch = 2
                    If (st.Contains("24")) Then nch = 3
                    If (st.Contains("32")) Then nch = 4
                    If (st.Contains("48")) Then nch = 6
                    If (st.Contains("64")) Then nch = 8
                    If nch = 0 Then nch = 3
            End Select
        End If

        Return nch
    End Function

    ''' <summary>
    ''' Inverse of BytesInPixelFormat for 1, 3 and 4 bytes; any other count yields 24bpp RGB.
    ''' </summary>
    Public Function PixelFormatInBytes(ByVal Bytes As Integer) As PixelFormat
        Dim PixelFormat As PixelFormat
        Select Case Bytes
            Case 1
                PixelFormat = System.Drawing.Imaging.PixelFormat.Format8bppIndexed
            Case 3
                PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb
            Case 4
                PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb
            Case Else
                PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb
        End Select
        Return PixelFormat
    End Function

    ''' <summary>
    ''' Replaces the caller's reference with a copy in DstPixelFormat drawn pixel for pixel; Nothing
    ''' or an equal format leaves it untouched.
    ''' </summary>
    Public Sub BitmapToNewPixelFormat(ByRef bm As Bitmap, ByVal DstPixelFormat As PixelFormat)
        If bm Is Nothing Then Exit Sub
        If bm.PixelFormat = DstPixelFormat Then Exit Sub

        Dim bmT As Bitmap = New Bitmap(bm.Width, bm.Height, DstPixelFormat)
        Dim bmOld As Bitmap
        Using g As Graphics = Graphics.FromImage(bmT)
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor ' Low quality (and faster)
            ' Explicit pixel rectangles keep the size independent of the bitmap resolutions.
            g.DrawImage(bm, New Rectangle(0, 0, bmT.Width, bmT.Height), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
        End Using
        bmOld = bm
        bm = bmT
    End Sub

#End Region

#Region "Cast Array > Bmp, Bmp > Array"

    ''' <summary>
    ''' Returns the encoded file bytes in ImageFormat, not raw pixel rows like BitmapDataToArray.
    ''' </summary>
    Public Function BitmapToArray(ByVal Bm As Bitmap, ByVal ImageFormat As ImageFormat) As Byte()
        If Bm Is Nothing Then Return Nothing

        Dim s As New MemoryStream
        Bm.Save(s, ImageFormat)
        Return (s.ToArray)
    End Function

    Public Function ArrayToBitmap(ByVal B As Byte()) As Bitmap
        ' GDI+ needs the stream open for the image's lifetime; the MemoryStream is not disposed
        ' here and stays with the bitmap.
        Return CType(Image.FromStream(New MemoryStream(B)), Bitmap)
    End Function

#End Region


End Module
End Namespace
