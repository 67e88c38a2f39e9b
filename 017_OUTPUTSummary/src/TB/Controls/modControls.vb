' Renders RichTextBox contents onto a bitmap with word wrap and per-character font, color and
' alignment, and converts common values to and from a flat text form. The renderer makes two
' passes: the first measures each line and inserts line feeds into a second RichTextBox wherever
' text would overflow; the second reloads that wrapped text and draws each character at its
' aligned position. TypeToString and StringToType are a matched pair, using ";" inside compound
' values and "|" between list and dictionary items. The remaining helpers upsert dictionary
' entries, locate controls by reflection or by a recursive wildcard name search, deep-copy objects
' through binary serialization, and fade form opacity.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports OUTPUT___Summary.TB.Language
Imports OUTPUT___Summary.TB.Math
Imports System.Globalization.CultureInfo
Imports System.Reflection
Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization

Namespace TB.Controls
Public Module modControls

    ''' <summary>
    ''' Uses an internal scratch box, which is created and disposed inside the call, and discards
    ''' both line counts.
    ''' </summary>
    Public Sub RichTextBoxToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap)
        RichTextBoxToBitmap(RtbBase, bm, Nothing, 0, 0)
    End Sub

    ''' <summary>
    ''' Draws onto whatever bm already holds, so the caller creates and sizes it first. If RtbDummy
    ''' is supplied, it ends up holding the wrapped RTF and is not disposed here. LineCountBefore
    ''' receives the number of lines before wrapping and LineCountAfter the number after.
    ''' </summary>
    Public Sub RichTextBoxToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap, ByVal RtbDummy As RichTextBox, ByRef LineCountBefore As Integer, ByRef LineCountAfter As Integer)
        '----------------------------------------------------------------------------------------------------
        Dim i As Integer
        Dim CharSize As SizeF
        Dim CharFont As Font
        Dim CharColor As Color

        Dim xPos As Single
        Dim yPos As Single
        Dim xPos2 As Single
        Dim Text As String
        ' This instance is disposed and replaced below, before any measuring takes place.
        Dim sf As New StringFormat(StringFormat.GenericTypographic)

        Dim sb As New SolidBrush(Color.Empty)
        Dim W As Integer
        Dim h As Integer

        Dim _LineSize As PointF

        ' Pixel inset from the left and top edges; it is also kept clear at the right edge when
        ' deciding where to wrap.
        Dim Margin As Integer = 2

        Dim RowHeight As Single = 0.0F
        Dim WordWidth As Single = 0.0F

        Dim Line As String


        Dim Alignment As HorizontalAlignment

        ' True while a line is being measured and wrapped, false while the same line is drawn;
        ' each line passes through the character loop once in each state.
        Dim CheckCarrigeReturn As Boolean

        ' False during the outer pass that inserts wrap breaks, true during the outer pass that
        ' draws; nothing is drawn while it is False.
        Dim ApplyPrintAlignedString As Boolean = False
        Dim AlignOffset As PointF
        Dim AlignPoint As PointF

        Dim lSpaceIndex As Integer
        Dim _breakAt As Integer
        Dim lTabIndex As Integer
        Dim lCrLfIndex As Integer

        ' Working copy, so RtbBase's text and selection are never changed.
        Dim Rtb As New RichTextBox
        'ReplaceString
        Dim ReplaceStringTemp As String = vbLf

        Rtb.Rtf = RtbBase.Rtf

        ' Records whether the scratch box was created here, so that only a box created here is
        ' disposed at the end.
        Dim OwnDummy As Boolean = RtbDummy Is Nothing
        If RtbDummy Is Nothing Then
            RtbDummy = New RichTextBox()
        End If


        ' Counts the line feeds already inserted into RtbDummy, so that index + StringOffset maps
        ' a position in Rtb to the same character in RtbDummy.
        Dim StringOffset As Integer = 0
        'this raises the number of returns, because there are more lines
        'and so the result bitmap could be to small!


        'CrLf ersetzen
        For _breakAt = 0 To Rtb.TextLength - 1
            ' For-loop bounds are evaluated only once, so the length guard covers positions past
            ' the shortened text. The decrement after a deletion makes the next iteration look at
            ' the character that moved into this position.
            If _breakAt < Rtb.Text.Length AndAlso Rtb.Text.Substring(_breakAt, 1) = vbCr Then
                Rtb.SelectionStart = _breakAt
                Rtb.SelectionLength = 1
                Rtb.SelectedText = String.Empty
                _breakAt = _breakAt - 1

            End If
        Next

        sf.Dispose()
        sf = StringFormat.GenericTypographic
        sf.Trimming = StringTrimming.None
        ' MeasureTrailingSpaces is needed because every character, including a lone space, is
        ' measured on its own; without it a space would measure zero width and the text after it
        ' would be placed too far left.
        sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

        'For the x-Position
        RtbDummy.Rtf = Rtb.Rtf


        Using Drawer As Graphics = Graphics.FromImage(bm)
            Drawer.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            Drawer.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            ' This second assignment replaces the one above, so AntiAlias is the hint that
            ' applies.
            Drawer.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            ' Runs exactly twice: once to wrap and once to draw after the wrapped RTF has been
            ' reloaded into Rtb.
            Do
                Dim Lines As New List(Of String)
                Lines.Clear()
                Lines.AddRange(Rtb.Text.Split(ReplaceStringTemp))

                ' During the first pass the split has the original lines; during the second it
                ' also includes the inserted breaks.
                If ApplyPrintAlignedString Then
                    LineCountAfter = Lines.Count
                Else
                    LineCountBefore = Lines.Count
                End If
                xPos = Margin

                yPos = Margin

                Dim index As Integer = 0
                For i = 0 To Lines.Count - 1

                    ' The appended space stands for the line-feed separator that Split removed, so
                    ' index moves past it and stays aligned with character positions in Rtb.
                    Line = Lines(i) & " "

                    ' Start of the line, restored before the drawing pass over the same
                    ' characters.
                    AlignPoint = New PointF(xPos, yPos)

                    xPos2 = xPos
                    WordWidth = 0.0F
                    RowHeight = 0.0F
                    CheckCarrigeReturn = True

                    Do
                        For lSpaceIndex = 0 To Line.Length - 1

                            ' Font, color and alignment are read one character at a time through
                            ' the selection, which lets mixed formatting within a line render
                            ' correctly.
                            Rtb.SelectionStart = index
                            Rtb.SelectionLength = 1

                            Alignment = Rtb.SelectionAlignment
                            Text = Rtb.SelectedText
                            CharFont = Rtb.SelectionFont
                            CharColor = Rtb.SelectionColor
                            sb.Color = CharColor


                            W = 0
                            h = 0
                            ' Only the measured size is used; the counts written back into h and W
                            ' are not read afterwards.
                            _LineSize = Drawer.MeasureString(Text, CharFont, bm.Size, sf, h, W).ToPointF
                            CharSize = New SizeF(_LineSize.X, _LineSize.Y)

                            'Space fix
                            If ApplyPrintAlignedString Then
                                ' In the drawing pass a lone space is drawn as a space followed by
                                ' a backspace character. Its width was measured before this step,
                                ' so the advance is unchanged.
                                If Text = " " Then
                                    Text &= vbBack
                                End If
                            End If

                            'Draw the Char
                            If CheckCarrigeReturn = False And ApplyPrintAlignedString = True Then
                                ' Drawn only in the second inner pass of the drawing pass, offset
                                ' by the alignment computed when the line was measured.
                                Drawer.DrawString(Text, CharFont, sb, AlignOffset.X + xPos, AlignOffset.Y + yPos, sf)
                            End If

                            ' Advances in every pass, so at the end of a measuring pass xPos -
                            ' AlignPoint.X is the width of the whole line.
                            xPos += CharSize.Width

                            ' Wrap detection runs only while measuring in the first outer pass.
                            ' xPos2 tracks the running width on the current visual row, and
                            ' WordWidth tracks the width of the word in progress.
                            If CheckCarrigeReturn = True And ApplyPrintAlignedString = False Then

                                xPos2 = xPos2 + CharSize.Width
                                WordWidth += CharSize.Width

                                ' Example: bm is 100 wide and each character is 10 wide. For
                                ' "hello world", the row reaches 62 after "hello " and WordWidth
                                ' resets at the space. The "l" of "world" brings it to 102, which
                                ' is more than 97, so a break is inserted after that space.
                                If xPos2 > bm.Width - 1 - Margin Then
                                    'Lastindexof
                                    RtbDummy.SelectionStart = index + StringOffset
                                    ' The break goes after the last space, backspace or carriage
                                    ' return before the overflowing character in its line. If none exists, the
                                    ' line feed is inserted directly before the overflowing
                                    ' character.
                                    Dim tLspace As Integer = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
                                    lTabIndex = RtbDummy.Text.LastIndexOf(Chr(8), RtbDummy.SelectionStart - 1)
                                    lCrLfIndex = RtbDummy.Text.LastIndexOf(ControlChars.Cr, RtbDummy.SelectionStart - 1)
                                    _breakAt = System.Math.Max(tLspace, System.Math.Max(lTabIndex, lCrLfIndex))
                                    ' A separator found at or before the last line feed belongs to
                                    ' an earlier row, so it is treated as not found.
                                    If _breakAt <= RtbDummy.Text.LastIndexOf(ControlChars.Lf, RtbDummy.SelectionStart - 1) Then _breakAt = -1

                                    If _breakAt > -1 Then
                                        RtbDummy.SelectionStart = _breakAt + 1
                                    Else
                                        ' With no separator on the row, the break goes directly
                                        ' before the overflowing character, which then starts the
                                        ' new row alone.
                                        _breakAt = 0
                                        WordWidth = CharSize.Width
                                    End If

                                    ' Inserts the break at the current selection start in
                                    ' RtbDummy: either after the separator or before the
                                    ' overflowing character.
                                    RtbDummy.SelectedText = ReplaceStringTemp
                                    StringOffset += ReplaceStringTemp.Length

                                    ' The new row starts with the width of the word carried over.
                                    ' In the example above, that gives 2 + 1 + 40 = 43 for "worl".
                                    xPos2 = Margin + 1 + WordWidth

                                End If

                            End If


                            ' Spaces, backspaces and carriage returns end a word, so the next
                            ' character starts a new carried-over width.
                            If Text = " " OrElse Text = Chr(8) OrElse Text = ControlChars.Cr Then WordWidth = 0.0F

                            'RowHeight Calculaton
                            RowHeight = System.Math.Max(RowHeight, CharSize.Height)


                            index += 1
                        Next

                        ' Runs after the measuring pass only. It rewinds index to the start of the
                        ' line and sets the offset used by the drawing pass.
                        If CheckCarrigeReturn Then

                            index -= Line.Length

                            Select Case Alignment
                                Case HorizontalAlignment.Left
                                    AlignOffset = New PointF(0, 0)
                                Case HorizontalAlignment.Center
                                    AlignOffset = New PointF((bm.Width - (xPos - AlignPoint.X)) / 2, 0)
                                Case HorizontalAlignment.Right
                                    AlignOffset = New PointF(bm.Width - (xPos - AlignPoint.X), 0)
                            End Select

                            CheckCarrigeReturn = False
                            yPos = AlignPoint.Y
                            xPos = AlignPoint.X

                        Else

                            ' The drawing pass has finished this line, so control moves to the
                            ' next line.
                            Exit Do

                        End If



                    Loop

                    index += 1

                    ' Together with the previous increment this leaves index unchanged, so it has
                    ' advanced exactly Line.Length for the line.
                    index -= 1

                    'Next Slot
                    RowHeight = System.Math.Max(RowHeight, CharSize.Height)

                    xPos = Margin
                    ' Lines stack by their tallest character, and nothing is clipped against the
                    ' bitmap height.
                    yPos += RowHeight

                Next


                If ApplyPrintAlignedString Then
                    Exit Do
                Else

                    ApplyPrintAlignedString = True
                    Lines.Clear()


                    ' The second pass draws the text that now includes the inserted breaks, so
                    ' each wrapped row becomes its own line.
                    Rtb.Rtf = RtbDummy.Rtf

                End If


            Loop


        End Using

        sb.Dispose()
        Rtb.Dispose()
        ' A scratch box supplied by the caller is left open for the caller.
        If OwnDummy Then RtbDummy.Dispose()



    End Sub


    ''' <summary>
    ''' Produces the text form read back by StringToType. Types are matched by their simple Name, so
    ''' any type named, for example, "Point" goes through that case. Examples: Point(3,4) gives
    ''' "3;4", True gives "1", and a list of the integers 1 and 2 gives "1|2|".
    ''' </summary>
    Public Function TypeToString(ByVal Src As Object) As String
        '----------------------------------------------------------------------------------------------------
        Dim Result As String = String.Empty
        Dim _str As String
        Dim _int As Integer

        ' Nothing becomes an empty string. An enum is first converted to its underlying numeric
        ' type, so it is written as a number.
        If Src Is Nothing Then

            Return String.Empty

        Else

            'Contains the true base type also if it´s an "enum"
            If Src.GetType().IsEnum Then Src = Convert.ChangeType(Src, [Enum].GetUnderlyingType(Src.GetType()))

            'Check if the type is a generic type
            _str = Src.GetType().Name

            ' For Nullable(Of T), the name of T is used, so the value goes through T's case.
            If Src.GetType().IsGenericType Then
                If Src.GetType().GetGenericTypeDefinition Is GetType(Nullable(Of )) Then
                    _str = Src.GetType().GetGenericArguments(0).Name
                End If
            End If


            'Check all known types
            Select Case _str

                Case GetType(String).Name
                    Result = CType(Src, String)

                Case GetType(Boolean).Name
                    If CType(Src, Boolean) Then
                        Result = "1"
                    Else
                        Result = "0"
                    End If

                Case GetType(Byte).Name
                    Result = CType(Src, Byte).ToString("0")

                Case GetType(Int32).Name
                    _int = CType(Src, Int32)
                    Result = _int.ToString("0")

                Case GetType(Int64).Name
                    Result = CType(Src, Int64).ToString("0")

                ' The "r" format round-trips the value. Each occurrence of DecimalPoint is
                ' replaced with "." so the text does not depend on the culture, and an empty
                ' result becomes "0".
                Case GetType(Single).Name
                    Result = CType(Src, Single).ToString("r").Replace(DecimalPoint, ".")
                    If Result.Length = 0 Then Result = "0"


                Case GetType(Double).Name
                    Result = CType(Src, Double).ToString("r").Replace(DecimalPoint, ".")


                ' Integer parts are separated by ";" without a trailing separator, while Rectangle
                ' and RectangleF end with one.
                Case GetType(Point).Name
                    With CType(Src, Point)
                        Result = String.Format("{0:0};{1:0}", .X, .Y)
                    End With

                ' Each coordinate goes through the Single case, so round-trip precision is kept.
                Case GetType(PointF).Name
                    With CType(Src, PointF)
                        Result = TypeToString(.X) & ";" & TypeToString(.Y)
                    End With


                Case GetType(Rectangle).Name
                    With CType(Src, Rectangle)
                        Result = String.Format("{0:0};{1:0};{2:0};{3:0};", .X, .Y, .Width, .Height)
                    End With

                Case GetType(RectangleF).Name
                    With CType(Src, RectangleF)
                        Result = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};", .X, .Y, .Width, .Height)
                    End With

                Case GetType(Size).Name
                    With CType(Src, Size)
                        Result = String.Format("{0:0};{1:0}", .Width, .Height)
                    End With

                Case GetType(SizeF).Name
                    With CType(Src, SizeF)
                        Result = String.Format("{0:0.00000000};{1:0.00000000}", .Width, .Height)
                    End With

                Case GetType(IntPtr).Name
                    Dim t As IntPtr = CType(Src, IntPtr)
                    Result = t.ToInt64.ToString("0")


                ' Stored as the single signed ARGB integer, which the Color case of StringToType
                ' reads back when no separator is present.
                Case GetType(Color).Name
                    Dim c As Color = CType(Src, Drawing.Color)
                    _int = c.ToArgb
                    Result = _int.ToString("0")

                ' Ticks are used so the value is independent of culture and date format.
                Case GetType(DateTime).Name
                    Result = CDate(Src).Ticks.ToString("0")
                Case GetType(TimeSpan).Name
                    Result = CType(Src, TimeSpan).Ticks.ToString("0")

                Case GetType(FileInfo).Name
                    Result = CType(Src, FileInfo).FullName

                Case GetType(DirectoryInfo).Name
                    Result = CType(Src, DirectoryInfo).FullName


                ' Written as the numeric UTF-16 code of the character.
                Case GetType(Char).Name
                    _int = AscW(CType(Src, Char))
                    Result = _int.ToString("0")


                ' Only the point coordinates are kept, as "x1;y1;x2;y2…". Point types such as
                ' curves are not written.
                Case GetType(GraphicsPath).Name
                    Dim foo As New List(Of String)

                    For Each p As PointF In CType(Src, GraphicsPath).PathPoints
                        foo.Add(TypeToString(p))
                    Next

                    Result = String.Join(";", foo.ToArray)



                Case Else


                    ' Every item is followed by "|", so the result ends with a separator. The
                    ' format has no escaping, so an item whose text contains "|" splits
                    ' differently when read back.
                    If TypeOf (Src) Is IList Then

                        Dim list As IList = CType(Src, IList)
                        Dim items(list.Count - 1) As Object
                        list.CopyTo(items, 0)
                        For Each obj As Object In items
                            Result &= TypeToString(obj) & "|"
                        Next

                    ElseIf TypeOf (Src) Is IDictionary Then


                        ' Written as alternating key and value parts, each followed by "|". Other
                        ' dictionary types fall back to ToString.
                        If TypeOf (Src) Is Dictionary(Of String, Object) Then

                            With CType(Src, Dictionary(Of String, Object))

                                For Each str As String In .Keys

                                    Dim Obj As Object = .Item(str)

                                    Result &= str & "|" & TypeToString(Obj) & "|"

                                Next
                            End With

                        Else
                            'Other maybe primitive type
                            Result = Src.ToString
                        End If

                    ElseIf TypeOf (Src) Is Pen Then

                        ' Written as color;width;dash style, with the dash style as its integer
                        ' value.
                        With CType(Src, Pen)
                            Result = TypeToString(.Color) & ";" & TypeToString(.Width) & ";" & TypeToString(CInt(.DashStyle))
                        End With

                    ElseIf TypeOf (Src) Is SolidBrush Then

                        With CType(Src, SolidBrush)
                            Result = TypeToString(.Color)
                        End With

                    Else
                        'Other maybe primitive type
                        Result = Src.ToString

                    End If

            End Select

            Return Result

        End If

    End Function

    ''' <summary>
    ''' Because no destination object is supplied, only the named types in the main Select are
    ''' produced. For any other type the private overload sees a plain Object and returns Nothing.
    ''' </summary>
    Public Function StringToType(ByVal Src As String, ByVal DestinationType As Type) As Object
        '----------------------------------------------------------------------------------------------------


        Dim Dst As Object = Nothing


        Return StringToType(Src, Dst, DestinationType)


    End Function

    ''' <summary>
    ''' The target type comes from DstObj's runtime type, which also makes the list, dictionary,
    ''' Pen, SolidBrush and enum cases reachable. DstObj is updated in place as well as returned.
    ''' </summary>
    Public Function StringToType(ByVal Src As String, ByRef DstObj As Object) As Object
        '----------------------------------------------------------------------------------------------------

        If DstObj Is Nothing Then Return Nothing

        Dim DestinationType As Type = DstObj.GetType

        Return StringToType(Src, DstObj, DestinationType)


    End Function

    Private Function StringToType(ByVal Src As String, ByRef DstObj As Object, ByVal DestinationType As Type) As Object
        '----------------------------------------------------------------------------------------------------
        Dim i As Integer
        Dim index As Integer
        Dim Signum As Integer


        If Src Is Nothing Then Return Nothing

        ' A placeholder so the runtime-type checks in the fallback branch have an object to
        ' inspect.
        If DstObj Is Nothing Then DstObj = New Object

        Dim isArray As Boolean = True
        Dim _str As String
        ' Select Case True with only Case Else always runs its body.
        Select Case True
            Case Else

                'Check if the type is a generic type
                _str = DestinationType.Name

                If DestinationType.IsGenericType Then
                    If DestinationType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then
                        _str = DestinationType.GetGenericArguments(0).Name
                    End If
                End If


                Select Case _str
                'Check all known types

                    Case GetType(String).Name
                        DstObj = Src

                    Case GetType(Boolean).Name
                        DstObj = BooleanConverter(Src)

                    Case GetType(Byte).Name
                        ' Example: "300" floors to 300, and 300 Mod 256 gives 44.
                        DstObj = Byte.Parse(CType(System.Math.Floor(myVal(Src)) Mod 256, String))

                    Case GetType(Int32).Name
                        ' myTrim receives the Int32 bounds before the conversion.
                        DstObj = CType(myTrim(myVal(Src), Int32.MinValue, Int32.MaxValue), Int32)

                    Case GetType(Int64).Name
                        Dim t As Int64 = 0
                        ' Text that does not parse as Int64 yields 0.
                        Int64.TryParse(Src, t)
                        DstObj = t

                    Case GetType(Single).Name
                        DstObj = myTrim(myVal(Src), Single.MinValue, Single.MaxValue)

                    Case GetType(Double).Name
                        DstObj = myTrim(myVal(Src), Double.MinValue, Double.MaxValue)


                    ' Without a ";" the destination keeps the value passed in. Unlike the
                    ' following cases, a comma is not accepted here.
                    Case GetType(Point).Name
                        If Src.Contains(";") Then
                            DstObj = New Point(myVal(Src.Split(";"c)(0), isArray), myVal(Src.Split(";"c)(1), isArray))
                        End If

                    ' A ";" separator is tried first and "," second. If neither gives enough
                    ' parts, DstObj is returned unchanged.
                    Case GetType(PointF).Name
                        If Src.Split(";"c).Length >= 2 Then
                            DstObj = New PointF(myVal(Src.Split(";"c)(0), isArray), myVal(Src.Split(";"c)(1), isArray))
                        ElseIf Src.Split(","c).Length >= 2 Then
                            DstObj = New PointF(myVal(Src.Split(","c)(0), isArray), myVal(Src.Split(","c)(1), isArray))
                        End If

                    Case GetType(Rectangle).Name
                        If Src.Split(";"c).Length >= 4 Then
                            DstObj = New Rectangle(myVal(Src.Split(";"c)(0), isArray), myVal(Src.Split(";"c)(1), isArray), myVal(Src.Split(";"c)(2), isArray), myVal(Src.Split(";"c)(3), isArray))
                        ElseIf Src.Split(","c).Length >= 4 Then
                            DstObj = New Rectangle(myVal(Src.Split(","c)(0), isArray), myVal(Src.Split(","c)(1), isArray), myVal(Src.Split(","c)(2), isArray), myVal(Src.Split(","c)(3), isArray))
                        End If

                    Case GetType(RectangleF).Name
                        If Src.Split(";"c).Length >= 4 Then
                            DstObj = New RectangleF(myVal(Src.Split(";"c)(0), isArray), myVal(Src.Split(";"c)(1), isArray), myVal(Src.Split(";"c)(2), isArray), myVal(Src.Split(";"c)(3), isArray))
                        ElseIf Src.Split(","c).Length >= 4 Then
                            DstObj = New RectangleF(myVal(Src.Split(","c)(0), isArray), myVal(Src.Split(","c)(1), isArray), myVal(Src.Split(","c)(2), isArray), myVal(Src.Split(","c)(3), isArray))
                        End If

                    Case GetType(Size).Name
                        If Src.Split(";"c).Length >= 2 Then
                            DstObj = New Size(myVal(Src.Split(";"c)(0), isArray), myVal(Src.Split(";"c)(1), isArray))
                        ElseIf Src.Split(","c).Length >= 2 Then
                            DstObj = New Size(myVal(Src.Split(","c)(0), isArray), myVal(Src.Split(","c)(1), isArray))
                        End If

                    Case GetType(SizeF).Name
                        If Src.Split(";"c).Length >= 2 Then
                            DstObj = New SizeF(myVal(Src.Split(";"c)(0), isArray), myVal(Src.Split(";"c)(1), isArray))
                        ElseIf Src.Split(","c).Length >= 2 Then
                            DstObj = New SizeF(myVal(Src.Split(","c)(0), isArray), myVal(Src.Split(","c)(1), isArray))
                        End If


                    Case GetType(IntPtr).Name
                        Dim t As Int64 = 0
                        ' Whole numbers parse directly; any other text goes through myVal and is
                        ' reduced modulo Int32.MaxValue.
                        If Not Int64.TryParse(Src, t) Then t = CInt(myVal(Src) Mod Int32.MaxValue)
                        DstObj = New IntPtr(t)

                    Case GetType(Color).Name
                        Dim _r As Integer
                        Dim _g As Integer
                        Dim _b As Integer
                        Dim _a As Integer

                        ' Accepts "a;r;g;b" or "a,r,g,b" in that order. Any other text is read as
                        ' the single ARGB integer written by TypeToString.
                        If Src.Contains(";"c) Then
                            _a = myVal(Src.Split(";"c)(0), True)
                            _r = myVal(Src.Split(";"c)(1), True)
                            _g = myVal(Src.Split(";"c)(2), True)
                            _b = myVal(Src.Split(";"c)(3), True)
                            DstObj = Color.FromArgb(_a, _r, _g, _b)
                        ElseIf Src.Contains(","c) Then
                            _a = myVal(Src.Split(","c)(0), True)


                            _r = myVal(Src.Split(","c)(1), True)


                            _g = myVal(Src.Split(","c)(2), True)


                            _b = myVal(Src.Split(","c)(3), True)

                            DstObj = Color.FromArgb(_a, _r, _g, _b)


                        Else
                            DstObj = Color.FromArgb(myVal(Src) Mod Int32.MaxValue)
                        End If

                    Case GetType(DateTime).Name
                        Dim t As Int64 = 0
                        ' Ticks, as written by TypeToString; text that does not parse yields tick
                        ' 0.
                        If Int64.TryParse(Src, t) Then
                            DstObj = New Date(t)
                        Else
                            DstObj = New Date(0)
                        End If
                    Case GetType(TimeSpan).Name
                        Dim t As Int64 = 0
                        If Int64.TryParse(Src, t) Then
                            DstObj = New TimeSpan(t)
                        Else
                            DstObj = New TimeSpan(0)
                        End If

                    Case GetType(FileInfo).Name
                        DstObj = New IO.FileInfo(Src)

                    Case GetType(DirectoryInfo).Name
                        DstObj = New IO.DirectoryInfo(Src)

                    Case GetType(Char).Name
                        DstObj = ChrW(myVal(Src) Mod Int32.MaxValue)

                    Case GetType(GraphicsPath).Name
                        Dim pts As New List(Of PointF)
                        ' Parts are taken two at a time as x;y, so the text must hold an even
                        ' number of values. The points are rebuilt as connected straight lines.
                        For i = 0 To Src.Split(";"c).Length - 1 Step 2
                            pts.Add(StringToType(Src.Split(";"c)(i) & ";" & Src.Split(";"c)(i + 1), PointF.Empty))
                        Next
                        Dim obj As New GraphicsPath
                        obj.AddLines(pts.ToArray)
                        DstObj = obj

                    Case Else

                        ' Only the List types named below are rebuilt. Any other list is returned
                        ' as passed in.
                        If TypeOf (DstObj) Is IList Then

                            Dim ObjDescription As Type = ComponentModel.TypeDescriptor.GetReflectionType(DstObj)

                            ' Each item is parsed through the ByRef overload into a typed local,
                            ' and VB converts the returned Object back into that local. Empty
                            ' parts, such as the one after a trailing "|", are dropped.
                            If TypeOf (DstObj) Is List(Of Integer) Then
                                Dim foo As New List(Of Integer)
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, Signum)
                                    foo.Add(Signum)
                                Next
                                DstObj = foo
                            End If

                            ' The same DstPoint is reused for every item, so an item without ";"
                            ' repeats the previous point.
                            If TypeOf (DstObj) Is List(Of Point) Then
                                Dim foo As New List(Of Point)
                                Dim DstPoint As Point
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstPoint)
                                    foo.Add(DstPoint)
                                Next
                                DstObj = foo
                            End If

                            If TypeOf (DstObj) Is List(Of PointF) Then
                                Dim foo As New List(Of PointF)
                                Dim DstPointF As PointF
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstPointF)
                                    foo.Add(DstPointF)
                                Next
                                DstObj = foo
                            End If


                            If TypeOf (DstObj) Is List(Of Single) Then
                                Dim foo As New List(Of Single)
                                Dim DstSingle As Single
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstSingle)
                                    foo.Add(DstSingle)
                                Next
                                DstObj = foo
                            End If

                            If TypeOf (DstObj) Is List(Of Double) Then
                                Dim foo As New List(Of Double)
                                Dim DstDouble As Double
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstDouble)
                                    foo.Add(DstDouble)
                                Next
                                DstObj = foo
                            End If

                            If TypeOf (DstObj) Is List(Of Rectangle) Then
                                Dim foo As New List(Of Rectangle)
                                Dim DstRect As Rectangle
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstRect)
                                    foo.Add(DstRect)
                                Next
                                DstObj = foo
                            End If

                            If TypeOf (DstObj) Is List(Of RectangleF) Then
                                Dim foo As New List(Of RectangleF)
                                Dim DstRectF As RectangleF
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstRectF)
                                    foo.Add(DstRectF)
                                Next
                                DstObj = foo
                            End If

                            If TypeOf (DstObj) Is List(Of Size) Then
                                Dim foo As New List(Of Size)
                                Dim DstSize As Size
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstSize)
                                    foo.Add(DstSize)
                                Next
                                DstObj = foo
                            End If

                            If TypeOf (DstObj) Is List(Of SizeF) Then
                                Dim foo As New List(Of SizeF)
                                Dim DstSizeF As SizeF
                                For Each x As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                    Call StringToType(x, DstSizeF)
                                    foo.Add(DstSizeF)
                                Next
                                DstObj = foo
                            End If



                        ElseIf TypeOf (DstObj) Is IDictionary Then


                            ' Every value is parsed with a String destination, so values come back
                            ' as strings whatever type they were written from.
                            If TypeOf (DstObj) Is Dictionary(Of String, Object) Then

                                Dim foo As New Dictionary(Of String, Object)

                                If Not String.IsNullOrEmpty(Src) Then

                                    ' Example: "a|1|b|2|" splits into five parts. Indexes 0 and 2
                                    ' give {a:"1", b:"2"}, and the trailing empty part is skipped.
                                    For index = 0 To Src.Split("|"c).Length - 2 Step 2
                                        Dim key As String = Src.Split("|"c)(index)
                                        Dim value0 As String = Src.Split("|"c)(index + 1)
                                        Dim value As Object = String.Empty

                                        StringToType(value0, value)

                                        ' When a key appears more than once, the first occurrence
                                        ' is kept.
                                        If Not foo.ContainsKey(key) Then
                                            foo.Add(key, value)
                                        End If

                                    Next
                                End If

                                DstObj = foo

                            Else

                                DstObj = Src.ToString

                            End If

                        ElseIf TypeOf (DstObj) Is Pen Then

                            ' Expects the three parts written by TypeToString for a Pen:
                            ' color;width;dash style.
                            Dim p As New Pen(Color.Empty)
                            Dim PenValue As Integer
                            Dim PenWidth As Single

                            p.Color = StringToType(Src.Split(";"c)(0), Color.Empty)
                            p.Width = StringToType(Src.Split(";"c)(1), PenWidth)
                            p.DashStyle = StringToType(Src.Split(";"c)(2), PenValue)

                            DstObj = p

                        ElseIf TypeOf (DstObj) Is SolidBrush Then

                            Dim BrushValue As Integer

                            ' The text is read as one ARGB integer.
                            DstObj = New SolidBrush(Color.FromArgb(CInt(StringToType(Src, BrushValue))))


                        ElseIf DstObj.GetType.IsEnum Then

                            ' Parses into the enum's underlying numeric type, so the result is a
                            ' number, not an enum value.
                            DstObj = Convert.ChangeType(DstObj, [Enum].GetUnderlyingType(DstObj.GetType))
                            DstObj = StringToType(Src, DstObj)


                        Else
                            ' Unsupported destination types yield Nothing.
                            DstObj = Nothing
                        End If

                End Select

                Return DstObj



        End Select

    End Function

    ''' <summary>
    ''' Adds the key or overwrites its value. Because di is passed ByVal, a dictionary created here
    ''' for a Nothing argument exists only inside this call.
    ''' </summary>
    Public Sub AddToDic(ByVal di As Dictionary(Of String, Object), ByVal Key As String, ByVal Value As Object)
        '----------------------------------------------------------------------------------------------------
        If di Is Nothing Then di = New Dictionary(Of String, Object)
        If Not di.ContainsKey(Key) Then
            di.Add(Key, Value)
        Else
            di.Item(Key) = Value
        End If

    End Sub

    ''' <summary>
    ''' Same add-or-overwrite rule for byte-array values.
    ''' </summary>
    Public Sub AddToDic(ByVal di As Dictionary(Of String, Byte()), ByVal Key As String, ByVal Value() As Byte)
        '----------------------------------------------------------------------------------------------------
        If di Is Nothing Then di = New Dictionary(Of String, Byte())
        If Not di.ContainsKey(Key) Then
            di.Add(Key, Value)
        Else
            di.Item(Key) = Value
        End If

    End Sub

    ''' <summary>
    ''' Same add-or-overwrite rule for string values.
    ''' </summary>
    Public Sub AddToDic(ByVal di As Dictionary(Of String, String), ByVal Key As String, ByVal Value As String)
        '----------------------------------------------------------------------------------------------------
        If di Is Nothing Then di = New Dictionary(Of String, String)
        If Not di.ContainsKey(Key) Then
            di.Add(Key, Value)
        Else
            di.Item(Key) = Value
        End If

    End Sub


    ''' <summary>
    ''' Looks up an instance property by name, ignoring case and including non-public members. In
    ''' VB, controls declared WithEvents are exposed as properties, so this finds them. The result
    ''' is Nothing if the property is absent or its value is not a Control.
    ''' </summary>
    Public Function FindControl(ByVal BaseForm As Form, ByVal Name As String) As Control
        '----------------------------------------------------------------------------------------------------
        Dim prop As System.Reflection.PropertyInfo = BaseForm.GetType.GetProperty(
            Name,
            System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
            System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic
        )

        If prop IsNot Nothing Then
            Dim obj As Object = prop.GetValue(BaseForm, Nothing)
            If TypeOf (obj) Is Control Then Return CType(obj, Control)
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Deep copy made by serializing to memory and deserializing. Every object reached from
    ''' SrcObject must be serializable, or Serialize throws.
    ''' </summary>
    Public Sub CloneObject(ByVal SrcObject As Object, ByRef DstObject As Object)
        '----------------------------------------------------------------------------------------------------
        Dim mem As New IO.MemoryStream()
        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        formatter.Serialize(mem, SrcObject)
        mem.Seek(0, IO.SeekOrigin.Begin)
        DstObject = formatter.Deserialize(mem)
        mem.Close()


    End Sub

    ''' <summary>
    ''' Raises opacity from 0.1 in steps of 0.1 about every 20 ms, roughly nine steps. The loop
    ''' blocks the calling thread until the form is fully opaque.
    ''' </summary>
    Public Sub ShowForm(ByVal Form As System.Windows.Forms.Form)
        '----------------------------------------------------------------------------------------------------

        With Form

            .Opacity = 0.1
            Dim opStep As Single = 0.1
            Dim Dur As Integer = 20
            Dim mDelay As DateTime = Now
            While .Opacity < 1
                If Now.Subtract(mDelay).Milliseconds >= Dur Then
                    mDelay = Now
                    .Opacity = .Opacity + opStep
                End If
            End While
            ' Sets the final value exactly, whatever the last addition produced.
            .Opacity = 1

        End With

    End Sub

    ''' <summary>
    ''' Lowers opacity in steps of 0.05 about every 200 ms, about four seconds in total. It leaves
    ''' the form at opacity 0 without hiding or closing it.
    ''' </summary>
    Public Sub HideForm(ByVal Form As System.Windows.Forms.Form)
        '----------------------------------------------------------------------------------------------------

        Dim opStep As Single = 0.05

        Dim Dur As Integer = 200
        Dim mDelay As DateTime = Now

        With Form
            While .Opacity > 0
                If Now.Subtract(mDelay).Milliseconds >= Dur Then
                    mDelay = Now
                    .Opacity = .Opacity - opStep
                End If
            End While
        End With

    End Sub
    '----------------------------------------------------------------------------------------------------
    Public Function MyGetControl(ByVal BaseControl As Control, ByVal Key As String, ByRef L As List(Of Control), Optional ByVal ReturnAtFirstElement As Boolean = False) As Boolean
        '----------------------------------------------------------------------------------------------------
        Dim i As Integer
        Dim FitControl As Boolean

        ' Adds matching controls from the whole subtree below BaseControl, matching names
        ' case-insensitively. A Nothing key matches every control.
        If L Is Nothing Then L = New List(Of Control)

        Dim AbortSearch As Boolean = False

        If Key IsNot Nothing Then Key = Key.ToLower

        If BaseControl.HasChildren Then
            For i = 0 To BaseControl.Controls.Count - 1


                With BaseControl.Controls.Item(i)

                    FitControl = False

                    If Key Is Nothing Then
                        FitControl = True
                    ' Names shorter than the key are skipped, which also keeps the Substring calls
                    ' in range.
                    ElseIf .Name.Length >= Key.Length Then

                        Key = Key.ToLower

                        ' "*ok" matches names ending in "ok", such as "btnOk". "btn*" matches
                        ' names starting with "btn". Any other key must equal the whole name. "*"
                        ' alone matches every name.
                        If Key.StartsWith("*") Then
                            If Key.Substring(1) = .Name.ToLower.Substring(.Name.Length - (Key.Length - 1), Key.Length - 1) Then FitControl = True
                        ElseIf Key.EndsWith("*") Then
                            If Key.Substring(0, Key.Length - 1) = .Name.ToLower.Substring(0, Key.Length - 1) Then FitControl = True
                        ElseIf Key = .Name.ToLower() Then
                            FitControl = True
                        End If

                    End If

                    If FitControl Then
                        L.Add(BaseControl.Controls.Item(i))
                        ' The flag only stops the descent into the matched control's children. Its
                        ' later siblings are still tested, and the recursive call runs with the
                        ' flag's default.
                        If ReturnAtFirstElement Then AbortSearch = True
                    End If

                    If Not AbortSearch Then Call MyGetControl(BaseControl.Controls.Item(i), Key, L)


                End With

            Next 'begin again

        End If

        ' Reports whether L holds any control at all, including entries it held before this call.
        If L.Count - 1 > -1 Then
            Return True
        Else
            Return False
        End If

    End Function


End Module
End Namespace
