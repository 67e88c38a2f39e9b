Imports [lib] = MAINInterface.TB.Math.modMath

Namespace TB.Controls

  Public Module modControls

#Region "Various funs for RTBs..."

    ''' <summary>
    ''' Render the contents of a RichTextBox in a Bitmap object.
    ''' </summary>
    ''' <param name="RtbBase">The RichTextBox.</param>
    ''' <param name="bm">The target Bitmap object.</param>
    Public Sub RichTextBoxToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap)
      RichTextBoxToBitmap(RtbBase, bm, Nothing, 0, 0)
    End Sub

    ''' <summary>
    ''' Render the contents of a RichTextBox in a Bitmap object.
    ''' </summary>
    ''' <param name="RtbBase">The RichTextBox.</param>
    ''' <param name="bm">The target Bitmap object.</param>
    ''' <param name="RtbDummy">The second RichTextBox for the 'rendering' process.
    ''' If you pass a RichTextBox control here then the original 'RtbBase'
    ''' contents won't be modified during the 'RtbBase' rendering operation.</param>
    ''' <param name="LineCountBefore">Specifies the 'raw' text lines count.</param>
    ''' <param name="LineCountAfter">Specifies the 'processed' text lines count.</param>
    Public Sub RichTextBoxToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap,
                                 ByVal RtbDummy As RichTextBox, ByRef LineCountBefore As Integer, ByRef LineCountAfter As Integer)

      Dim align As System.Windows.Forms.HorizontalAlignment
      Dim AlignOffset As PointF
      Dim sz As SizeF
      Dim sf As New StringFormat(StringFormat.GenericTypographic)
      Dim sbrush As New SolidBrush(Color.Empty)
      Dim topmargin As Integer = 2
      Dim textheight As Single = 0.0F
      Dim AL As List(Of String) = New List(Of String)
      Dim IsRendering As Boolean = False
      Dim RtbTemp As New RichTextBox
      Dim ownDummy As Boolean = RtbDummy Is Nothing
      ' RichTextBox.Text separates lines with a line feed only. The split and the inserted wrap
      ' breaks both use it.
      Dim NewLine$ = vbLf
      ' Working on a copy leaves RtbBase's text and selection untouched. RtbDummy ends up holding
      ' the wrapped text.
      RtbTemp.Rtf = RtbBase.Rtf

      ' Use a secondary RichTextBox,
      ' i.e. don't modify the original RichTextBox 'RtbBase'.
      If RtbDummy Is Nothing Then RtbDummy = New RichTextBox

      ' BeautifyIt1
      Dim idx As Integer = 0
      For idx = 0 To RtbTemp.TextLength - 1
        ' The bound is fixed when the loop starts, so idx can pass the shortened text.
        If idx < RtbTemp.TextLength AndAlso RtbTemp.Text.Substring(idx, 1) = vbCr Then
          RtbTemp.SelectionStart = idx
          RtbTemp.SelectionLength = 1
          RtbTemp.SelectedText = String.Empty
          idx -= 1
        End If
      Next

      ' Set rendering parameters.
      sf.Dispose()
      sf = StringFormat.GenericTypographic
      sf.Trimming = StringTrimming.None ' very important
      ' Each character is measured on its own. Without MeasureTrailingSpaces a lone space measures
      ' zero width under GenericTypographic, and words would run together.
      sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces ' very important

      ' Copy the base RichTextBox contents to the dummy RTB.
      RtbDummy.Rtf = RtbTemp.Rtf

      ' The Graphics is disposed here; bm stays owned by the caller.
      Using g As Graphics = Graphics.FromImage(bm)

        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        ' This overrides the previous hint, so text is drawn with AntiAlias.
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

DrawLinesLoop:

        AL.Clear()
        AL.AddRange(RtbTemp.Text.Split(NewLine))

        ' LineCountBefore counts the input lines, LineCountAfter the lines after wrap breaks were
        ' inserted.
        If IsRendering Then
          LineCountAfter = AL.Count
        Else
          LineCountBefore = AL.Count
        End If

        Dim posx As Single = topmargin
        Dim posy As Single = 2.0
        Dim count As Integer = 0
        Dim RtbDummyDeltaLen As Integer = 0

        ' Enumerate the (raw) text lines.
        For idxline As Integer = 0 To AL.Count - 1

          ' The appended space stands in for the line-feed separator that Split removed, so count
          ' also steps over that character and stays aligned with positions in RtbTemp.Text. It
          ' also adds one space width to the measured line.
          Dim line$ = AL(idxline) & " "

          Dim lpos As New PointF(posx, posy)
          Dim lposx As Single = posx
          Dim LineBreak As Boolean = True
          textheight = 0.0F

          ' Each line runs through this loop twice. The first iteration only measures, to get the
          ' line width for alignment. The second draws the same characters at the offset computed
          ' from that width.
          Do

            ' Enumerate every (RTF) character.
            For charidx As Integer = 0 To line.Length - 1

              ' Selecting one character at a time is how its font, colour and alignment are read.
              RtbTemp.SelectionStart = count
              RtbTemp.SelectionLength = 1
              align = RtbTemp.SelectionAlignment
              Dim currch$ = RtbTemp.SelectedText
              Dim font As Font = RtbTemp.SelectionFont
              Dim col As Color = RtbTemp.SelectionColor
              sbrush.Color = col

              Dim charsFitted As Integer = 0
              Dim linesFilled As Integer = 0

              Dim fits As SizeF = g.MeasureString(currch,
                                                  font, bm.Size, sf,
                                                  charsFitted, linesFilled)

              Dim charSize = fits.ToPointF
              sz = New SizeF(charSize.X, charSize.Y)

              If IsRendering Then
                If currch = " " Then
                  currch += vbBack ' "None" Trimming also trim the last whitespace char..
                End If
              End If

              If Not LineBreak And IsRendering Then
                g.DrawString(currch, font, sbrush, AlignOffset.X + posx, AlignOffset.Y + posy, sf)
              End If

              ' The advance uses the width measured before any backspace was appended to a space.
              posx += sz.Width

              If LineBreak And Not IsRendering Then

                lposx += sz.Width

                ' The wrap threshold is in pixels. With a 200 px wide bitmap and topmargin 2, a
                ' line wraps once its right edge passes x = 197. topmargin also serves as the
                ' starting x of every line.
                If lposx > bm.Width - 1 - topmargin Then

                  ' count indexes RtbTemp, which this pass leaves unchanged, while every inserted
                  ' break shifts later text in RtbDummy by one. The running delta maps RtbTemp
                  ' positions onto RtbDummy.
                  RtbDummy.SelectionStart = count + RtbDummyDeltaLen

                  ' The break goes after the nearest space, backspace or carriage return before
                  ' the overflowing character, so the overflowing word moves whole to the next
                  ' line.
                  Dim lastspace As Integer = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
                  Dim firstspace As Integer = RtbDummy.Text.LastIndexOf(CChar(vbBack), RtbDummy.SelectionStart - 1)
                  Dim laststraightline As Integer = RtbDummy.Text.LastIndexOf(CChar(vbCr), RtbDummy.SelectionStart - 1)
                  Dim lastlinefeed As Integer = RtbDummy.Text.LastIndexOf(CChar(vbLf), RtbDummy.SelectionStart - 1)

                  Dim EndIdx As Integer = System.Math.Max(lastspace, System.Math.Max(firstspace, laststraightline))

                  ' With no such character after the last line feed, the selection stays at the
                  ' overflowing character, and the break splits the word there.
                  If (EndIdx > lastlinefeed) Then
                    RtbDummy.SelectionStart = EndIdx + 1
                  Else
                    EndIdx = 0
                  End If

                  Dim movedStart As Integer = RtbDummy.SelectionStart - RtbDummyDeltaLen
                  RtbDummy.SelectedText = NewLine

                  RtbDummyDeltaLen += NewLine.Length

                  ' After a break the measured width restarts one pixel past the line's starting
                  ' x, plus the width of the characters moved to the new line.
                  lposx = topmargin + 1
                  For k As Integer = movedStart To count
                    RtbTemp.SelectionStart = k
                    RtbTemp.SelectionLength = 1
                    lposx += g.MeasureString(RtbTemp.SelectedText, RtbTemp.SelectionFont, bm.Size, sf).Width
                  Next

                End If

              End If
              textheight = System.Math.Max(textheight, sz.Height)

              count += 1

            Next

            If Not LineBreak Then Exit Do

            ' Rewinds count to the line's first character so the drawing iteration reads the same
            ' characters, fonts and colours.
            count -= line.Length

            ' align holds the value from the last selection made in the line, i.e. from its final
            ' character.
            Select Case align
              Case HorizontalAlignment.Left : AlignOffset = New PointF(0.0, 0.0)
              ' Offsets use the measured width posx - lpos.X. With a 200 px bitmap and a 120 px
              ' line, that gives 40 px when centred and 80 px when right-aligned.
              Case HorizontalAlignment.Center : AlignOffset = New PointF((bm.Width - (posx - lpos.X)) / 2.0, 0.0)
              Case HorizontalAlignment.Right : AlignOffset = New PointF(bm.Width - (posx - lpos.X), 0.0)
            End Select

            LineBreak = False
            posy = lpos.Y
            posx = lpos.X

          Loop

          count += 1
          count -= 1

          ' Line spacing is the height of the line's tallest character, kept above.
          posx = topmargin
          posy += textheight

        Next

        ' The first pass only inserts wrap breaks into RtbDummy. The wrapped text is then loaded
        ' into RtbTemp and the same loop runs again to draw it, this time filling LineCountAfter.
        If Not IsRendering Then
          IsRendering = True
          AL.Clear()
          RtbTemp.Rtf = RtbDummy.Rtf
          GoTo DrawLinesLoop
        End If

      End Using
      sbrush.Dispose()
      RtbTemp.Dispose()
      If ownDummy Then RtbDummy.Dispose()

    End Sub

    ''' <summary>
    ''' Returns a String that represents the current Combination.
    ''' </summary>
    ''' <param name="Src">Input data.</param>
    ''' <returns>String.</returns>
    Public Function TypeToString(ByVal Src As Object) As String

      ''' ###########################################
      ''' ################ Enums
      ''' ###########################################

      Dim Res As String = String.Empty

      ''' ###########################################
      ''' ################ Invalids
      ''' ###########################################

      If (Src Is Nothing) Then
        ' Nothing becomes an empty string.
        Return String.Empty
      ElseIf Src.GetType.IsEnum Then
        ' Enums are written as their underlying number through the numeric branches below.
        ' Underlying types without a branch, such as Short, fall through to ToString.
        Src = Convert.ChangeType(Src, [Enum].GetUnderlyingType(Src.GetType))
        ' Now continue due underlying type is already known..
      End If

      ' Dispatch compares simple type names only, so any type whose Name equals one listed here
      ' takes that branch.
      Dim Type As String = Src.GetType.Name

      ''' ###########################################
      ''' ################ Common, direct conversion
      ''' ###########################################

      If Type = GetType(String).Name Then
        '' String
        Res = CType(Src, String)
      ElseIf Type = GetType(Boolean).Name Then
        '' Two control ellipse
        If CType(Src, Boolean) = True Then
          Res = "1"
        Else
          Res = "0"
        End If
      ElseIf Type = GetType(Byte).Name Then
        '' Byte 0 -255, one control ..
        Res = CType(Src, Byte).ToString("0")
      ElseIf Type = GetType(Integer).Name Then
        '' Integer 32 Bit
        Res = CType(Src, Integer).ToString("0")
      ElseIf Type = GetType(Long).Name Then
        '' Long 64 Bit
        Res = CType(Src, Long).ToString("0")
      ElseIf Type = GetType(Single).Name Then
        '' Single, Float 32 bit
        Res = CType(Src, Single).ToString().Replace(Math.modMath.DecimalPoint(), ".")
        If Res.Length = 0 Then Res = "0"
      ElseIf Type = GetType(Double).Name Then
        '' Double 64 Bit
        Res = CType(Src, Double).ToString().Replace(Math.modMath.DecimalPoint(), ".")

      ''' ###########################################
      ''' ################ Vector und Rotation direkt umwandeln 
      ''' ###########################################

      ElseIf Type = GetType(Drawing.Point).Name Then
        '' =>Point
        Dim v As Drawing.Point = CType(Src, Drawing.Point)
        Res = String.Format("{0:0};{1:0}", v.X, v.Y)

      ElseIf Type = GetType(Drawing.PointF).Name Then
        '' =>PointF
        Dim v As Drawing.PointF = CType(Src, Drawing.PointF)
        Dim a As Single = v.X
        Dim b As Single = v.Y
        ' The components go through the Single branch, e.g. "1.5;2".
        Res = TypeToString(a) & ";" & TypeToString(b)

      ElseIf Type = GetType(Drawing.Rectangle).Name Then
        '' =>Rectangle
        Dim v As Drawing.Rectangle = CType(Src, Drawing.Rectangle)
        ' Written as "x;y;w;h;" with a trailing separator; the parser only needs four parts.
        Res = String.Format("{0:0};{1:0};{2:0};{3:0};", v.X, v.Y, v.Width, v.Height)

      ElseIf Type = GetType(Drawing.RectangleF).Name Then
        '' =>RectangleF
        Dim v As Drawing.RectangleF = CType(Src, Drawing.RectangleF)
        ' Formatted with the current culture's decimal separator, unlike the Single branch.
        Res = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};",
                            v.X, v.Y, v.Width, v.Height)

      ElseIf Type = GetType(Drawing.Size).Name Then
        '' =>Size
        Dim v As Drawing.Size = CType(Src, Drawing.Size)
        Res = String.Format("{0:0};{1:0}", v.Width, v.Height)

      ElseIf Type = GetType(Drawing.SizeF).Name Then
        '' =>SizeF
        Dim v As Drawing.SizeF = CType(Src, Drawing.SizeF)
        Res = String.Format("{0:0.00000000};{1:0.00000000}", v.Width, v.Height)

        ''' ###########################################
        ''' ################ DatenTypen straight forward umwandeln 
        ''' ###########################################

      ElseIf Type = GetType(IntPtr).Name Then
        '' =>IntPtr 
        Dim v As IntPtr = CType(Src, IntPtr)
        Dim i As Long = v.ToInt64
        Res = i.ToString("0")

      ElseIf Type = GetType(Drawing.Color).Name Then
        '' =>Color store ARB as integer
        Dim c As Color = CType(Src, Color)
        ' Stored as the signed ARGB integer, so opaque red is -65536. A named colour comes back as
        ' a plain ARGB colour.
        Dim i As Integer = c.ToArgb
        Res = i.ToString("0")

      ElseIf Type = GetType(Date).Name Then
        '' =>Date store ticks as long
        Dim d As DateTime = CType(Src, DateTime)
        ' DateTimeKind is not stored.
        Dim i As Long = d.Ticks
        Res = i.ToString("0")

      ElseIf Type = GetType(Char).Name Then
        '' =>Char store ticks as int
        Dim c As Char = CType(Src, Char)
        Dim i As Integer = AscW(c)
        Res = i.ToString("0")

        ''' ###########################################
        ''' ################ Konvertierung mit Kontroll Chars 
        ''' ###########################################  

      ElseIf Type = GetType(System.Drawing.Drawing2D.GraphicsPath).Name Then
        '' =>A path store like "x;y;x;y"
        Dim PI As New List(Of String)
        ' Only PathPoints are kept, giving "x;y;x;y"; point types and figure boundaries are lost.
        For Each p As PointF In CType(Src, Drawing2D.GraphicsPath).PathPoints
          PI.Add(TypeToString(p))
        Next
        Res = String.Join(";", PI.ToArray) ' For a nicer "readable rtb-format" use vbTab instead of ";".

        ''' ###########################################
        ''' ################ ArrayList: sequences of control chars 
        ''' ###########################################  

      ElseIf TypeOf Src Is System.Collections.IList Then
        '' an ArrayList store like "t1|t2|t3"
        Dim Liste As System.Collections.IList = CType(Src, System.Collections.IList)
        For Each item As Object In Liste
          ' Every item is followed by "|", e.g. "1|2|", so splitting the result yields an empty
          ' last piece.
          Res = Res & TypeToString(item) & "|" ' For a nicer "readable rtb-format" use vbTab instead of "|".
        Next

      ''' ###########################################
      ''' ################ check RTB Format
      ''' ###########################################

      ElseIf TypeOf Src Is System.Collections.IDictionary Then
        '' a Dictionary(Of String, Object) is stored as "key|value|" pairs, any other with ToString
        If TypeOf Src Is Dictionary(Of String, Object) Then
          For Each kv As KeyValuePair(Of String, Object) In CType(Src, Dictionary(Of String, Object))
            Res &= kv.Key & "|" & TypeToString(kv.Value) & "|"
          Next
        Else
          Res = Src.ToString
        End If

      ElseIf TypeOf Src Is System.Drawing.Pen Then
        '' =>Pen -> color;width;dashstyle
        Dim v As Pen = Src
        ' A black solid pen of width 1 gives "-16777216;1;0".
        Res = TypeToString(v.Color) & ";" & TypeToString(v.Width) & ";" & TypeToString(CInt(v.DashStyle))

      ElseIf TypeOf Src Is System.Drawing.SolidBrush Then
        '' =>SolidBrush -> only Color;
        Dim v As SolidBrush = Src
        Res = TypeToString(v.Color)

      Else
        '' =>Object -> Override the ToString Function for object...
        Res = Src.ToString

      End If

      Return Res

    End Function

    ''' <summary>
    ''' Returns a Type that is represented by the specified String.
    ''' An empty Instance of Type is created.
    ''' </summary>
    ''' <param name="Src">Input data.</param>
    ''' <returns>Type.</returns>
    Public Function StringToType(ByVal Src As String, ByVal DestinationType As Type) As Object
      ' With no instance, DstObj becomes a plain Object. Only branches chosen by DestinationType
      ' can then succeed; the IList, Pen, SolidBrush and enum branches test DstObj itself and end
      ' with Nothing.
      Return StringToType(Src, Nothing, DestinationType)
    End Function

    ''' <summary>
    ''' Returns an Object from a String.
    ''' </summary>
    ''' <param name="Src">Input data.</param>
    ''' <param name="DstObj">Object.</param>
    ''' <returns>Type.</returns>
    Public Function StringToType(ByVal Src As String, ByRef DstObj As Object) As Object
      If (DstObj Is Nothing) Then Return Nothing
      Dim DestinationType As Type = DstObj.GetType()
      ' DstObj is ByRef through both overloads, so the caller's variable also receives the parsed
      ' value.
      Return StringToType(Src, DstObj, DestinationType)
    End Function

    Private Function StringToType(ByVal Src As String, ByRef DstObj As Object,
                                  ByVal DestinationType As Type) As Object

      Dim fb As Boolean = False

      If Src Is Nothing Then Return Nothing
      If DstObj Is Nothing Then DstObj = New Object
      Dim ReturnError As Boolean = True ' If simulation return correct calculated error values

      ' Matching is by simple type name, as in TypeToString. Integer targets are floored and
      ' wrapped by Mod; for Byte, 300.7 becomes 300 and then 44.
      If DestinationType.Name = GetType(String).Name Then
        '' String
        DstObj = Src
      ElseIf DestinationType.Name = GetType(Boolean).Name Then
        '' Two control ellipse
        DstObj = math.modMath.BooleanConverter(Src)
      ElseIf DestinationType.Name = GetType(Byte).Name Then
        '' Byte 0 -255, one control ..
        DstObj = Byte.Parse(System.Math.Floor([lib].myVal(Src, False)) Mod 256)
      ElseIf DestinationType.Name = GetType(Integer).Name Then
        '' Integer 32 Bit
        DstObj = Integer.Parse(System.Math.Floor([lib].myVal(Src, False)) Mod 2147483648.0)
      ElseIf DestinationType.Name = GetType(Long).Name Then
        '' Long 64 Bit
        DstObj = Long.Parse(System.Math.Floor([lib].myVal(Src, False)) Mod &H7FFFFFFFFFFFFFFFL)
      ElseIf DestinationType.Name = GetType(Single).Name Then
        '' Single, Float 32 bit
        DstObj = Single.Parse([lib].myVal(Src, False) Mod CDbl(Single.MaxValue))
      ElseIf DestinationType.Name = GetType(Double).Name Then
        '' Double 64 Bit
        DstObj = Double.Parse([lib].myVal(Src, False) Mod Double.MaxValue)

      ElseIf DestinationType.Name = GetType(System.Drawing.Point).Name Then
        '' =>Point
        If Src.Contains(";") Then DstObj = New System.Drawing.Point(
           [lib].myVal(Src.Split(CType(";", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(1), ReturnError))

      ElseIf DestinationType.Name = GetType(System.Drawing.PointF).Name Then
        '' =>PointF
        If Src.Split(CType(";", Char())).Length >= 2 Then
          ' Text is split on ";" first, then ",". When neither gives enough parts, DstObj is
          ' returned as passed in.
          DstObj = New PointF(
           [lib].myVal(Src.Split(CType(";", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(1), ReturnError))
        ElseIf Src.Split(CType(",", Char())).Length >= 2 Then
          DstObj = New PointF(
           [lib].myVal(Src.Split(CType(",", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(1), ReturnError))
        End If

      ElseIf DestinationType.Name = GetType(System.Drawing.Rectangle).Name Then
        '' =>Rectangle
        If Src.Split(CType(";", Char())).Length >= 4 Then
          DstObj = New System.Drawing.Rectangle(
           [lib].myVal(Src.Split(CType(";", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(1), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(2), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(3), ReturnError))
        ElseIf Src.Split(CType(",", Char())).Length >= 4 Then
          DstObj = New System.Drawing.Rectangle(
           [lib].myVal(Src.Split(CType(",", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(1), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(2), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(3), ReturnError))
        End If

      ElseIf DestinationType.Name = GetType(System.Drawing.RectangleF).Name Then
        '' =>RectangleF
        If Src.Split(CType(";", Char())).Length >= 4 Then
          DstObj = New System.Drawing.RectangleF(
           [lib].myVal(Src.Split(CType(";", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(1), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(2), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(3), ReturnError))
        ElseIf Src.Split(CType(",", Char())).Length >= 4 Then
          DstObj = New System.Drawing.RectangleF(
           [lib].myVal(Src.Split(CType(",", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(1), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(2), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(3), ReturnError))
        End If

      ElseIf DestinationType.Name = GetType(System.Drawing.Size).Name Then
        '' =>Size
        If Src.Split(CType(";", Char())).Length >= 2 Then
          DstObj = New System.Drawing.Size(
           [lib].myVal(Src.Split(CType(";", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(1), ReturnError))
        ElseIf Src.Split(CType(",", Char())).Length >= 2 Then
          DstObj = New System.Drawing.Size(
           [lib].myVal(Src.Split(CType(",", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(1), ReturnError))
        End If

      ElseIf DestinationType.Name = GetType(System.Drawing.SizeF).Name Then
        '' =>SizeF
        If Src.Split(CType(";", Char())).Length >= 2 Then
          DstObj = New System.Drawing.SizeF(
           [lib].myVal(Src.Split(CType(";", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(";", Char()))(1), ReturnError))
        ElseIf Src.Split(CType(",", Char())).Length >= 2 Then
          DstObj = New System.Drawing.SizeF(
           [lib].myVal(Src.Split(CType(",", Char()))(0), ReturnError),
           [lib].myVal(Src.Split(CType(",", Char()))(1), ReturnError))
        End If

      ElseIf DestinationType.Name = GetType(IntPtr).Name Then
        '' =>IntPtr 
        Dim ip As Long = 0
        If Not Long.TryParse(Src, ip) Then ip = CInt([lib].myVal(Src, False) Mod &H7FFFFFFF)
        DstObj = New IntPtr(ip)

      ElseIf DestinationType.Name = GetType(System.Drawing.Color).Name Then
        '' =>Color
        If Src.Contains(";") Then
          ' Four-part text is read as A;R;G;B in that order.
          DstObj = System.Drawing.Color.FromArgb(
           [lib].myVal(Src.Split(CType(";", Char()))(0), True),
          [lib].myVal(Src.Split(CType(";", Char()))(1), True),
           [lib].myVal(Src.Split(CType(";", Char()))(2), True),
          [lib].myVal(Src.Split(CType(";", Char()))(3), True))
        ElseIf Src.Contains(",") Then
          DstObj = System.Drawing.Color.FromArgb(
           [lib].myVal(Src.Split(CType(",", Char()))(0), True),
          [lib].myVal(Src.Split(CType(",", Char()))(1), True),
           [lib].myVal(Src.Split(CType(",", Char()))(2), True),
          [lib].myVal(Src.Split(CType(",", Char()))(3), True))
        Else
          ' A single number is the signed ARGB value written by TypeToString. Mod &H7FFFFFFF
          ' leaves it unchanged, so -65536 stays opaque red.
          DstObj = System.Drawing.Color.FromArgb([lib].myVal(Src, False) Mod &H7FFFFFFF)
        End If

      ElseIf DestinationType.Name = GetType(System.DateTime).Name Then
        '' =>Date , store Ticks as Long
        Dim Ticks As Long = 0L
        ' Unparsable ticks give Date.MinValue.
        Long.TryParse(Src, Ticks)
        DstObj = New DateTime(Ticks)

      ElseIf DestinationType.Name = GetType(Char).Name Then
        '' =>Char , store Ticks as  Integer
        DstObj = ChrW([lib].myVal(Src, False) Mod &H7FFFFFFF)

      ElseIf DestinationType.Name = GetType(System.Drawing.Drawing2D.GraphicsPath).Name Then
        '' =>A path store like "x;y;x;y;etc"
        Dim PI As New List(Of PointF)
        ' Points are read in pairs "x;y". An odd number of parts makes the last pair's second
        ' index fall out of range.
        For i As Integer = 0 To Src.Split(CType(";", Char())).Length - 1 Step 2
          Dim C As PointF
          C = StringToType(Src.Split(CType(";", Char()))(i) & ";" & Src.Split(CType(";", Char()))(i + 1), C)
          PI.Add(C)
        Next
        Dim GP As New Drawing2D.GraphicsPath()
        ' AddLines joins the points into one connected line figure.
        GP.AddLines(PI.ToArray())
        DstObj = GP

      ElseIf TypeOf DstObj Is System.Collections.IList Then
        '' "NB: Nur gleiche Typen können behandelt werden !"
        ' It is very difficult to create from an ArrayList an isolated List(OfX) Type , if 
        ' you know how you can do this, please give me a hint
        ' I stay with a dirty workaround for the user.
        Dim GenericListType As Type = ComponentModel.TypeDescriptor.GetReflectionType(DstObj)

        If TypeOf DstObj Is System.Collections.Generic.List(Of Integer) Then

          '' Integer
          Dim LI = New List(Of Integer)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim i As Integer
            StringToType(st1, i)
            LI.Add(i)
          Next
          DstObj = LI

        End If

        If TypeOf DstObj Is System.Collections.Generic.List(Of Point) Then

          '' Punkte
          Dim LI = New List(Of Point)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim tmp2 As Point
            StringToType(st1, tmp2)
            LI.Add(tmp2)
          Next
          DstObj = LI

        End If

        If TypeOf DstObj Is System.Collections.Generic.List(Of System.Drawing.PointF) Then
          '' Punkte Float (Kommata! -> Punkte in der XY-Funktionsebene, mit Strichpunkten -> Punkte in der Formebene)
          Dim LI = New List(Of PointF)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim tmp2 As PointF
            StringToType(st1, tmp2)
            LI.Add(tmp2)
          Next
          DstObj = LI
        End If

        If TypeOf DstObj Is System.Collections.Generic.List(Of Single) Then

          '' Punkte Floats
          Dim LI = New List(Of Single)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim SS As Single
            StringToType(st1, SS)
            LI.Add(SS)
          Next
          DstObj = LI

        End If

        If TypeOf DstObj Is System.Collections.Generic.List(Of Double) Then

          '' Punkte Double
          Dim LI = New List(Of Double)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim DD As Double
            StringToType(st1, DD)
            LI.Add(DD)
          Next
          DstObj = LI

        End If

        If TypeOf DstObj Is System.Collections.Generic.List(Of System.Drawing.Rectangle) Then

          '' Rectangle
          Dim LI = New List(Of Rectangle)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim rec As Rectangle
            StringToType(st1, rec)
            LI.Add(rec)
          Next
          DstObj = LI

        End If

        If TypeOf DstObj Is System.Collections.Generic.List(Of System.Drawing.RectangleF) Then

          '' RectangleF
          Dim LI = New List(Of RectangleF)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim rec As RectangleF
            StringToType(st1, rec)
            LI.Add(rec)
          Next
          DstObj = LI

        End If

        If TypeOf DstObj Is System.Collections.Generic.List(Of System.Drawing.Size) Then

          '' Size
          Dim LI = New List(Of Size)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim tmp2 As Size
            StringToType(st1, tmp2)
            LI.Add(tmp2)
          Next
          DstObj = LI

        End If


        If TypeOf DstObj Is System.Collections.Generic.List(Of System.Drawing.SizeF) Then

          '' SizeF
          Dim LI = New List(Of SizeF)
          For Each r As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim st1 As String = r
            Dim tmp2 As SizeF
            StringToType(st1, tmp2)
            LI.Add(tmp2)
          Next
          DstObj = LI

        End If

      ElseIf TypeOf DstObj Is System.Collections.IDictionary Then
        '' "key|value|" pairs back into a Dictionary(Of String, Object), the values as text
        If TypeOf DstObj Is Dictionary(Of String, Object) Then
          Dim di As New Dictionary(Of String, Object)
          Dim parts As String() = Src.Split("|"c)
          For i As Integer = 0 To parts.Length - 2 Step 2
            If Not di.ContainsKey(parts(i)) Then di.Add(parts(i), parts(i + 1))
          Next
          DstObj = di
        Else
          DstObj = Src.ToString
        End If

      ElseIf TypeOf DstObj Is System.Drawing.Pen Then
        '' =>Pen color;width;dashstyle 
        Dim s As Pen = New Pen(Color.Empty)
        Dim cv As Color
        Dim iv As Integer
        Dim sv As Single
        ' The parts follow TypeToString's order color;width;dashstyle.
        s.Color = CType(StringToType(Src.Split(CType(";", Char()))(0), cv), Color)
        ' The width passes through the Single branch, so a fractional width survives.
        s.Width = CType(StringToType(Src.Split(CType(";", Char()))(1), sv), Single)
        s.DashStyle = CType(StringToType(Src.Split(CType(";", Char()))(2), iv), Drawing2D.DashStyle)
        DstObj = s

      ElseIf TypeOf DstObj Is System.Drawing.SolidBrush Then
        '' =>SolidBrush Color;
        Dim s As New SolidBrush(Color.Empty)
        Dim iv As Integer
        Dim b As Integer = CType(StringToType(Src, iv), Integer)
        s = New SolidBrush(Color.FromArgb(b))
        DstObj = s

      ElseIf DstObj.GetType.IsEnum Then
        ' The target is turned into its underlying number, and the result is that number, not an
        ' enum value.
        DstObj = Convert.ChangeType(DstObj, [Enum].GetUnderlyingType(DstObj.GetType))
        DstObj = StringToType(Src, DstObj)

      Else
        ' Types without a branch yield Nothing.
        DstObj = Nothing

      End If
      Return DstObj

    End Function

    Public Sub AddToDic(ByVal di As Dictionary(Of String, Object), ByVal Key As String, ByVal Value As Object)
      If di Is Nothing Then di = New Dictionary(Of String, Object)
      ' Inserts or overwrites the value; a Nothing Key throws from the dictionary.
      If Not (di.ContainsKey(Key)) Then
        di.Add(Key, Value)
      Else
        di.Item(Key) = Value
      End If
    End Sub

    Public Sub AddToDic(ByVal di As Dictionary(Of String, Byte()), ByVal Key As String, ByVal Value As Byte())
      If di Is Nothing Then di = New Dictionary(Of String, Byte())
      If Not (di.ContainsKey(Key)) Then
        di.Add(Key, Value)
      Else
        di.Item(Key) = Value
      End If
    End Sub

    Public Sub AddToDic(ByVal di As Dictionary(Of String, String), ByVal Key As String, ByVal Value As String)
      If di Is Nothing Then di = New Dictionary(Of String, String)
      If Not (di.ContainsKey(Key)) Then
        di.Add(Key, Value)
      Else
        di.Item(Key) = Value
      End If
    End Sub

#End Region

    Public Function FindControl(ByVal BaseForm As Form, ByVal Name As String) As Control

      ' Only properties are searched. VB exposes WithEvents control variables as properties, so
      ' controls held in plain fields are not found. Two properties differing only by case make
      ' GetProperty throw AmbiguousMatchException.
      Dim pi As Reflection.PropertyInfo = BaseForm.GetType().GetProperty(Name, Reflection.BindingFlags.NonPublic Or
                                                                                                              Reflection.BindingFlags.Public Or
                                                                                                              Reflection.BindingFlags.Instance Or
                                                                                                              Reflection.BindingFlags.IgnoreCase)
      If (pi IsNot Nothing) Then

        Dim obj As Object = pi.GetValue(BaseForm, Nothing)
        ' A matching property that is not a Control gives Nothing.
        If TypeOf obj Is Control Then Return CType(obj, Control)

      End If

      Return Nothing

    End Function

    Public Sub CloneObject(ByVal SrcObject As Object, ByRef DstObject As Object)

      Dim MStream As New System.IO.MemoryStream()
      Dim Formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()

      ' Every object in the graph must be marked Serializable, or Serialize throws. The copy
      ' shares no references with the source.
      Formatter.Serialize(MStream, SrcObject)
      ' Rewind so Deserialize reads from the start of the stream.
      MStream.Seek(0, System.IO.SeekOrigin.Begin)
      DstObject = Formatter.Deserialize(MStream)
      MStream.Close()

    End Sub

    Public Sub ShowForm(ByVal Form As Form)

      With Form

        ' Set the form Opacity to the min value.
        .Opacity = 0.1

        ' Used in the form Opacity increment function.
        Dim OpacityDelta As Single = 0.1F

        ' milliseconds Timer interval.
        Dim t = 20

        ' Make the form 'appear' by changing its Opacity progressively.

        Dim tmr As DateTime = Now

        ' This busy loop blocks the calling thread and processes no messages. Starting at 0.1 and
        ' adding 0.1 at least every 20 ms takes about nine steps. The Opacity setter clamps values
        ' above 1, which ends the loop. Only Opacity changes; the form is not shown here.
        Do While .Opacity < 1

          ' Use this millisec timer instead the Timer control,
          ' its more accurate and allows a nice animation effect.

          If Now.Subtract(tmr).Milliseconds >= t Then

            tmr = Now

            .Opacity += OpacityDelta

          End If

        Loop

        ' Completly visible, no alpha.
        .Opacity = 1

      End With

    End Sub

    Public Sub HideForm(ByVal Form As Form)

      ' milliseconds Timer interval.
      Dim t = 200

      Dim OpacityDelta As Single = 0.05F

      Dim tmr As DateTime = Now

      With Form

        ' From full opacity, 0.05 every 200 ms is about 20 steps, roughly 4 seconds. The setter
        ' clamps at 0, which ends the loop. The form is not hidden or closed.
        Do While .Opacity > 0

          If Now.Subtract(tmr).Milliseconds >= t Then

            tmr = Now

            .Opacity -= OpacityDelta

          End If

        Loop

      End With

    End Sub

    ''' <summary>
    ''' Recurse routine that gets controls on a Control object.
    ''' </summary>
    ''' <param name="BaseControl">The base Control.</param>
    ''' <param name="Key">Key, a String, the name of the Control to search for.</param>
    ''' <param name="L">The List(Of Control) to be filled.</param>
    ''' <param name="ReturnAtFirstElement">Ends the method routine when the 1st Control has been found.</param>
    ''' <returns>Boolean, True if there is any result, false otherwise.</returns>
    Function MyGetControl(ByVal BaseControl As Control, ByVal Key As String, ByRef L As List(Of Control), Optional ByVal ReturnAtFirstElement As Boolean = False) As Boolean

      ' Create the list where the results will be stored if not already created.
      If (L Is Nothing) Then L = New List(Of Control)

      ' Used in the 'ReturnAtFirstElement' feature.
      Dim foundit As Boolean = False

      ' Lowercasing the key makes every comparison below case-insensitive against
      ' ctrl.Name.ToLower.
      If Key IsNot Nothing Then
        ' The name of the Control to search for,
        ' in this case, lower case is used for case-insensitive matching.
        Key = Key.ToLower
      End If

      '' All Controls implement the HasChildren property but
      '' only the Controls based on the Control class can have children.

      If BaseControl.HasChildren Then

        For i As Integer = 0 To BaseControl.Controls.Count - 1 ' Enumarate the Base Control children.
          Dim ctrl As Control = BaseControl.Controls(i)

          ' When True adds the Control to the list.
          Dim lMatch As Boolean = False

          ' A Nothing key collects every descendant control.
          If Key Is Nothing Then
            ' No string at all means return all controls.

            lMatch = True

          Else
            ' Compare the string at the end of the Control.Name property 
            ' versus the string we are seraching for.

            If ctrl.Name.Length >= Key.Length Then

              ' Making both lower case stuff we get a case insensitive search.
              Key = Key.ToLower

              ' The length check above keeps the Substring ranges valid. "*box" matches names
              ' ending in "box" and "btn*" names starting with "btn". A lone "*" matches every
              ' name of at least one character.
              If Key.StartsWith("*") Then ' Key wildcard at Start.

                If Key.Substring(1) = ctrl.Name.ToLower.Substring((ctrl.Name.Length - (Key.Length - 1)), Key.Length - 1) Then
                  ' Alternative Control.Name.ToLower.EndsWith(Key.Substring(1))
                  '  Is important to remember that lenght of Key equal (ctrl.Name.Length - 1)
                  '  because first char of Key is the wildcard what we have to ignore.
                  lMatch = True
                End If

              ElseIf Key.EndsWith("*") Then ' Key wildcard at End.

                ' Compare the string at the start of the Control.Name property 
                ' versus the string we are seraching for.
                If Key.Substring(0, (Key.Length - 1)) = ctrl.Name.ToLower.Substring(0, (Key.Length - 1)) Then
                  ' Alternative Control.Name.ToLower.StartsWith(Key.Substring(0, (Key.Length - 1)))
                  '  Is important to remember that leght of Key equal (ctrl.Name.Length - 1)
                  '  because last char of Key is the wildcard what we have to ignore.
                  lMatch = True
                End If

              Else ' Without Key wildcard start or end.

                If Key = ctrl.Name.ToLower Then
                  lMatch = True
                End If

              End If

            End If ' LEN

          End If

          If lMatch Then
            ' Add the control the output List(Of Control).
            L.Add(ctrl)
            If ReturnAtFirstElement Then foundit = True
          End If

          ' After the first match with ReturnAtFirstElement the search ends, and later siblings
          ' are not tested. The recursive call does not pass ReturnAtFirstElement, so nested
          ' searches collect every match.
          If Not foundit Then

            ' Recurse the routine to find more Controls.
            MyGetControl(ctrl, Key, L)  ' Call recursivly

          End If
          If foundit Then Exit For

        Next

      End If

      ' True whenever L holds anything, including controls the caller added before the call.
      Return ((L.Count - 1) > -1)

    End Function

  End Module

End Namespace
