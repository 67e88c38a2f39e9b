' Renders a RichTextBox's formatted text into a Bitmap, with its own word wrapping and per-line
' alignment. It also converts values to and from compact strings, and provides small helpers for
' dictionaries, finding controls by name, cloning objects, fading forms and searching control
' trees. Rendering runs the same character walk twice: the first pass inserts line breaks, and the
' second pass draws the wrapped text. TypeToString and StringToType use matching formats. Parts of
' one composite value are joined with ";", and list items and dictionary entries are separated by
' "|". This lets values written by one be read back by the other.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Runtime.Serialization
Imports System.Drawing
Imports System.ComponentModel
Imports INPUT___CameraCapture_WPF.TB.Math

Namespace TB.Controls
    Public Module modControls


#Region " Rich Text Box Drawing Algorithm "

        ''' <summary>
        ''' Convenience overload. Because Nothing is passed for the dummy box, the main overload
        ''' creates its own dummy and disposes it at the end. The two line counts are written only
        ''' into temporaries here.
        ''' </summary>
        Public Sub RichTextBoxToBitmap(
         ByVal RtbBase As RichTextBox,
         ByRef bm As Bitmap)
            RichTextBoxToBitmap(RtbBase, bm, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Draws onto bm in place. If the caller supplies RtbDummy, its Rtf is overwritten and ends
        ''' up holding the text with the inserted wrap breaks. LineCountBefore receives the number
        ''' of lines before wrapping, and LineCountAfter the number after. The whole walk is
        ''' repeated in two passes, measuring then drawing. Within each pass, every line is also
        ''' traversed twice: once to measure its width and once to act on it.
        ''' </summary>
        Public Sub RichTextBoxToBitmap(
         ByVal RtbBase As RichTextBox,
         ByRef bm As Bitmap,
         ByVal RtbDummy As RichTextBox,
         ByRef LineCountBefore As Integer,
         ByRef LineCountAfter As Integer)

            Dim sizeOfText As SizeF

            ' l: Current font
            ' m: Current color
            Dim l As Font, m As Color

            ' y: Current y
            ' x: Current x
            Dim y As Single, x As Single

            Dim texts As String

            Dim sFormat As StringFormat = New StringFormat(StringFormat.GenericTypographic)
            Dim b As SolidBrush = New SolidBrush(Color.Empty)
            ' Recorded before the Nothing check below replaces the argument, so that only a dummy
            ' created here is disposed when the method finishes.
            Dim ownDummy As Boolean = RtbDummy Is Nothing

            Dim charRangeLen As Integer
            Dim charRangeNo As Integer

            Dim chrNo As Integer, chLn As Integer

            ' Left margin for the first character of every line. It is also subtracted from the
            ' right edge in the wrap test.
            Dim OffSetX As Integer = 2
            Dim OffSetH As Single = 0.0F

            Dim charIndex As Integer
            Dim lines As List(Of String) = New List(Of String)
            Dim tline As String
            Dim chrIndex As Integer

            Dim pt As PointF, Allign As Boolean
            Dim crPos As PointF

            Dim aLign As HorizontalAlignment

            ' False during the first pass, which measures and inserts wrap breaks into RtbDummy.
            ' True during the second pass, which draws the wrapped text.
            Dim ProcessCalcSize As Boolean = False

            Dim Translation As PointF

            ' Get a shallow copy of the Document
            Dim RtbCopy As RichTextBox = New RichTextBox()
            ' Lines are split on a bare line feed, and wrap breaks are inserted as a bare line
            ' feed, so carriage returns are removed from the copy first.
            Dim crLf As String = vbLf

            ' Working on a copy means the selection changes and character removals below never
            ' touch the caller's RichTextBox.
            RtbCopy.Rtf = RtbBase.Rtf
            If RtbDummy Is Nothing Then RtbDummy = New RichTextBox

            ' Counts the line feeds already inserted into RtbDummy. An index in RtbCopy plus this
            ' count gives the same character's index in RtbDummy.
            Dim cummulatedMove As Integer = 0

            ' The upper bound is evaluated once, but removing characters shortens the text, so the
            ' extra length check keeps Substring inside the current text.
            For sar As Integer = 0 To RtbCopy.TextLength - 1
                If sar < RtbCopy.TextLength AndAlso RtbCopy.Text.Substring(sar, 1) = vbCr Then
                    RtbCopy.SelectionStart = sar
                    RtbCopy.SelectionLength = 1
                    RtbCopy.SelectedText = String.Empty
                    ' Stepping back re-examines this index, because the next character has just
                    ' shifted into it.
                    sar = sar - 1
                End If
            Next

            ' GenericTypographic adds no padding, so single-character widths sum to the line
            ' width. MeasureTrailingSpaces gives a lone space a nonzero width.
            sFormat.Dispose()
            sFormat = StringFormat.GenericTypographic
            sFormat.Trimming = StringTrimming.None
            sFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

            ' Wrap breaks go into RtbDummy rather than RtbCopy, so that RtbCopy's indexes stay
            ' aligned with the lines being walked during the first pass.
            RtbDummy.Rtf = RtbCopy.Rtf

            Using g As Graphics = Graphics.FromImage(bm)
                ' start line height
                ' draw AntiAliased
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
' Top of a pass. The second pass jumps back here after RtbCopy has been reloaded with the wrapped
' text.
again:
                lines.Clear()
                lines.AddRange(RtbCopy.Text.Split(crLf))
                ' The first pass records the original line count and the second pass records the
                ' count after wrapping.
                If ProcessCalcSize Then LineCountAfter = lines.Count Else LineCountBefore = lines.Count
                x = OffSetX
                y = 2.0F
                chrIndex = 0
                For chLn = 0 To lines.Count - 1
                    ' The appended space stands in for the line feed that ended the line. Counting
                    ' it moves chrIndex past the separator, so the next line's first character
                    ' lines up with the selection index.
                    tline = String.Concat(lines(chLn), " ")
                    ' Remembers where the line started, so the second traversal of the same line
                    ' begins from the same point.
                    Translation = New PointF(x, y)
                    Dim xTmp As Single = x
                    Dim wordW As Single = 0
                    Allign = False
                    ' char trvsl
