' Collects WinForms helpers: drawing rich text onto a bitmap with word wrapping, converting simple
' values to and from strings, upserting dictionary entries, finding controls, copying objects
' through binary serialization, and fading forms in and out. TypeToString and StringToType are a
' pair: the separators TypeToString writes (";" inside one value, "|" after each list or
' dictionary item) are the ones StringToType splits on, and both call themselves for nested
' elements. RichTextBoxToBitmap runs two passes over a working copy of the text. The first
' measures each row and inserts line breaks into a second box wherever a row is wider than the
' bitmap. The second reloads that wrapped text and draws it character by character.
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports User_SQL_converter.TB.Math.modMath

Namespace TB.Controls

	Public Module modControls

		''' <summary>
		''' Passes no working box, so the full overload creates and disposes its own, and the line
		''' counts it reports are discarded.
		''' </summary>
		Public Sub RichTextBoxToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap)
			RichTextBoxToBitmap(RtbBase, bm, Nothing, 0, 0)
		End Sub


		''' <summary>
		''' imposta LineCount prima e dopo il posizionamento delle parole per estrapolare il numero di righe
		''' </summary>
		''' <param name="RtbBase"></param>
		''' <param name="bm"></param>
		''' <param name="RtbDummy">il rich di lavoro</param>
		''' <param name="LineCountBefore">il numero delle linee prima di posizionare le parole</param>
		''' <param name="LineCountAfter">il numero delle linee dopo aver posizionato le righe</param>
		''' <remarks></remarks>
		Public Sub RichTextBoxToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap, ByVal RtbDummy As RichTextBox, ByRef LineCountBefore As Integer, ByRef LineCountAfter As Integer)
			Dim SelAlign As HorizontalAlignment
			Dim SelSize As SizeF
			Dim AlignOffset As PointF
			Dim sf As StringFormat = New StringFormat(StringFormat.GenericTypographic)
			Dim sb As SolidBrush = New SolidBrush(Color.Empty)
			Dim leftIndent As Integer = 2
			Dim testH As Single = 0
			Dim Line As List(Of String) = New List(Of String)
			Dim isSecondRun As Boolean = False
			Dim eoLString As String = vbLf
			Dim rtbModify As RichTextBox = New RichTextBox()
			' Records whether RtbDummy is created here, so only a box made here is disposed at the
			' end; a box supplied by the caller is left holding the wrapped RTF after the call.
			Dim dummyOwned As Boolean = RtbDummy Is Nothing

			' Works on a copy made through Rtf, so deleting characters and moving the selection
			' never touch RtbBase.
			rtbModify.Rtf = RtbBase.Rtf
			If RtbDummy Is Nothing Then
				'se il controllo non è stato fornito allora lo inizializziamo qui 
				RtbDummy = New RichTextBox
			End If

			Dim Bump As Integer = 0
			' Deletes every carriage return, so rows are split only on LF. The index is stepped
			' back after a deletion so the character that slides into position i is checked too.
			' The i < TextLength guard is needed because the For bound was fixed before the text
			' got shorter.
			For i As Integer = 0 To rtbModify.TextLength - 1
				If i < rtbModify.TextLength AndAlso rtbModify.Text.Substring(i, 1) = vbCr Then
					rtbModify.SelectionStart = i
					rtbModify.SelectionLength = 1
					rtbModify.SelectedText = String.Empty
					i -= 1
				End If
			Next

			' Uses typographic layout with MeasureTrailingSpaces so a lone space measures at its
			' real width instead of near zero; row widths are built by adding up single
			' characters.
			sf.Dispose()
			sf = StringFormat.GenericTypographic
			sf.Trimming = StringTrimming.None
			sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

			' RtbDummy starts as the CR-free text and is the only box that gets the inserted
			' breaks during the first pass, so rtbModify indices keep matching the rows being
			' measured.
			RtbDummy.Rtf = rtbModify.Rtf


			Using g As Graphics = Graphics.FromImage(bm)
				g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
				g.SmoothingMode = SmoothingMode.HighQuality
				' The second assignment replaces the first, so text is drawn with AntiAlias.
				g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

				' Runs exactly twice: the pass with isSecondRun False only measures and wraps, and
				' the pass with it True draws the wrapped text.
				Do
					Line.Clear()
					' Rows are split on LF; an empty text still gives one empty row, so the line
					' count is never zero.
					Line.AddRange(rtbModify.Text.Split(eoLString))
					If isSecondRun Then
						LineCountAfter = Line.Count
					Else
						LineCountBefore = Line.Count
					End If

					Dim Pos As New PointF(leftIndent, 2)
					' Index in rtbModify.Text of the character being measured. Each row adds one
					' space standing in for its LF, so after a row of n characters the index has
					' moved n + 1 and points at the first character of the next row.
					Dim iTextPos As Integer = 0

					For ThisRow = 0 To Line.Count - 1
						Dim mys = Line(ThisRow) + " "
						Dim newLine As PointF = New PointF(Pos.X, Pos.Y)
						Dim LeftIndentOriginal = Pos.X
						Dim firstWord As Boolean = True

						' Each row is swept twice: with firstWord True it measures the row width
						' (and, in the first pass, wraps it), then iTextPos is rewound and the
						' sweep with firstWord False draws at the alignment offset computed from
						' that width.
						Do
							Dim SelFont As Font
							Dim SelText As String
							Dim SelColor As Color
							Dim fitChrs, fitlines As Integer

							' Each character is selected on its own so its font, colour and
							' alignment are read separately, which lets one row mix fonts and
							' sizes.
							For ThisChr = 0 To mys.Length - 1
								rtbModify.SelectionStart = iTextPos
								rtbModify.SelectionLength = 1
								SelAlign = rtbModify.SelectionAlignment

								SelText = rtbModify.SelectedText
								SelFont = rtbModify.SelectionFont
								SelColor = rtbModify.SelectionColor
								sb.Color = SelColor
								fitChrs = 0
								fitlines = 0
								Dim measured As PointF = g.MeasureString(SelText, SelFont, bm.Size, sf, fitChrs, fitlines).ToPointF
								SelSize = New SizeF(measured.X, measured.Y)

								' Only the drawn string gets the backspace appended; SelSize was
								' already measured from the bare space.
								If isSecondRun AndAlso SelText = " " Then
									SelText = SelText + vbBack
								End If

								' Drawing happens only in the second sweep of the second pass.
								If Not firstWord And isSecondRun Then
									g.DrawString(SelText, SelFont, sb, AlignOffset.X + Pos.X, AlignOffset.Y + Pos.Y, sf)
								End If

								Pos.X += SelSize.Width
								' LeftIndentOriginal adds up the row width in the first pass. With
								' a bitmap 200 wide and leftIndent 2, a break is inserted once it
								' passes 197.
								If firstWord And Not isSecondRun Then
									LeftIndentOriginal += SelSize.Width
									If LeftIndentOriginal > bm.Width - 1 - leftIndent Then
										' Bump counts the LFs already inserted into RtbDummy, so
										' iTextPos + Bump is the same character there; after two
										' breaks, index 50 in rtbModify is 52 in RtbDummy.
										RtbDummy.SelectionStart = iTextPos + Bump
										Dim ix1 = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
										Dim ix2 = RtbDummy.Text.LastIndexOf(ControlChars.Back, RtbDummy.SelectionStart - 1)
										Dim ix3 = RtbDummy.Text.LastIndexOf(ControlChars.Cr, RtbDummy.SelectionStart - 1)
										Dim ixLf = RtbDummy.Text.LastIndexOf(ControlChars.Lf, RtbDummy.SelectionStart - 1)
										' The break goes right after the nearest earlier space,
										' backspace or carriage return in the same row; when
										' there is none, SelectionStart stays at the overflowing
										' character and the word is cut there.
										Dim ix = System.Math.Max(ix1, System.Math.Max(ix2, ix3))
										' A separator counts only when it lies after the last LF,
										' so a break is never placed back in an earlier row.
										If ix > ixLf Then
											RtbDummy.SelectionStart = ix + 1
										Else
											ix = 0
										End If

										' Maps the break position back to an rtbModify index so
										' the moved characters can be measured there.
										Dim movedStart As Integer = RtbDummy.SelectionStart - Bump
										RtbDummy.SelectedText = eoLString
										Bump += eoLString.Length
										' Restarting the width at leftIndent + 1 means a long row
										' can be broken several times within one sweep.
										LeftIndentOriginal = leftIndent + 1
										' The characters moved to the new line keep their width in the row.
										For k As Integer = movedStart To iTextPos
											rtbModify.SelectionStart = k
											rtbModify.SelectionLength = 1
											LeftIndentOriginal += g.MeasureString(rtbModify.SelectedText, rtbModify.SelectionFont, bm.Size, sf).Width
										Next
									End If
								End If

								testH = System.Math.Max(testH, SelSize.Height)
								iTextPos += 1
							Next
							If Not firstWord Then Exit Do
							iTextPos -= mys.Length

							' SelAlign is the alignment of the last character swept. For a bitmap
							' 200 wide and a row measuring 80 (including the appended space),
							' Center gives an offset of 60 and Right gives 120.
							Select Case SelAlign
								Case HorizontalAlignment.Left
									AlignOffset = New PointF(0, 0)
								Case HorizontalAlignment.Center
									AlignOffset = New PointF((bm.Width - (Pos.X - newLine.X)) / 2, 0)
								Case HorizontalAlignment.Right
									AlignOffset = New PointF(bm.Width - (Pos.X - newLine.X), 0)
							End Select

							firstWord = False
							Pos.Y = newLine.Y
							Pos.X = newLine.X
						Loop
						iTextPos += 1
						iTextPos -= 1
						' The row advances by the height of the last character measured, which is
						' the appended space, so that character's font sets the line spacing.
						testH = SelSize.Height
						Pos.X = leftIndent
						Pos.Y += testH

					Next

					' After the first pass, rtbModify is reloaded from RtbDummy, so the second
					' pass splits, counts (LineCountAfter) and draws the wrapped rows.
					If isSecondRun Then Exit Do
					isSecondRun = True
					Line.Clear()
					rtbModify.Rtf = RtbDummy.Rtf
				Loop


			End Using
			sb.Dispose()
			rtbModify.Dispose()
			If dummyOwned Then RtbDummy.Dispose()
		End Sub


		''' <summary>
		''' converte un tipo semplice in una stringa serializzabile o visualizzabile
		''' </summary>
		''' <param name="Src"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		<MethodImpl(MethodImplOptions.NoOptimization)>
		Public Function TypeToString(ByVal Src As Object) As String
			Dim l As String = String.Empty ' ret string

			' Nothing becomes an empty string, the same result as an empty String, so StringToType
			' later gives "" and not Nothing.
			If Src Is Nothing Then Return String.Empty
			' Enums are written as their underlying numeric value.
			If Src.GetType.IsEnum Then Src = Convert.ChangeType(Src, [Enum].GetUnderlyingType(Src.GetType))
			Dim TypeName As String = Src.GetType.Name
			If Src.GetType.IsGenericType AndAlso Src.GetType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then TypeName = Src.GetType.GetGenericArguments(0).Name
			' Cases compare only the short type Name, so the branch is picked by Name and the
			' value is then cast to that type.
			Select Case TypeName
				Case GetType(String).Name
					l = Src
				Case GetType(Boolean).Name
					' Booleans become "1" or "0".
					If CBool(Src) Then l = "1" Else l = "0"
				Case GetType(Byte).Name
					l = CByte(Src).ToString("0")
				Case GetType(Integer).Name
					l = CInt(Src).ToString("0")
				Case GetType(Long).Name
					l = CLng(Src).ToString("0")

				Case GetType(Single).Name
					' "r" keeps enough digits to parse back to the same value, and any
					' DecimalPoint text is replaced with "." so the output does not depend on the
					' culture's separator.
					l = CSng(Src).ToString("r").Replace(DecimalPoint, ".")
					If l.Length = 0 Then l = "0"
				Case GetType(Double).Name
					l = CDbl(Src).ToString("r").Replace(DecimalPoint, ".")
				Case GetType(Point).Name
					Dim p As Point = DirectCast(Src, Point)
					' For example Point(3, 4) becomes "3;4".
					l = String.Format("{0:0};{1:0}", p.X, p.Y)
				Case GetType(PointF).Name
					Dim p As PointF = DirectCast(Src, PointF)
					Dim x = p.X
					Dim y = p.Y
					' Each component goes through the Single branch, so it gets the same
					' round-trip format and "." separator.
					l = TypeToString(x) & ";" & TypeToString(y)
				Case GetType(Rectangle).Name
					Dim r = DirectCast(Src, Rectangle)
					' Ends with ";", as in "1;2;30;40;"; StringToType accepts this because it only
					' needs at least four parts.
					l = String.Format("{0:0};{1:0};{2:0};{3:0};", {r.X, r.Y, r.Width, r.Height})
				Case GetType(RectangleF).Name
					Dim r = DirectCast(Src, RectangleF)
					' Fixed decimals formatted with the current culture, so the decimal separator
					' here follows the culture, unlike the Single and Double branches.
					l = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};", {r.X, r.Y, r.Width, r.Height})
				Case GetType(Size).Name
					Dim s = DirectCast(Src, Size)
					l = String.Format("{0:0};{1:0}", s.Width, s.Height)
				Case GetType(SizeF).Name
					Dim s = DirectCast(Src, SizeF)
					l = String.Format("{0:0.00000000};{1:0.00000000}", s.Width, s.Height)
				Case GetType(IntPtr).Name
					Dim p As IntPtr = DirectCast(Src, IntPtr)
					l = p.ToInt64.ToString("0")
				Case GetType(Color).Name
					Dim c As Color = DirectCast(Src, Color)
					' Stored as the signed ARGB integer; opaque red becomes "-65536", and the
					' colour name is not kept.
					l = c.ToArgb.ToString("0")
				Case GetType(Date).Name
					' Only Ticks are written, so the Kind of the date is not kept.
					l = CDate(Src).Ticks.ToString("0")
				Case GetType(TimeSpan).Name
					Dim t As TimeSpan = DirectCast(Src, TimeSpan)
					l = t.Ticks.ToString("0")
				Case GetType(Char).Name
					Dim ch As Char = CChar(Src)
					' Written as its UTF-16 code, so "A" becomes "65".
					l = AscW(ch).ToString("0")

				Case GetType(GraphicsPath).Name
					Dim pNew = New List(Of String)()
					' Only PathPoints are written, as "x;y;x;y...", so the point types of the path
					' are not kept.
					For Each pt As PointF In DirectCast(Src, GraphicsPath).PathPoints
						pNew.Add(TypeToString(pt))
					Next
					l = String.Join(";", pNew.ToArray())

				Case Else ' le classi più complesse hanno una loro convenzione per la trasformazione
					' Each element is followed by "|", so a list of 1 and 2 becomes "1|2|".
					If TypeOf (Src) Is IList Then ' lista
						Dim items As IList = Src
						Dim newList(items.Count - 1) As Object
						items.CopyTo(newList, 0)
						For Each obj In newList
							l &= TypeToString(obj) & "|"
						Next
					ElseIf TypeOf (Src) Is IDictionary Then ' dictionary
						' Only Dictionary(Of String, Object) is written as "key|value|" pairs; any
						' other dictionary falls back to ToString.
						If TypeOf (Src) Is Dictionary(Of String, Object) Then
							Dim di As Dictionary(Of String, Object) = Src
							For Each key As String In di.Keys
								Dim Elem As Object = di(key)
								l &= key & "|" & TypeToString(Elem) & "|"
							Next
						Else
							l = Src.ToString
						End If

					ElseIf TypeOf (Src) Is Pen Then
						Dim Ps As Pen = Src
						' Written as "colour;width;dashstyle", the layout StringToType splits back
						' apart.
						l = TypeToString(Ps.Color) & ";" & TypeToString(Ps.Width) & ";" & TypeToString(CInt(Ps.DashStyle))

					ElseIf TypeOf (Src) Is SolidBrush Then
						l = TypeToString(DirectCast(Src, SolidBrush).Color)
					Else
						l = Src.ToString
					End If
			End Select
			Return l
		End Function

		''' <summary>
		''' Passes no destination object, so the worker uses a plain Object. Its Case Else then
		''' matches nothing and returns Nothing, which means list, dictionary, Pen, brush and enum
		''' targets only work through the ByRef overload.
		''' </summary>
		Public Function StringToType(ByVal Src As String, ByVal DestinationType As Type) As Object
			Dim Obj As Object = Nothing
			' se la sorgente NULL, allora verrà riportato un oggetto NULL non solo un oggetto non ancora valorizzato
			Return StringToType(Src, Obj, DestinationType)
		End Function

		''' <summary>
		''' The runtime type of DstObj picks the conversion. Callers pass typed locals (an Integer
		''' starts as a boxed 0), and VB copies the result back into them through ByRef; a Nothing
		''' destination returns Nothing without converting.
		''' </summary>
		Public Function StringToType(ByVal Src As String, ByRef DstObj As Object) As Object
			' se la sorgente NULL, allora verrà riportato un oggetto NULL non solo un oggetto non ancora valorizzato
			If DstObj Is Nothing Then Return Nothing
			Dim DstType As Type = DstObj.GetType
			' esegue l'operazione effettiva di conversione
			Return StringToType(Src, DstObj, DstType)
		End Function

		<MethodImpl(MethodImplOptions.NoOptimization)>
		Private Function StringToType(ByVal Src As String, ByRef DstObj As Object, ByVal DestinationType As Type) As Object
			' se la sorgente NULL, allora verrà riportato un oggetto NULL non solo un oggetto non ancora valorizzato
			Dim setanyway As Boolean = False
			' Only a Nothing source returns Nothing; an empty string still goes through the
			' conversion.
			If Src Is Nothing Then
				Return Nothing
			End If
			If DstObj Is Nothing Then
				'proponiamo noi un oggetto da trasformare, visto che la destclass ci è necessaria
				DstObj = New Object
			End If

			Dim ip As Boolean = True
			' A Nullable(Of T) destination is converted as T.
			Dim TypeName As String = DestinationType.Name
			If DestinationType.IsGenericType AndAlso DestinationType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then
				' estrae il tipo effettivo nullable
				TypeName = DestinationType.GetGenericArguments(0).Name
			End If

			Select Case TypeName

				Case GetType(String).Name
					DstObj = DirectCast(Src, String)

				Case GetType(Boolean).Name
					DstObj = BooleanConverter(Src)

				Case GetType(Byte).Name
					' Floors the value and keeps it under 256; for example "300.7" gives 300 and
					' then 44.
					Dim v As Double = System.Math.Floor(myVal(Src, False)) Mod 256
					DstObj = Byte.Parse(CStr(v))

				Case GetType(Integer).Name
					DstObj = CInt(myTrim(myVal(Src, False), Integer.MinValue, Integer.MaxValue))

				Case GetType(Long).Name
					DstObj = CLng(myTrim(myVal(Src, False), Long.MinValue, Long.MaxValue))

				Case GetType(Single).Name
					DstObj = myTrim(CSng(myVal(Src, False)), Single.MinValue, Single.MaxValue)

				Case GetType(Double).Name
					DstObj = myTrim(CDbl(myVal(Src, False)), Double.MinValue, Double.MaxValue)

				Case GetType(Point).Name
					' Without ";" DstObj is returned as it came in.
					If (Not Src.Contains(";")) Then Exit Select
					DstObj = New Point(CInt(myVal(Src.Split(";"c)(0), ip)), CInt(myVal(Src.Split(";"c)(1), ip)))

				Case GetType(PointF).Name
					' ";" is tried before ",", so "1,5;2" splits on ";" and passes "1,5" to myVal.
					' When neither split gives enough parts, DstObj is returned as it came in.
					If (Src.Split(";"c).Length >= 2) Then
						DstObj = New PointF(CSng(myVal(Src.Split(";"c)(0), ip)), CSng(myVal(Src.Split(";"c)(1), ip)))
					ElseIf (Src.Split(","c).Length >= 2) Then
						DstObj = New PointF(CSng(myVal(Src.Split(","c)(0), ip)), CSng(myVal(Src.Split(","c)(1), ip)))
					End If

				Case GetType(Rectangle).Name
					If (Src.Split(";"c).Length >= 4) Then
						DstObj = New Rectangle(CInt(myVal(Src.Split(";"c)(0), ip)), CInt(myVal(Src.Split(";"c)(1), ip)), CInt(myVal(Src.Split(";"c)(2), ip)), CInt(myVal(Src.Split(";"c)(3), ip)))
					ElseIf (Src.Split(","c).Length >= 4) Then
						DstObj = New Rectangle(CInt(myVal(Src.Split(","c)(0), ip)), CInt(myVal(Src.Split(","c)(1), ip)), CInt(myVal(Src.Split(","c)(2), ip)), CInt(myVal(Src.Split(","c)(3), ip)))
					End If

				Case GetType(RectangleF).Name
					If (Src.Split(";"c).Length >= 4) Then
						DstObj = New RectangleF(CSng(myVal(Src.Split(";"c)(0), ip)), CSng(myVal(Src.Split(";"c)(1), ip)), CSng(myVal(Src.Split(";"c)(2), ip)), CSng(myVal(Src.Split(";"c)(3), ip)))
					ElseIf (Src.Split(","c).Length >= 4) Then
						DstObj = New RectangleF(CSng(myVal(Src.Split(","c)(0), ip)), CSng(myVal(Src.Split(","c)(1), ip)), CSng(myVal(Src.Split(","c)(2), ip)), CSng(myVal(Src.Split(","c)(3), ip)))
					End If

				Case GetType(Size).Name
					If (Src.Split(";"c).Length >= 2) Then
						DstObj = New Size(CInt(myVal(Src.Split(";"c)(0), ip)), CInt(myVal(Src.Split(";"c)(1), ip)))
					ElseIf (Src.Split(","c).Length >= 2) Then
						DstObj = New Size(CInt(myVal(Src.Split(","c)(0), ip)), CInt(myVal(Src.Split(","c)(1), ip)))
					End If

				Case GetType(SizeF).Name
					If (Src.Split(";"c).Length >= 2) Then
						DstObj = New SizeF(CSng(myVal(Src.Split(";"c)(0), ip)), CSng(myVal(Src.Split(";"c)(1), ip)))
					ElseIf (Src.Split(","c).Length >= 2) Then
						DstObj = New SizeF(CSng(myVal(Src.Split(","c)(0), ip)), CSng(myVal(Src.Split(","c)(1), ip)))
					End If

				Case GetType(IntPtr).Name
					DstObj = New IntPtr(CInt(CSng(myVal(Src, False) Mod Integer.MaxValue)))

				Case GetType(Color).Name
					' Accepts four "a;r;g;b" or "a,r,g,b" components, or else one ARGB integer as
					' TypeToString writes it, so "-65536" gives opaque red.
					If (Src.Contains(";")) Then
						DstObj = Color.FromArgb(CInt(myVal(Src.Split(";"c)(0), True)), CInt(myVal(Src.Split(";"c)(1), True)), CInt(myVal(Src.Split(";"c)(2), True)), CInt(myVal(Src.Split(";"c)(3), True)))
					ElseIf (Src.Contains(",")) Then
						DstObj = Color.FromArgb(CInt(myVal(Src.Split(","c)(0), True)), CInt(myVal(Src.Split(","c)(1), True)), CInt(myVal(Src.Split(","c)(2), True)), CInt(myVal(Src.Split(","c)(3), True)))
					Else
						DstObj = Color.FromArgb(CInt(myVal(Src, False) Mod Integer.MaxValue))
					End If

				Case GetType(Date).Name
					' Reads ticks, matching TypeToString; the result has an unspecified Kind.
					DstObj = New Date(CLng(myVal(Src, True)))

				Case GetType(TimeSpan).Name
					DstObj = New TimeSpan(CLng(myVal(Src, True)))

				Case GetType(Char).Name
					' Reads a character code, so "65" gives "A".
					DstObj = ChrW(CInt(CSng(myVal(Src, False) Mod Integer.MaxValue)))

				Case GetType(GraphicsPath).Name
					Dim l As List(Of PointF) = New List(Of PointF)
					' Fields are paired back into "x;y" strings, parsed through the PointF branch
					' and joined with AddLines into one open figure.
					For i = 0 To Src.Split(";"c).Length - 1 Step 2
						Dim c As String = Src.Split(";"c)(i) & ";" & Src.Split(";"c)(i + 1)
						Dim pt As PointF
						Dim o = StringToType(c, pt)
						pt = CType(o, PointF)
						l.Add(pt)
					Next
					Dim gp As GraphicsPath = New GraphicsPath
					gp.AddLines(l.ToArray())
					DstObj = gp

				Case Else ' le classi più complesse hanno una loro convenzione per la trasformazione

					' lista
					If TypeOf (DstObj) Is IList Then
						Dim ret = System.ComponentModel.TypeDescriptor.GetReflectionType(DstObj)

						If TypeOf (DstObj) Is List(Of Integer) Then
							Dim items As List(Of Integer) = New List(Of Integer)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As Integer
								' n is boxed as an Integer, so the Integer branch is chosen, and
								' the converted value is copied back into n.
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If


						If TypeOf (DstObj) Is List(Of Point) Then
							Dim items As List(Of Point) = New List(Of Point)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As Point
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If

						If TypeOf (DstObj) Is List(Of PointF) Then
							Dim items As List(Of PointF) = New List(Of PointF)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As PointF
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If

						If TypeOf (DstObj) Is List(Of Single) Then
							Dim items As List(Of Single) = New List(Of Single)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As Single
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If

						If TypeOf (DstObj) Is List(Of Double) Then
							Dim items As List(Of Double) = New List(Of Double)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As Double
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If

						If TypeOf (DstObj) Is List(Of Rectangle) Then
							Dim items As List(Of Rectangle) = New List(Of Rectangle)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As Rectangle
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If

						If TypeOf (DstObj) Is List(Of RectangleF) Then
							Dim items As List(Of RectangleF) = New List(Of RectangleF)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As RectangleF
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If

						If TypeOf (DstObj) Is List(Of Size) Then
							Dim items As List(Of Size) = New List(Of Size)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As Size
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If

						If TypeOf (DstObj) Is List(Of SizeF) Then
							Dim items As List(Of SizeF) = New List(Of SizeF)
							For Each elem In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
								Dim n As SizeF
								StringToType(elem, n)
								items.Add(n)
							Next
							DstObj = items
						End If


						'dictionary
					ElseIf TypeOf (DstObj) Is IDictionary Then

						' Fields alternate key and value. The loop stops at Length - 2, so
						' "a|1|b|x|" (five parts) gives a = "1" and b = "x". Values are decoded
						' into a String destination, so they all come back as strings; on a
						' repeated key the first value wins.
						If TypeOf (DstObj) Is Dictionary(Of String, Object) Then
							Dim di As Dictionary(Of String, Object), key As String, Elem As Object
							di = New Dictionary(Of String, Object)
							If Not String.IsNullOrEmpty(Src) Then
								For i As Integer = 0 To Src.Split("|"c).Length - 2 Step 2
									key = Src.Split("|"c)(i)
									Dim Val = Src.Split("|"c)(i + 1)
									Elem = String.Empty
									StringToType(Val, Elem)

									If Not di.ContainsKey(key) Then
										di.Add(key, Elem)
									End If
								Next
							End If
							DstObj = di
						Else
							' Other dictionary types are replaced by the source string itself.
							DstObj = Src.ToString
						End If



					ElseIf TypeOf (DstObj) Is Pen Then
						Dim p = New Pen(Color.Empty)
						Dim a As Integer
						Dim w As Single
						' Expects "colour;width;dashstyle"; the typed locals a and w pick the
						' Integer and Single branches for each part.
						p.Color = Color.FromArgb(CInt(StringToType(Src.Split(";"c)(0), a)))
						p.Width = StringToType(Src.Split(";"c)(1), w)
						p.DashStyle = StringToType(Src.Split(";"c)(2), a)
						DstObj = p
					ElseIf TypeOf (DstObj) Is SolidBrush Then
						Dim c As Integer
						Dim sb As SolidBrush = New SolidBrush(Color.Empty)
						sb.Color = Color.FromArgb(CInt(StringToType(Src, c)))
						DstObj = sb
					Else
						' non identified 
						' non modifica il valore originale,
						' si pensi per esempio alle classi, ai form che non possono essere deserializzati
						If DstObj.GetType.IsEnum Then
							DstObj = Convert.ChangeType(DstObj, [Enum].GetUnderlyingType(DstObj.GetType))
							DstObj = StringToType(Src, DstObj)
						Else
							' Any other class, such as a form, gives Nothing.
							DstObj = Nothing
						End If
					End If

			End Select
			Return DstObj
		End Function

		''' <summary>
		''' add a couple of key-value to  a dictionary, if the key is not already present then add to dic
		''' if key already present, change the actual value stored
		''' </summary>
		''' <param name="di"></param>
		''' <param name="Key"></param>
		''' <param name="Value"></param>
		''' <remarks></remarks>
		Public Sub AddToDic(ByVal di As Dictionary(Of String, Object), ByVal Key As String, ByVal Value As Object)
			If di Is Nothing Then di = New Dictionary(Of String, Object)
			' Adds a new key or overwrites the value of an existing one, so the caller never gets
			' a duplicate-key error.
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


		Public Function FindControl(ByVal BaseForm As Form, ByVal Name As String) As Control
			Dim pinfo As PropertyInfo
			' Looks up a property of the form's class by name, ignoring case and including
			' non-public ones; the value is returned only when it is a Control, otherwise Nothing.
			pinfo = BaseForm.GetType.GetProperty(Name, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
			If pinfo IsNot Nothing Then
				Dim o As Object = pinfo.GetValue(BaseForm, Nothing)
				If TypeOf o Is Control Then
					Return o

				End If
			End If
			Return Nothing
		End Function

		Public Sub CloneObject(ByVal SrcObject As Object, ByRef DstObject As Object)
			Dim ms As MemoryStream
			Dim bf As BinaryFormatter
			ms = New MemoryStream
			bf = New BinaryFormatter
			' Makes a deep copy through an in-memory stream, so every object in the graph must be
			' serializable or Serialize throws; the stream is rewound so Deserialize reads from
			' the start.
			bf.Serialize(ms, SrcObject)
			ms.Seek(0, SeekOrigin.Begin)
			DstObject = bf.Deserialize(ms)
			ms.Close()
		End Sub


		Public Sub ShowForm(ByVal Form As Form)
			' dissolve
			With Form
				Dim step1 As Single
				Dim t1 As Date
				Dim del1 As Integer
				.Opacity = 0.1
				step1 = 0.1
				del1 = 20
				t1 = Now
				' Busy-waits on the calling thread, raising Opacity by 0.1 each time at least 20
				' ms have passed, from 0.1 until it reaches 1.
				Do While .Opacity < 1
					If Now.Subtract(t1).Milliseconds >= del1 Then
						t1 = Now
						.Opacity = .Opacity + step1
					End If
				Loop
				' Sets exactly 1.0 after the loop, since repeated Single steps may not land on 1.
				.Opacity = 1.0
			End With
		End Sub

		Public Sub HideForm(ByVal Form As Form)
			Dim step1 As Single = 0.05
			Dim del1 As Integer = 200
			Dim t1 As Date

			t1 = Now
			With Form
				' Busy-waits on the calling thread, lowering Opacity by 0.05 about every 200 ms,
				' which takes about 20 steps to reach 0.
				Do While .Opacity > 0
					If Now.Subtract(t1).Milliseconds >= del1 Then
						t1 = Now
						.Opacity = .Opacity - step1
					End If
				Loop
			End With
		End Sub

		''' <summary>
		''' ricorsione, verifica tutti i controlli
		''' </summary>
		''' <param name="BaseControl">iniziale controllo, serve per la ricorsione</param>
		''' <param name="Key">nome del controllo o frammento col carattere speciale   *</param>
		''' <param name="L"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function MyGetControl(ByVal BaseControl As Control,
													  ByVal Key As String, ByRef L As List(Of Control),
													  Optional ByVal ReturnAtFirstElement As Boolean = False) As Boolean

			' Matches are added to L without clearing it, so one list can collect results over
			' several calls.
			If L Is Nothing Then L = New List(Of Control)

			Dim Add As Boolean, i As Integer
			Dim bReturn As Boolean

			bReturn = False
			' The key is lowercased once, so the name checks below ignore case. A Nothing key
			' matches every control in the tree.
			If Key IsNot Nothing Then Key = Key.ToLower

			If BaseControl.HasChildren Then
				For i = 0 To BaseControl.Controls.Count - 1
					' carica il controllo trovato nell'array se trova qualche stringa
					With BaseControl.Controls(i)
						Add = False

						' se la chiave diventa nothing allora carica tutto
						If Key Is Nothing Then
							Add = True

						Else
							' key ha un valore
							' se il nome del controllo e' lungo almeno quanto la chiamata allora prosegui
							' serve per non lavorare inutilmente, perche' se e' piu' corta allora non e' corretta per questo controllo
							' fa una ricerca ignorando il case
							If .Name.Length >= Key.Length Then
								Key = Key.ToLower
								If Key.StartsWith("*") Then
									If Key.Substring(1) = .Name.ToLower.Substring(.Name.Length - (Key.Length - 1), Key.Length - 1) Then Add = True

								ElseIf Key.EndsWith("*") Then
									If Key.Substring(0, Key.Length - 1) = (.Name.ToLower.Substring(0, Key.Length - 1)) Then Add = True
								Else
									If Key = .Name.ToLower Then Add = True
								End If
							End If
						End If
						If Add Then
							L.Add(BaseControl.Controls(i))
							' The search ends here, so no later sibling is checked. Nested calls
							' always pass False.
							If ReturnAtFirstElement Then bReturn = True
						End If

						' effettua una ricerca ricorsiva anche dentro i controlli contenuti
						If Not bReturn Then MyGetControl(BaseControl.Controls(i), Key, L, False)
					End With
					If bReturn Then Exit For
				Next i
			End If

			' True when L holds any control, including ones it held before this call.
			If L.Count - 1 > -1 Then MyGetControl = True
		End Function


	End Module
End Namespace