Nxt:
                    ' Every character is selected in RtbCopy so its font, color and alignment can
                    ' be read. Measuring and drawing happen one character at a time with that
                    ' formatting.
                    For chrNo = 0 To tline.Length - 1
                        RtbCopy.SelectionStart = chrIndex
                        RtbCopy.SelectionLength = 1
                        aLign = RtbCopy.SelectionAlignment
                        texts = RtbCopy.SelectedText
                        l = RtbCopy.SelectionFont
                        m = RtbCopy.SelectionColor
                        b.Color = m
                        charRangeLen = 0
                        charRangeNo = 0
                        pt = g.MeasureString(texts, l, bm.Size, sFormat, charRangeNo, charRangeLen).ToPointF
                        sizeOfText = New SizeF(pt.X, pt.Y)
                        ' Only while drawing, a lone space gets Chr(8) appended before DrawString.
                        ' The width added to x was already measured from the plain space, so the
                        ' layout does not change.
                        If ProcessCalcSize = True Then
                            If texts = " " Then
                                texts = texts & Chr(8)
                            End If
                        End If
                        ' Text is drawn only on the second traversal of a line in the drawing
                        ' pass, shifted by the alignment offset crPos.
                        If Allign And ProcessCalcSize = True Then
                            g.DrawString(texts, l, b, crPos.X + x, crPos.Y + y, sFormat)
                        End If
                        x += sizeOfText.Width
                        ' Wrapping is decided only on the first traversal of each line during the
                        ' measuring pass. wordW is the width since the last space, which is the
                        ' width of the word that will move down.
                        If Not Allign And Not ProcessCalcSize = True Then
                            xTmp += sizeOfText.Width
                            wordW += sizeOfText.Width
                            ' With bm.Width 100 and OffSetX 2, a break is inserted as soon as the
                            ' running width passes 97.
                            If (xTmp > bm.Width - 1 - OffSetX) Then
                                ' Translates the RtbCopy index to RtbDummy by adding the line
                                ' feeds already inserted there.
                                RtbDummy.SelectionStart = chrIndex + cummulatedMove
                                Dim s1 As Integer = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
                                Dim s2 As Integer = RtbDummy.Text.LastIndexOf(Chr(8), RtbDummy.SelectionStart - 1)
                                Dim s3 As Integer = RtbDummy.Text.LastIndexOf(ControlChars.Cr, RtbDummy.SelectionStart - 1)
                                Dim s4 As Integer = RtbDummy.Text.LastIndexOf(ControlChars.Lf, RtbDummy.SelectionStart - 1)
                                ' Wraps at the nearest earlier space, Chr(8) or carriage return
                                ' on the same line, so a whole word moves to the next line. If
                                ' none is found, the selection stays at the overflowing character
                                ' and the break goes right before it.
                                charIndex = System.Math.Max(s1, System.Math.Max(s2, s3))
                                ' A space found before the last line feed belongs to an earlier
                                ' line, so it is discarded and the break goes at the overflowing
                                ' character instead.
                                If charIndex < s4 Then charIndex = -1
                                If (charIndex > -1) Then
                                    RtbDummy.SelectionStart = charIndex + 1
                                Else
                                    charIndex = 0
                                    wordW = sizeOfText.Width
                                End If
                                RtbDummy.SelectedText = crLf
                                cummulatedMove += crLf.Length
                                ' The new line already holds the moved word. For a 30-pixel word,
                                ' measuring restarts at 2 + 1 + 30 = 33.
                                xTmp = OffSetX + 1 + wordW
                            End If
                            If texts = " " Then wordW = 0
                        End If
                        OffSetH = System.Math.Max(OffSetH, sizeOfText.Height)
                        chrIndex += 1
                    Next
                    ' The first traversal has now measured the whole line. The alignment read from
                    ' its last selected character chooses the horizontal offset, and chrIndex is
                    ' rewound so the same characters are walked again.
                    If Not Allign Then
                        chrIndex -= tline.Length
                        Select Case aLign
                            Case HorizontalAlignment.Left
                                crPos = New PointF(0, 0)
                            Case HorizontalAlignment.Center
                                ' Centering example: with bm.Width 200 and a measured line of 80,
                                ' crPos.X is 60, so drawing starts at 60 plus the left margin.
                                crPos = New PointF((bm.Width - (x - Translation.X)) / 2, 0)
                            Case HorizontalAlignment.Right
                                crPos = New PointF(bm.Width - (x - Translation.X), 0)
                        End Select

                        Allign = True

                        ' Restores the line's starting point before the second traversal, which
                        ' draws during the drawing pass.
                        y = Translation.Y
                        x = Translation.X
                        GoTo Nxt
                    End If
                    chrIndex += 1
                    chrIndex -= 1
                    ' The line advance uses the height of the last character measured on the line,
                    ' which is the appended separator.
                    OffSetH = sizeOfText.Height
                    x = OffSetX
                    y += OffSetH
                Next
                ' After the drawing pass, the brush, the copy and any dummy created here are
                ' disposed.
                If ProcessCalcSize Then
                    b.Dispose()
                    RtbCopy.Dispose()
                    If ownDummy Then RtbDummy.Dispose()
                    Exit Sub
                Else

                    ProcessCalcSize = True
                    lines.Clear()
                    ' Reloading the copy with the wrapped RTF means the second pass splits on the
                    ' inserted line feeds, so each wrapped segment is walked as a line of its own.
                    RtbCopy.Rtf = RtbDummy.Rtf
                    GoTo again
                End If
            End Using
        End Sub


#End Region


#Region " Conversions "


        ''' <summary>
        ''' Turns a value into a compact invariant-style string, choosing the format by the runtime
        ''' type's short Name. Composite values recurse, so nested points, colors and list items use
        ''' the same rules. Nothing becomes an empty string, and an unmatched type falls back to
        ''' ToString.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Function TypeToString(ByVal Src As Object) As String

            Dim myString As String = String.Empty

            If Src Is Nothing Then Return String.Empty

            ' An enum is written as its underlying number, for example a member with value 2
            ' becomes "2".
            If Src.GetType.IsEnum Then
                Src = Convert.ChangeType(Src, System.Enum.GetUnderlyingType(Src.GetType()))
            End If

            Dim typeName As String = Src.GetType().Name

            If Src.GetType().IsGenericType AndAlso Src.GetType().GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then

                typeName = Src.GetType().GetGenericArguments()(0).Name

            End If

            Select Case typeName

                Case GetType(String).Name

                    myString = CStr(Src)

                Case GetType(Boolean).Name

                    ' Booleans are written as "1" and "0" rather than True and False.
                    If CBool(Src) Then myString = "1" Else myString = "0"

                Case GetType(Byte).Name

                    myString = CByte(Src).ToString("0")

                Case GetType(Integer).Name

                    myString = CInt(Src).ToString("0")

                Case GetType(Long).Name

                    myString = CLng(Src).ToString("0")

                Case GetType(Single).Name

                    ' The "r" format keeps full precision. Whatever modMath.DecimalPoint() returns
                    ' is then replaced by a period, so a value written as "1,5" becomes "1.5".
                    myString = CSng(Src).ToString("r").Replace(modMath.DecimalPoint(), ".")
                    If myString.Length = 0 Then myString = "0"

                Case GetType(Double).Name

                    myString = CDbl(Src).ToString("r").Replace(modMath.DecimalPoint(), ".")

                Case GetType(Point).Name
                    Dim pt As Point = CType(Src, Point)
                    myString = String.Format("{0:0};{1:0}", pt.X, pt.Y)

                Case GetType(PointF).Name

                    Dim pt As PointF = CType(Src, PointF)
                    ' Each coordinate goes through the Single or Double case, so PointF parts get
                    ' the same period handling.
                    myString = TypeToString(pt.X) & ";" & TypeToString(pt.Y)

                Case GetType(Rectangle).Name

                    Dim RC As Rectangle = CType(Src, Rectangle)
                    ' The trailing ";" makes Split yield five parts. StringToType only requires at
                    ' least four, so the value still reads back.
                    myString = String.Format("{0:0};{1:0};{2:0};{3:0};", RC.X, RC.Y, RC.Width, RC.Height)

                Case GetType(RectangleF).Name

                    Dim RC As RectangleF = CType(Src, RectangleF)
                    ' These fixed-decimal formats use the current culture and do not get the
                    ' period substitution used for Single and Double.
                    myString = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};", RC.X, RC.Y, RC.Width, RC.Height)

                Case GetType(Size).Name

                    Dim SZ As Size = CType(Src, Size)
                    myString = String.Format("{0:0};{1:0}", SZ.Width, SZ.Height)

                Case GetType(SizeF).Name

                    Dim SZ As SizeF = CType(Src, SizeF)
                    myString = String.Format("{0:0.00000000};{1:0.00000000}", SZ.Width, SZ.Height)

                Case GetType(IntPtr).Name

                    Dim handle As IntPtr = CType(Src, IntPtr)
                    myString = handle.ToInt64().ToString("0")

                Case GetType(Color).Name

                    Dim col As Color = CType(Src, Color)
                    ' A color is stored as one signed ARGB integer. StringToType reads this
                    ' single-number form in its last color branch.
                    myString = col.ToArgb.ToString("0")

                Case GetType(Date).Name

                    ' Dates and TimeSpans are stored as their tick counts, which StringToType
                    ' parses back with Long.TryParse.
                    myString = CDate(Src).Ticks.ToString("0")

                Case GetType(System.TimeSpan).Name

                    Dim tm As System.TimeSpan = CType(Src, System.TimeSpan)
                    myString = tm.Ticks.ToString("0")

                Case GetType(System.IO.FileInfo).Name

                    Dim fi As System.IO.FileInfo = DirectCast(Src, System.IO.FileInfo)
                    myString = fi.FullName

                Case GetType(System.IO.DirectoryInfo).Name

                    Dim fi As System.IO.DirectoryInfo = DirectCast(Src, System.IO.DirectoryInfo)
                    myString = fi.FullName

                Case GetType(Char).Name

                    ' A Char is stored as its numeric code, not as the character itself.
                    myString = AscW(CChar(Src)).ToString("0")

                Case GetType(GraphicsPath).Name
                    Dim lstPts As New List(Of String)
                    ' Every path point becomes "x;y" and the pairs are joined with ";", giving a
                    ' flat x;y;x;y list. Point types are not stored, so StringToType rebuilds the
                    ' path from lines only.
                    For Each pt As PointF In DirectCast(Src, GraphicsPath).PathPoints
                        lstPts.Add(TypeToString(pt))
                    Next
                    myString = String.Join(";", lstPts.ToArray)

                Case Else

                    ' Each element is followed by "|", so the result ends with "|". StringToType
                    ' splits with RemoveEmptyEntries, which absorbs that trailing separator.
                    If TypeOf Src Is IList Then

                        Dim L As IList = CType(Src, IList)

                        Dim o(L.Count - 1) As Object
                        L.CopyTo(o, 0)
                        For Each oo In o

                            myString &= TypeToString(oo) & "|"

                        Next


                    ElseIf TypeOf Src Is IDictionary Then

                        ' Written as key|value| for each entry. Only Dictionary(Of String, Object)
                        ' is expanded; other dictionaries fall back to ToString.
                        If TypeOf Src Is Generic.Dictionary(Of String, Object) Then

                            Dim tmpDic As Dictionary(Of String, Object) = CType(Src, Dictionary(Of String, Object))

                            For Each oo As String In tmpDic.Keys
                                Dim val = tmpDic.Item(oo)
                                myString &= oo & "|" & TypeToString(val) & "|"
                            Next

                        Else

                            myString = Src.ToString

                        End If

                    ElseIf TypeOf Src Is Pen Then

                        Dim p As Pen = CType(Src, Pen)
                        ' Produces color;width;dashstyle, which is the order StringToType's Pen
                        ' branch reads.
                        myString = TypeToString(p.Color) & ";" & TypeToString(p.Width) & ";" & TypeToString(CInt(p.DashStyle))


                    ElseIf TypeOf Src Is SolidBrush Then

                        myString = TypeToString(CType(Src, SolidBrush).Color)


                    Else
                        myString = Src.ToString
                    End If

            End Select

            Return myString

        End Function

        ''' <summary>
        ''' Converts by target type alone. DstObj starts as a plain Object, so lists, dictionaries,
        ''' pens, brushes and enums fall through to Nothing here.
        ''' </summary>
        Public Function StringToType(Src As String, DestinationType As Type) As Object

            Return StringToType(Src, CType(Nothing, Object), DestinationType)

        End Function

        ''' <summary>
        ''' Uses the runtime type of an existing instance as the target. The instance matters in the
        ''' Case Else branches, and the result is also written back through the ByRef argument.
        ''' </summary>
        Public Function StringToType(ByVal Src As String, ByRef DstObj As Object) As Object

            ' Try to convert the string value to DstObj
            '  as DstObj is already instantiated here.

            If DstObj Is Nothing Then Return Nothing

            Dim MyType As Type = DstObj.GetType()

            Return StringToType(Src, DstObj, MyType)

        End Function


        ''' <summary>
        ''' Shared worker for both public overloads. It parses Src according to DestinationType's
        ''' short Name. For branches whose input does not fit, DstObj keeps what it held on entry.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Private Function StringToType(ByVal Src As String,
                                      ByRef DstObj As Object,
                                      ByVal DestinationType As Type) As Object

            Dim ConvertingFromString As Boolean = False
            Dim Imperial As Boolean

            If Src Is Nothing Then Return Nothing
            ' Replaces Nothing with a plain Object, so the type tests in Case Else can run without
            ' a null check and end in Nothing.
            If DstObj Is Nothing Then DstObj = New Object

            ' Always True here, and passed to modMath.myVal for the geometry parts. The scalar
            ' branches pass False instead.
            Imperial = True

            Dim typeName As String = DestinationType.Name

            ' A Nullable(Of T) target is parsed as its inner T.
            If DestinationType.IsGenericType AndAlso DestinationType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then

                typeName = DestinationType.GetGenericArguments()(0).Name

            End If

            Select Case typeName

                Case GetType(String).Name

                    DstObj = Src

                Case GetType(Boolean).Name

                    DstObj = modMath.BooleanConverter(Src)

                Case GetType(Byte).Name

                    ' The floored number is reduced modulo 256 before parsing, so a value of 300
                    ' from myVal becomes 44.
                    DstObj = Byte.Parse(System.Math.Floor(modMath.myVal(Src, False)) Mod 256)

                Case GetType(Integer).Name

                    ' The parsed number and the Integer limits are passed to modMath.myTrim before
                    ' conversion. Single and Double do the same with their own limits.
                    DstObj = CInt(modMath.myTrim(modMath.myVal(Src, False), Integer.MinValue, Integer.MaxValue))

                Case GetType(Long).Name

                    Dim tmp As Long = 0L
                    ' Long is parsed directly; a string that fails to parse gives 0.
                    Long.TryParse(Src, tmp)
                    DstObj = tmp

                Case GetType(Single).Name

                    DstObj = modMath.myTrim(modMath.myVal(Src, False), Single.MinValue, Single.MaxValue)

                Case GetType(Double).Name

                    DstObj = modMath.myTrim(modMath.myVal(Src, False), Double.MinValue, Double.MaxValue)

                Case GetType(Point).Name
                    ' Point only accepts ";" as the separator. The other geometry types also try
                    ' "," when ";" gives too few parts.
                    If Src.Contains(";") Then
                        DstObj = New Point(modMath.myVal(Src.Split(";")(0), Imperial),
                                           modMath.myVal(Src.Split(";")(1), Imperial))
                    End If

                Case GetType(PointF).Name

                    ' Example: "3;4" and "3,4" both give PointF(3,4). A single number matches
                    ' neither branch and leaves DstObj unchanged.
                    If Not Src.Split(";").Length < 2 Then
                        DstObj = New PointF(modMath.myVal(Src.Split(";")(0),
                                Imperial), modMath.myVal(Src.Split(";")(1), Imperial))
                    ElseIf Not Src.Split(",").Length < 2 Then
                        DstObj = New PointF(modMath.myVal(Src.Split(",")(0),
                                Imperial), modMath.myVal(Src.Split(",")(1), Imperial))
                    End If


                Case GetType(Rectangle).Name

                    If Not Src.Split(";").Length < 4 Then
                        DstObj = New Rectangle(modMath.myVal(Src.Split(";")(0), Imperial),
                                               modMath.myVal(Src.Split(";")(1), Imperial),
                                               modMath.myVal(Src.Split(";")(2), Imperial),
                                               modMath.myVal(Src.Split(";")(3), Imperial))
                    ElseIf Not Src.Split(",").Length < 4 Then
                        DstObj = New Rectangle(modMath.myVal(Src.Split(",")(0), Imperial),
                                               modMath.myVal(Src.Split(",")(1), Imperial),
                                               modMath.myVal(Src.Split(",")(2), Imperial),
                                               modMath.myVal(Src.Split(",")(3), Imperial))
                    End If


                Case GetType(RectangleF).Name

                    If Not Src.Split(";").Length < 4 Then
                        DstObj = New RectangleF(modMath.myVal(Src.Split(";")(0), Imperial),
                                                modMath.myVal(Src.Split(";")(1), Imperial),
                                                modMath.myVal(Src.Split(";")(2), Imperial),
                                                modMath.myVal(Src.Split(";")(3), Imperial))
                    ElseIf Not Src.Split(",").Length < 4 Then
                        DstObj = New RectangleF(modMath.myVal(Src.Split(",")(0), Imperial),
                                                modMath.myVal(Src.Split(",")(1), Imperial),
                                                modMath.myVal(Src.Split(",")(2), Imperial),
                                                modMath.myVal(Src.Split(",")(3), Imperial))
                    End If


                Case GetType(Size).Name

                    If Not Src.Split(";").Length < 2 Then
                        DstObj = New Size(modMath.myVal(Src.Split(";")(0), Imperial),
                                          modMath.myVal(Src.Split(";")(1), Imperial))
                    ElseIf Not Src.Split(",").Length < 2 Then
                        DstObj = New Size(modMath.myVal(Src.Split(",")(0), Imperial),
                                          modMath.myVal(Src.Split(",")(1), Imperial))
                    End If


                Case GetType(SizeF).Name

                    If Not Src.Split(";").Length < 2 Then
                        DstObj = New SizeF(modMath.myVal(Src.Split(";")(0), Imperial),
                                           modMath.myVal(Src.Split(";")(1), Imperial))
                    ElseIf Not Src.Split(",").Length < 2 Then
                        DstObj = New SizeF(modMath.myVal(Src.Split(",")(0), Imperial),
                                           modMath.myVal(Src.Split(",")(1), Imperial))
                    End If


                Case GetType(IntPtr).Name

                    DstObj = New IntPtr(CInt(modMath.myVal(Src, False) Mod Integer.MaxValue))

                Case GetType(Color).Name

                    ' The separated forms are read as alpha, red, green and blue in that order.
                    ' Without a separator, the whole string is taken as the single ARGB integer
                    ' that TypeToString writes.
                    If Src.Contains(";") Then
                        DstObj = Color.FromArgb(CInt(modMath.myVal(Src.Split(";")(0), True)),
                                                CInt(modMath.myVal(Src.Split(";")(1), True)),
                                                CInt(modMath.myVal(Src.Split(";")(2), True)),
                                                CInt(modMath.myVal(Src.Split(";")(3), True)))
                    ElseIf Src.Contains(",") Then
                        DstObj = Color.FromArgb(CInt(modMath.myVal(Src.Split(",")(0), True)),
                                                CInt(modMath.myVal(Src.Split(",")(1), True)),
                                                CInt(modMath.myVal(Src.Split(",")(2), True)),
                                                CInt(modMath.myVal(Src.Split(",")(3), True)))
                    Else
                        DstObj = System.Drawing.Color.FromArgb(CInt(modMath.myVal(Src, False) Mod Integer.MaxValue))
                    End If

                Case GetType(Date).Name

                    Dim Long1 As Long = 0L
                    ' Text that is not a tick count gives tick 0, the smallest Date. TimeSpan
                    ' below falls back to zero in the same way.
                    If Long.TryParse(Src, Long1) Then

                        DstObj = New Date(Long1)
                    Else
                        DstObj = New Date(0L)
                    End If

                Case GetType(System.TimeSpan).Name

                    Dim Long1 As Long = 0L
                    If Long.TryParse(Src, Long1) Then

                        DstObj = New System.TimeSpan(Long1)
                    Else
                        DstObj = New System.TimeSpan(0L)
                    End If

                Case GetType(System.IO.FileInfo).Name

                    DstObj = New System.IO.FileInfo(Src)

                Case GetType(System.IO.DirectoryInfo).Name

                    DstObj = New System.IO.DirectoryInfo(Src)

                Case GetType(Char).Name

                    ' The string holds a numeric character code, matching TypeToString's Char
                    ' case.
                    DstObj = ChrW(CInt(modMath.myVal(Src, False) Mod Integer.MaxValue))

                Case GetType(GraphicsPath).Name
                    Dim stmp As String

                    Dim lstPts As New List(Of PointF)
                    Dim pf As PointF
                    ' Parts are taken in pairs and rejoined as "x;y" for the PointF case. For
                    ' example, "1;2;3;4" gives points (1,2) and (3,4), which AddLines connects
                    ' into one open figure.
                    For idx As Integer = 0 To Src.Split(";").Length - 1 Step 2
                        stmp = Src.Split(";")(idx) & ";" & Src.Split(";")(idx + 1)
                        pf = StringToType(stmp, pf)
                        lstPts.Add(pf)
                    Next
                    Dim grp As New GraphicsPath
                    grp.AddLines(lstPts.ToArray)
                    DstObj = grp

                Case Else

                    ' Only the listed List(Of T) element types are rebuilt. Any other list keeps
                    ' the instance passed in, unchanged.
                    If TypeOf DstObj Is IList Then

                        Dim tmp As Type = System.ComponentModel.TypeDescriptor.GetReflectionType(DstObj)
                        If TypeOf DstObj Is Generic.List(Of Integer) Then
                            Dim Li As New List(Of Integer)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As Integer
                                ' The Integer local is passed to a ByRef Object parameter, so
                                ' Visual Basic copies the converted result back into it after the
                                ' call. The same pattern fills each typed local in the loops
                                ' below.
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of Point) Then
                            Dim Li As New List(Of Point)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As Point
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of PointF) Then
                            Dim Li As New List(Of PointF)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As PointF
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of Single) Then
                            Dim Li As New List(Of Single)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As Single
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of Double) Then
                            Dim Li As New List(Of Double)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As Double
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of Rectangle) Then
                            Dim Li As New List(Of Rectangle)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As Rectangle
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of RectangleF) Then
                            Dim Li As New List(Of RectangleF)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As RectangleF
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of Size) Then
                            Dim Li As New List(Of Size)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As Size
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If

                        If TypeOf DstObj Is Generic.List(Of SizeF) Then
                            Dim Li As New List(Of SizeF)
                            For Each Sp As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)    'strings must be separated by |
                                Dim val As SizeF
                                StringToType(Sp, val)
                                Li.Add(val)
                            Next
                            DstObj = Li
                        End If
                    ElseIf TypeOf DstObj Is IDictionary Then

                        ' Example: "a|1|b|2|" splits into five parts. The loop visits indexes 0
                        ' and 2, giving entries a and b, and the trailing empty part is skipped.
                        If TypeOf DstObj Is Generic.Dictionary(Of String, Object) Then
                            Dim Di As New Dictionary(Of String, Object)
                            If Not String.IsNullOrEmpty(Src) Then
                                For idx As Integer = 0 To Src.Split("|").Length - 2 Step 2

                                    Dim key As String = Src.Split("|")(idx)
                                    Dim value1 As String = Src.Split("|")(idx + 1)
                                    ' Starting from an empty string sends each value through the
                                    ' String case. Dictionary values therefore come back as
                                    ' strings, whatever type they had when written.
                                    Dim value As Object = String.Empty
                                    StringToType(value1, value)
                                    ' If a key appears twice, its first value is kept.
                                    If Not Di.ContainsKey(key) Then Di.Add(key, value)
                                Next
                            End If
                            DstObj = Di
                        Else
                            DstObj = Src.ToString
                        End If

                    ElseIf TypeOf DstObj Is Pen Then

                        ' Colors in the pen's string are signed ARGB integers, so the Integer
                        ' branch reads them and Color.FromArgb rebuilds the color.
                        Dim p As New Pen(Color.Empty)
                        Dim iTmp As Integer
                        Dim sTmp As Single
                        ' Fields follow TypeToString's color;width;dashstyle order. The width is
                        ' read through the Single conversion, the others through the Integer one.
                        p.Color = Color.FromArgb(CInt(StringToType(Src.Split(";")(0), iTmp)))
                        p.Width = CSng(StringToType(Src.Split(";")(1), sTmp))
                        p.DashStyle = CInt(StringToType(Src.Split(";")(2), iTmp))
                        DstObj = p

                    ElseIf TypeOf DstObj Is SolidBrush Then

                        Dim p As New SolidBrush(Color.Empty)
                        Dim iTmp As Integer
                        p.Color = Color.FromArgb(CInt(StringToType(Src, iTmp)))
                        DstObj = p

                    ElseIf DstObj.GetType.IsEnum Then

                        ' The enum instance is first replaced by its underlying numeric value, and
                        ' the string is then parsed as that number. The result is therefore
                        ' numeric, not an enum.
                        DstObj = Convert.ChangeType(DstObj, System.Enum.GetUnderlyingType(DstObj.GetType()))
                        DstObj = StringToType(Src, DstObj)

                    Else
                        ' Types not handled above produce Nothing.
                        DstObj = Nothing
                    End If

            End Select
            Return DstObj
        End Function

        ''' <summary>
        ''' Adds Key or overwrites its existing value, so repeated calls never raise a duplicate-key
        ''' error. The two overloads below do the same for byte-array and string values.
        ''' </summary>
        Public Sub AddToDic(ByVal di As Dictionary(Of String, Object), ByVal Key As String, ByVal Value As Object)
            If di Is Nothing Then di = New Dictionary(Of String, Object)

            If Not di.ContainsKey(Key) Then
                di.Add(Key, Value)
            Else
                di.Item(Key) = Value
            End If

        End Sub

        Public Sub AddToDic(ByVal di As Dictionary(Of String, Byte()), ByVal Key As String, ByVal Value As Byte())
            If di Is Nothing Then di = New Dictionary(Of String, Byte())

            If Not di.ContainsKey(Key) Then
                di.Add(Key, Value)
            Else
                di.Item(Key) = Value
            End If

        End Sub

        Public Sub AddToDic(ByVal di As Dictionary(Of String, String), ByVal Key As String, ByVal Value As String)
            If di Is Nothing Then di = New Dictionary(Of String, String)

            If Not di.ContainsKey(Key) Then
                di.Add(Key, Value)
            Else
                di.Item(Key) = Value
            End If

        End Sub

        ''' <summary>
        ''' Finds a form member by property name, ignoring case and including non-public members.
        ''' Nothing is returned when no such property exists or when its value is not a Control.
        ''' </summary>
        Public Function FindControl(ByVal BaseForm As Form, ByVal Name As String) As Control

            Dim proinfo = BaseForm.GetType.GetProperty(Name,
                                                       Reflection.BindingFlags.Instance Or
                                                       Reflection.BindingFlags.Public Or
                                                       Reflection.BindingFlags.NonPublic Or
                                                       Reflection.BindingFlags.IgnoreCase)

            If proinfo IsNot Nothing Then
                Dim ctl As Object = proinfo.GetValue(BaseForm, Nothing)
                If TypeOf ctl Is Control Then
                    Return CType(ctl, Control)
                End If
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Makes a deep copy by binary-serializing SrcObject to memory and deserializing it from
        ''' the start of the stream. The source object graph must be serializable, and the copy is
        ''' returned through DstObject as Object.
        ''' </summary>
        Public Sub CloneObject(SrcObject As Object, ByRef DstObject As Object)

            ' Instantiate a new memory stream.
            Dim x As System.IO.MemoryStream = New System.IO.MemoryStream()

            ' Get a formatter ready.
            Dim Bf As Runtime.Serialization.Formatters.Binary.BinaryFormatter =
                New Runtime.Serialization.Formatters.Binary.BinaryFormatter()

            ' Serialize the source object to the memory stream.
            Bf.Serialize(x, SrcObject)

            ' Seek to the start of the memory stream.
            x.Seek(0, System.IO.SeekOrigin.Begin)

            DstObject = Bf.Deserialize(x)

            x.Close()

        End Sub

        ''' <summary>
        ''' Fades the form in by raising Opacity from 0.1 toward 1 in steps of 0.1. The loop blocks
        ''' the calling thread until the fade finishes, and the closing assignment sets exactly 1
        ''' after the floating-point steps.
        ''' </summary>
        Public Sub ShowForm(ByVal Form As Form)

            With Form
                .Opacity = 0.1
                Dim alphaStep As Single = 0.1
                Dim alphaTimer As Integer = 20
                Dim st As Date = Now
                While .Opacity < 1
                    ' Only the Milliseconds component of the elapsed TimeSpan is compared, so a
                    ' step happens once that component reaches 20.
                    If Now.Subtract(st).Milliseconds >= alphaTimer Then
                        st = Now
                        .Opacity += alphaStep
                    End If
                End While
                .Opacity = 1
            End With

        End Sub

        ''' <summary>
        ''' Fades the form out in steps of 0.05, using the same blocking loop, until Opacity reaches
        ''' 0. Twenty steps at 200 ms intervals take about four seconds. The form is left
        ''' transparent but is neither hidden nor closed.
        ''' </summary>
        Public Sub HideForm(ByVal Form As Form)
            Dim alphaStep As Single = 0.05
            Dim alphaTimer As Integer = 200

            Dim st As Date = Now
            With Form

                While .Opacity > 0
                    If Now.Subtract(st).Milliseconds >= alphaTimer Then
                        st = Now
                        .Opacity -= alphaStep
                    End If
                End While
            End With
        End Sub

        ''' <summary>
        ''' Searches the control tree under BaseControl depth-first and appends matching descendants
        ''' to L. BaseControl itself is never tested. The result is True whenever L is non-empty at
        ''' return, which includes entries L already held before the call.
        ''' </summary>
        Public Function MyGetControl(ByVal BaseControl As Control,
                                     ByVal Key As String,
                                     ByRef L As List(Of Control),
                                     Optional ByVal ReturnAtFirstElement As Boolean = False) As Boolean

            If L Is Nothing Then L = New List(Of Control)

            Dim found As Boolean
            Dim stopSearch As Boolean = False

            ' A Nothing key matches every descendant. Otherwise matching ignores case: "btn*"
            ' matches names starting with btn, "*ok" matches names ending with ok, and any other
            ' key must equal the name.
            If Key IsNot Nothing Then Key = Key.ToLower

            If BaseControl.HasChildren Then
                Dim idx As Integer = 0
                Do While idx <= BaseControl.Controls.Count - 1
                    Dim ctl As Control = BaseControl.Controls(idx)
                    found = False
                    If Key Is Nothing Then
                        found = True
                    Else
                        ' The length test counts the "*" as well. So "btn*", four characters long,
                        ' skips a control named "btn", which has three.
                        If Not ctl.Name.Length < Key.Length Then
                            Key = Key.ToLower
                            If Key.StartsWith("*") Then
                                If Key.Substring(1) = ctl.Name.ToLower.Substring(ctl.Name.Length - (Key.Length - 1), Key.Length - 1) Then found = True
                            ElseIf Key.EndsWith("*") Then
                                If Key.Substring(0, Key.Length - 1) = ctl.Name.ToLower.Substring(0, Key.Length - 1) Then found = True
                            Else
                                If Key = ctl.Name.ToLower Then found = True
                            End If
                        End If
                    End If
                    If found Then
                        L.Add(ctl)
                        ' Stopping applies at this level only. Recursive calls always pass False,
                        ' and a control matched here is not searched further.
                        If ReturnAtFirstElement Then stopSearch = True
                    End If
                    ' Children are searched before the next sibling, so L lists controls in
                    ' depth-first order.
                    If Not stopSearch Then MyGetControl(ctl, Key, L, False)
                    If stopSearch Then Exit Do
                    idx += 1
                Loop
            End If

            If L.Count - 1 > -1 Then
                Return True
            Else
                Return False
            End If

        End Function

#End Region


    End Module

End Namespace
