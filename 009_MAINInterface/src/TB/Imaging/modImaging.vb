Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Drawing.Drawing2D
Imports MAINInterface.TB.String

Namespace TB.Imaging
	''' <summary>
	''' 19.01.2012 V2.7
	''' </summary>
	''' <remarks></remarks>
	Public Module modImaging

#Region "RichTextBoxToBitmap"

		''' <summary>
		''' Converts a RichText Control to a given Bitmap and a defined Dummy RichTextBox
		''' </summary>
		''' <param name="RtbBase">The RichTextBox to convert</param>
		''' <param name="bm">The Bitmap to draw the RichText to</param>
		''' <param name="RtbDummy">An empty RichTextBox to prevent Cursor-flickering</param>
		''' <remarks></remarks>
		Public Sub RtbToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As Bitmap, ByVal RtbDummy As RichTextBox)
			' Two passes over a private copy of the text. The first measures every character and
			' inserts line breaks into RtbDummy wherever a row would pass the bitmap's right
			' margin. The second loads the wrapped text back and draws it character by character,
			' using each character's own font, color and alignment.
			Dim rowAlignment As System.Windows.Forms.HorizontalAlignment
			Dim alignOffset As PointF
			Dim wordSize As SizeF
			Dim sf As New StringFormat(StringFormat.GenericTypographic)
			Dim OffsetBrush As New SolidBrush(System.Drawing.Color.Empty)
			Dim LeftOffset As Integer = 2
			Dim rowHeight As Single = 0
			Dim rows As New List(Of String)
			Dim NewText As Boolean = False
			Dim RtbWork As New RichTextBox
			Dim newLine = vbLf

			' RtbWork holds a copy, so the selections moved below never touch RtbBase.
			RtbWork.Rtf = RtbBase.Rtf

			' Without a box from the caller a hidden one is made. It only carries the text while
			' breaks are inserted.
			Dim OwnDummy As Boolean = RtbDummy Is Nothing
			If RtbDummy Is Nothing Then
				RtbDummy = New RichTextBox
				RtbDummy.Size = RtbBase.Size
			End If

			' Counts the characters inserted into RtbDummy. Adding it to an RtbWork index gives
			' the same character's index in RtbDummy.
			Dim PosOffset As Integer = 0
			Dim CharPos As Integer
			For CharPos = 0 To RtbWork.TextLength - 1
				If CharPos < RtbWork.TextLength AndAlso RtbWork.Text.Substring(CharPos, 1) = vbCr Then
					RtbWork.SelectionStart = CharPos
					RtbWork.SelectionLength = 1
					RtbWork.SelectedText = String.Empty

					' Deleting shifts the following characters left, so the same index is tested
					' again.
					CharPos = CharPos - 1
				End If
			Next

			sf = StringFormat.GenericTypographic
			sf.Trimming = StringTrimming.None
			' Without MeasureTrailingSpaces a lone space measures zero width, and spaces would add
			' nothing to a row.
			sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces


			' Breaks go into RtbDummy, so the character indexes of RtbWork stay fixed during the
			' first pass.
			RtbDummy.Rtf = RtbWork.Rtf

			' bm is ByRef: a bitmap created here, sized like RtbBase, goes back to the caller.
			If bm Is Nothing Then
				bm = New Bitmap(RtbBase.Width, RtbBase.Height, PixelFormat.Format32bppArgb)
			End If

			Using G As Graphics = Graphics.FromImage(bm)
				G.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
				G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

				Do
					rows.Clear()
					rows.AddRange(RtbWork.Text.Split(newLine))
					Dim rowLeft As Single = LeftOffset
					Dim rowTop As Single = 2
					Dim wordEntry As Integer = 0

					' Each row is walked one character longer than its text, so wordEntry also
					' steps over the LF that Split removed. Example: for "ab" LF "cd", row 0
					' visits indexes 0 to 2 and row 1 starts at 3.
					For row = 0 To rows.Count - 1
						' Add one space that is maybe added later
						Dim rowEntry As String = rows(row) & " "
						Dim beginPosition As New PointF(rowLeft, rowTop)
						Dim lastLeft As Single = rowLeft
						Dim sepLeft As Single = rowLeft
						Dim LastWordRow As Boolean = True

						' Each row is read twice. The first round (LastWordRow True) only sums
						' widths to find the alignment offset; the second round draws the same
						' characters at that offset.
						Do
							For word = 0 To rowEntry.Length - 1

								RtbWork.SelectionStart = wordEntry
								RtbWork.SelectionLength = 1

								rowAlignment = RtbWork.SelectionAlignment
								Dim wordText As String = RtbWork.SelectedText
								Dim wordFont As Font = RtbWork.SelectionFont
								Dim wordColor = RtbWork.SelectionColor

								OffsetBrush.Color = wordColor

								Dim Len1 As Integer = 0
								Dim Len2 As Integer = 0
								' Every character is measured alone, so x positions are the sum of
								' single widths and kerning between characters is ignored.
								Dim charMeasureContentSF As SizeF = G.MeasureString(wordText, wordFont, bm.Size, sf, Len2, Len1)
								Dim wordPoint As PointF = charMeasureContentSF.ToPointF()
								wordSize = New SizeF(wordPoint.X, wordPoint.Y)

								If NewText Then
									If wordText = " " Then
										wordText += ControlChars.Back
									End If
								End If


								If Not LastWordRow And NewText Then
									' Drawing happens only in the second round of a row, and only
									' in the second pass.
									G.DrawString(wordText, wordFont, OffsetBrush, alignOffset.X + rowLeft, alignOffset.Y + rowTop, sf)
								End If

								rowLeft += wordSize.Width

								If LastWordRow And Not NewText Then
									lastLeft += wordSize.Width

									' Breaks once the running width passes the right margin. For a
									' 200-pixel bitmap with LeftOffset 2 that is 197.
									If lastLeft > bm.Width - 1 - LeftOffset Then
										' PosOffset maps this RtbWork index to RtbDummy, which
										' already holds PosOffset inserted characters.
										RtbDummy.SelectionStart = wordEntry + PosOffset

										Dim St1 As Integer = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
										Dim St2 As Integer = RtbDummy.Text.LastIndexOf(ControlChars.Back, RtbDummy.SelectionStart - 1)
										Dim St3 As Integer = RtbDummy.Text.LastIndexOf(ControlChars.Cr, RtbDummy.SelectionStart - 1)
										Dim St4 As Integer = RtbDummy.Text.LastIndexOf(ControlChars.Lf, RtbDummy.SelectionStart - 1)

										' The break goes after the latest space, backspace or CR
										' before the overflowing character; -1 means none was
										' found on the current row.
										CharPos = System.Math.Max(St1, System.Math.Max(St2, St3))
										' A line feed after the latest separator starts the current
										' row, so the word is split instead.
										If St4 > CharPos Then
											CharPos = -1
										End If


										' With a separator the break goes right after it, so the
										' separator ends the upper row. Without one the selection
										' stays on the overflowing character and the word is split
										' there.
										Dim carriedLeft As Single = 0
										If CharPos > -1 Then
											RtbDummy.SelectionStart = CharPos + 1
											' Characters after the separator move to the new row.
											carriedLeft = lastLeft - sepLeft
										Else
											CharPos = 0
										End If

										RtbDummy.SelectedText = newLine
										' Keeps later RtbWork indexes in step with RtbDummy.
										PosOffset += newLine.Length
										lastLeft = LeftOffset + 1 + carriedLeft
									End If

									If wordText = " " OrElse wordText = ControlChars.Back OrElse wordText = ControlChars.Cr Then
										sepLeft = lastLeft
									End If
								End If

								rowHeight = System.Math.Max(rowHeight, wordSize.Height)
								wordEntry += 1
							Next

							If Not LastWordRow Then
								Exit Do
							End If

							' Rewinds to the row's first character for the drawing round.
							wordEntry -= rowEntry.Length

							' Alignment is that of the last character read in the row. Example for
							' a 200-pixel bitmap and a 120-pixel row: Center gives 40, Right gives
							' 80.
							Select Case rowAlignment
								Case System.Windows.Forms.HorizontalAlignment.Left
									alignOffset = New PointF(0, 0)
								Case System.Windows.Forms.HorizontalAlignment.Center
									alignOffset = New PointF((bm.Width - (rowLeft - beginPosition.X)) / 2, 0)
								Case System.Windows.Forms.HorizontalAlignment.Right
									alignOffset = New PointF((bm.Width) - (rowLeft - beginPosition.X), 0)
							End Select

							LastWordRow = False
							rowTop = beginPosition.Y
							rowLeft = beginPosition.X
						Loop

						wordEntry += 1
						wordEntry -= 1

						' The row advance uses the height of the last measured character.
						rowHeight = wordSize.Height
						rowLeft = LeftOffset
						rowTop += rowHeight
					Next

					' After the measuring pass, RtbWork takes the wrapped text so the drawing pass
					' splits rows at the inserted breaks. The drawing pass ends the loop.
					If Not NewText Then
						NewText = True
						rows.Clear()
						RtbWork.Rtf = RtbDummy.Rtf
					Else
						Exit Do
					End If
				Loop
			End Using

			OffsetBrush.Dispose()
			RtbWork.Dispose()
			If OwnDummy Then
				RtbDummy.Dispose()
			End If
		End Sub

#End Region

#Region "RoundRect"

		''' <summary>
		''' Creates a path of a rectangle with equally rounded corners.
		''' </summary>
		''' <param name="r">Rectangle</param>
		''' <param name="r1">Radius of all corners</param>
		''' <returns>GraphicsPath</returns>
		''' <remarks></remarks>
		Public Function RoundRect(ByVal r As RectangleF, ByVal r1 As Single) As GraphicsPath
			Return RoundRect(r, r1, r1, r1, r1)
		End Function

		''' <summary>
		''' Creates a path of a rectangle with rounded corners.
		''' </summary>
		''' <param name="r">Rectangle</param>
		''' <param name="r1">Radius top left</param>
		''' <param name="r2">Radius top right</param>
		''' <param name="r3">Radius bottom right</param>
		''' <param name="r4">Radius bottom left</param>
		''' <returns>GraphicsPath</returns>
		''' <remarks></remarks>
		Public Function RoundRect(ByVal r As RectangleF, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single, ByVal r4 As Single) As GraphicsPath
			' Each corner is a Bézier whose first control point sits on the corner and whose
			' second equals its end point, so corners only approximate circular arcs. Radii above
			' half a side make the straight edges run backward: w = 10 with r1 = r2 = 6 gives a
			' top line from x + 6 to x + 4. The last line ends where the first curve starts, so
			' the outline closes without CloseFigure. The caller owns the returned path and
			' disposes it.
			Dim x As Single = r.X
			Dim y As Single = r.Y
			Dim w As Single = r.Width
			Dim h As Single = r.Height
			Dim rr As New GraphicsPath

			rr.AddBezier(x, y + r1, x, y, x + r1, y, x + r1, y)
			rr.AddLine(x + r1, y, x + w - r2, y)
			rr.AddBezier(x + w - r2, y, x + w, y, x + w, y + r2, x + w, y + r2)
			rr.AddLine(x + w, y + r2, x + w, y + h - r3)
			rr.AddBezier(x + w, y + h - r3, x + w, y + h, x + w - r3, y + h, x + w - r3, y + h)
			rr.AddLine(x + w - r3, y + h, x + r4, y + h)
			rr.AddBezier(x + r4, y + h, x, y + h, x, y + h - r4, x, y + h - r4)
			rr.AddLine(x, y + h - r4, x, y + r1)

			Return rr
		End Function

#End Region

#Region "Mask Bitmap"

		''' <summary>
		''' Masks an Image with another Image and returns a Bitmap.
		''' Keep in mind: the mask Bitmap should have 2 colors. For the background black, for the mask white.
		''' </summary>
		''' <param name="bmSrc">Image to mask</param>
		''' <param name="bmMask">Masking image</param>
		''' <returns>Bitmap or nothing</returns>
		''' <remarks></remarks>
		Public Function MaskImage(ByVal bmSrc As Bitmap, ByVal bmMask As Bitmap) As Bitmap
			' The result is transparent where the mask is dark and shows bmSrc where the mask is
			' light. The bitmaps passed in are not changed.
			If bmSrc Is Nothing Then
				Return Nothing
			End If

			If bmMask Is Nothing Then
				Return Nothing
			End If

			Dim map(0) As ColorMap
			Dim bmpDst1 As New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
			Dim bmpDst2 As New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
			Dim bmpDst3 As New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
			Dim imgAttr As ImageAttributes

			Dim AbortCallBack As System.Drawing.Image.GetThumbnailImageAbort
			Dim CallBackPtr As IntPtr

			' Scales the mask to the source size, so every later source rectangle given in mask
			' pixels covers the whole image.
			bmMask = bmMask.GetThumbnailImage(bmSrc.Width, bmSrc.Height, AbortCallBack, CallBackPtr)

			Using grph1 As Graphics = Graphics.FromImage(bmpDst2)
				grph1.Clear(Color.Black)

				' 1. draw black and white mask to a mask image
				imgAttr = New ImageAttributes
				' Colors with every channel between 0 and 128 become transparent. Dark mask pixels
				' therefore leave the black background, and lighter pixels are drawn.
				imgAttr.SetColorKey(Color.Black, Color.FromArgb(128, 128, 128), ColorAdjustType.Bitmap)

				grph1.DrawImage(bmMask, New Rectangle(0, 0, bmpDst1.Width, bmpDst1.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, imgAttr)
			End Using ' grph1

			Using grph3 As Graphics = Graphics.FromImage(bmpDst3)
				grph3.Clear(Color.White)

				' 2. invert black and white for the next drawing step
				imgAttr.SetColorKey(Color.FromArgb(1, 1, 1), Color.White, ColorAdjustType.Bitmap)

				' Colors with every channel between 1 and 255 are keyed out. For a black-and-white
				' mask this leaves black where the mask was dark and white elsewhere.
				grph3.DrawImage(bmpDst2, New Rectangle(0, 0, bmpDst1.Width, bmpDst1.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, imgAttr)
			End Using ' grph3

			Using grph2 As Graphics = Graphics.FromImage(bmpDst1)
				' 3. draw original image.
				imgAttr.Dispose()
				imgAttr = New ImageAttributes
				' Real black in the source becomes (1,1,1). Step 5 turns pure black transparent,
				' so it only clears the masked area.
				Dim myColorMap As New ColorMap
				myColorMap.OldColor = Color.Black
				myColorMap.NewColor = Color.FromArgb(1, 1, 1)
				map(0) = myColorMap
				imgAttr.SetRemapTable(map)

				grph2.DrawImage(bmSrc, New Rectangle(0, 0, bmpDst1.Width, bmpDst1.Height), 0, 0, bmSrc.Width, bmSrc.Height, GraphicsUnit.Pixel, imgAttr)

				' 4. draw messageImage where messageImage is black, imgMaskOutvert' from step 2 is "white" and messageImage is white, imgMaskOutvert' from step 2 is 1,1,1. This so there is no color bleeding between the background image and the "landscape image"
				imgAttr.Dispose()
				imgAttr = New ImageAttributes
				' Keying out gray 128 to white leaves only the black mask area, which is painted
				' over the source.
				imgAttr.SetColorKey(Color.FromArgb(128, 128, 128), Color.White, ColorAdjustType.Bitmap)
				grph2.DrawImage(bmpDst3, New Rectangle(0, 0, bmpDst1.Width, bmpDst1.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, imgAttr)
			End Using ' grph2

			' 5. new image to produce transparent effect
			bmpDst2.Dispose()
			bmpDst2 = CType(bmpDst1.Clone(), Bitmap)
			bmpDst1.Dispose()
			bmpDst1 = New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)

			Using grph As Graphics = Graphics.FromImage(bmpDst1)
				imgAttr.Dispose()
				imgAttr = New ImageAttributes
				Dim myColorMap As New ColorMap
				myColorMap.OldColor = Color.Black
				myColorMap.NewColor = Color.Empty
				map(0) = myColorMap
				imgAttr.SetRemapTable(map)
				grph.DrawImage(bmpDst2, New Rectangle(0, 0, bmpDst1.Width, bmpDst1.Height), 0, 0, bmpDst1.Width, bmpDst1.Height, GraphicsUnit.Pixel, imgAttr)
			End Using ' grph

			imgAttr.Dispose()
			bmpDst2.Dispose()
			bmpDst3.Dispose()
			bmMask.Dispose()

			Return bmpDst1
		End Function

#End Region

#Region "CalculateSizeWithRatio"

		''' <summary>
		'''  A routine that can be used to calculate the size of a new Bitmap to fit in a rectangle
		'''  keeping the 'native' aspect ratio, that is, to fit a square bitmap into a rectangular
		'''  space if requested.
		''' </summary>
		''' <param name="SContainer">Container Size</param>
		''' <param name="SObject">Object Size</param>
		''' <param name="FitFull">If True, make big enough to fill the rectangle,
		''' cropping the rectangle if needed.</param>
		''' <returns>New Fit Size</returns>
		''' <remarks></remarks>
		Public Function SizeInRectWithRatio(ByVal SContainer As System.Drawing.Size, ByVal SObject As Drawing.Size, ByVal FitFull As Boolean) As Drawing.Size
			' Heights must be above zero: '/' divides as floating point here, so a zero height
			' gives an infinite or NaN ratio. Results are rounded when converted to Integer.
			Dim OBC As Single = SContainer.Width / SContainer.Height
			Dim OBS As Single = SObject.Width / SObject.Height
			Dim Back As Drawing.Size

			' Example: a 400 x 200 container (2.0) with a 100 x 100 object (1.0) gives 200 x 200
			' from the height. A 200 x 400 container (0.5) gives 200 x 200 from the width.
			If (OBC > OBS) Xor FitFull Then
				' In case the bounding regtangle is wider than the original bitmap (narrower with FitFull)
				' Use the original bitmap height as the height, and multiply that by
				' the original aspect to compute a new width.
				Back = New Drawing.Size(SContainer.Height * OBS, SContainer.Height)
			Else
				' Else default to the normal case of keeping the bitmap within the bounding box
				' respecting the aspect ratio, either fitting within the width or the height
				' of the bounding box.
				Back = New Drawing.Size(SContainer.Width, SContainer.Width / OBS)
			End If

			Return Back
		End Function

#End Region

#Region "UnsafeImageFunctions"

#Region "GrayScale"
		''' <summary>
		''' Simple Changing Colors
		''' </summary>
		''' <param name="ImgArray1">Source / Destination Image (In 32bpp format contain ARGB values in this order "RED  - GREEN - BLUE - ALPHA" </param>
		''' <param name="ImgArray2">Second needed image for Blend operation (if needed)</param>
		''' <param name="ImageSize">Size of images</param>
		''' <param name="Value">First value must be "ChangeMode" (see numbers below), after that come the specific varables (one or more) for the mode</param>
		''' <returns>value &lt; 0 -&gt; Errors occur; value = 0 -&gt; All right</returns>
		''' <remarks></remarks>
		Public Function ChangeColor(ByRef ImgArray1() As Byte, ByRef ImgArray2() As Byte, ByVal ImageSize As Drawing.Size, ByVal PixelFormat As PixelFormat, ByVal Value() As Integer) As Integer
			'Modus:
			'1. Swap color channels
			'2. Sharpen
			'3. Blur
			'4. Color Combination (gray)
			'5. Blend by weight (second image)
			'6. Threshold
			'7. Difference
			'8. Add (second image)
			Dim R, G, B, A As Byte
			' Value layout by mode. 1: Value(1) picks the channel order. 2: Value(1) is the
			' neighbour distance in pixels, Value(2) the strength in percent. 3: Value(2) is
			' passes times 100, Value(3) = 1 keeps alpha, and an optional Value(4) <> 0 uses three
			' points instead of five. 4 and 6: Value(1..3) = 1 select bytes 2, 1, 0 for the
			' average; mode 6 adds Value(4) as threshold and Value(5)/Value(6) as ARGB colors. 5:
			' Value(1) is the weight of the first image in thousandths. 7: Value(1) selects the
			' formula, Value(2) the gain in percent. 8: Value(1..4) = 1 add alpha, byte 0, byte 1,
			' byte 2.
			Dim Rb2, Gb2, Bb2, Ab2 As Integer
			Dim Strid As Integer
			Dim Red As Integer
			Dim Green As Integer
			Dim Blue As Integer
			Dim Alpha As Integer
			Dim newAlpha As Integer
			Dim newRed As Integer
			Dim newGreen As Integer
			Dim newBlue As Integer
			Dim Vg As Single
			Dim Pass As Single
			Dim RGB As Integer

			Dim Height As Integer
			Dim K, i As Integer
			Dim BytesInPixel As Integer
			Dim NewColor As Color

			' Negative codes name the failing check. These checks run before any pixel is touched.
			If ImgArray1 Is Nothing Then Return -1
			If ImageSize.Width <= 0 Then Return -2
			If ImageSize.Height <= 0 Then Return -3
			If Value Is Nothing Then Return -4

			' Height counts passes here, and only mode 3 sets more than one. Value(2) = 300 gives
			' 3 passes; the Integer conversion rounds, so 150 gives 2.
			Height = 1

			' UBound is the last index, so the array holds ImgArraySize + 1 bytes.
			Dim ImgArraySize As Integer = UBound(ImgArray1, 1)
			Dim NewRawArray(0 To ImgArraySize) As Byte

			' Formats other than 32bppArgb are walked as 3 bytes per pixel.
			Select Case PixelFormat
				Case Drawing.Imaging.PixelFormat.Format24bppRgb
					BytesInPixel = 3
				Case Drawing.Imaging.PixelFormat.Format32bppArgb
					BytesInPixel = 4
				Case Else
					BytesInPixel = 3
			End Select

			Select Case Value(0) 'Changemode
				Case 1
					Vg = Value(1)
				Case 2
					Vg = Value(2) / 100
				Case 3
					Height = Value(2) / 100
				Case 4
					'nothing need to do
				Case 5
					' Without a second array of the same length the mode becomes 0, which matches
					' no case below. Value is an array, so the caller sees this change, just as it
					' sees Value(2) = 100 in mode 7.
					If Not ((Not ImgArray2 Is Nothing) AndAlso (ImgArray1.Length = ImgArray2.Length)) Then
						Value(0) = 0
					End If
				Case 6
					'nothing need to do
				Case 7
					If Value(2) <= 0 Then
						Value(2) = 100
					End If
					Vg = Value(2) / 100
			End Select

			'Stridenew lenght (4byte bounds) ********************************************
			Strid = (ImageSize.Width * BytesInPixel + 3) And &HFFFFFFFC
			'****************************************************************************

			For Pass = 1 To Height
				' Rows are padded to 4 bytes as in GDI+ bitmaps: width 5 at 3 bytes gives 15,
				' rounded up to 16. The loops run past the last row and column; the checks below
				' stop reading at the end of the array.
				For i = 0 To ImageSize.Height + 1
					For K = 0 To ImageSize.Width + 1

						' Example: row 2, column 3, stride 16 and 3 bytes give offset 41.
						RGB = i * Strid + K * BytesInPixel
						If RGB + BytesInPixel > ImgArraySize + 1 Then
							Exit For
						End If
						If BytesInPixel = 4 Then
							A = ImgArray1(RGB + 3)
						End If
						' Bytes 0 to 2 go into R, G, B in array order. In GDI+ 24 and 32 bpp data,
						' byte 0 is blue and byte 3 is alpha.
						R = ImgArray1(RGB + 0)
						G = ImgArray1(RGB + 1)
						B = ImgArray1(RGB + 2)

						If Not ImgArray2 Is Nothing Then
							If BytesInPixel = 4 Then
								Ab2 = ImgArray2(RGB + 3)
							End If

							Rb2 = ImgArray2(RGB + 0)
							Gb2 = ImgArray2(RGB + 1)
							Bb2 = ImgArray2(RGB + 2)
						End If

						Select Case Value(0) 'Changemode
							Case 1 'Swap color channels
								Alpha = A

								Select Case Vg
									Case 1
										Red = B
										Green = R
										Blue = G
									Case 2
										Red = G
										Green = R
										Blue = B
									Case 3
										Red = R
										Green = B
										Blue = G
									Case 4
										Red = G
										Green = R
										Blue = B
								End Select
							Case 2 'Sharpen
								Alpha = A

								' The neighbour is half the pixel Value(1) columns left plus the
								' pixel Value(1) rows up, with a row step of Width × bytes and no
								' padding. A neighbour at or before offset 0 is replaced by the
								' pixel itself. The result is pixel × (1 + 1.5·Vg) − Vg ×
								' neighbour, so a flat area stays flat: R = 100, neighbour 150 and
								' Vg 0.5 give 175 − 75 = 100.
								If RGB - BytesInPixel * Value(1) > 0 Then
									Red = ImgArray1(RGB - BytesInPixel * Value(1) + 0)
									Green = ImgArray1(RGB - BytesInPixel * Value(1) + 1)
									Blue = ImgArray1(RGB - BytesInPixel * Value(1) + 2)
								Else
									Red = ImgArray1(RGB + 0)
									Green = ImgArray1(RGB + 1)
									Blue = ImgArray1(RGB + 2)
								End If

								If RGB - BytesInPixel * (ImageSize.Width * Value(1)) > 0 Then
									Red = 0.5 * Red + ImgArray1(RGB - BytesInPixel * (ImageSize.Width * Value(1)) + 0)
									Green = 0.5 * Green + ImgArray1(RGB - BytesInPixel * (ImageSize.Width * Value(1)) + 1)
									Blue = 0.5 * Blue + ImgArray1(RGB - BytesInPixel * (ImageSize.Width * Value(1)) + 2)
								Else
									Red = 0.5 * Red + ImgArray1(RGB + 0)
									Green = 0.5 * Green + ImgArray1(RGB + 1)
									Blue = 0.5 * Blue + ImgArray1(RGB + 2)
								End If

								newRed = R + Vg * (R * 1.5)
								newGreen = G + Vg * (G * 1.5)
								newBlue = B + Vg * (B * 1.5)

								Red = newRed - Vg * Red
								Green = newGreen - Vg * Green
								Blue = newBlue - Vg * Blue
							Case 3 'Blur
								Alpha = A
								Red = R
								Green = G
								Blue = B

								' Five-point average of the pixel and its left, right, upper and
								' lower neighbours, or three points (pixel, right, lower) when
								' Value(4) <> 0. A neighbour outside the array is replaced by the
								' pixel itself. Example: 100 with neighbours 50, 50, 150, 150
								' stays 100.
								If Value.Length < 5 OrElse Value(4) = 0 Then
									If RGB - BytesInPixel * 1 > 0 Then
										If BytesInPixel = 4 Then
											Alpha += ImgArray1(RGB - BytesInPixel * 1 + 3)
										End If
										Red += ImgArray1(RGB - BytesInPixel * 1 + 0)
										Green += ImgArray1(RGB - BytesInPixel * 1 + 1)
										Blue += ImgArray1(RGB - BytesInPixel * 1 + 2)
									Else
										If BytesInPixel = 4 Then
											Alpha += ImgArray1(RGB + 3)
										End If
										Red += ImgArray1(RGB + 0)
										Green += ImgArray1(RGB + 1)
										Blue += ImgArray1(RGB + 2)
									End If
								End If

								If RGB + BytesInPixel * 1 < ImgArraySize - BytesInPixel Then
									If BytesInPixel = 4 Then
										Alpha += ImgArray1(RGB + BytesInPixel * 1 + 3)
									End If
									Red += ImgArray1(RGB + BytesInPixel * 1 + 0)
									Green += ImgArray1(RGB + BytesInPixel * 1 + 1)
									Blue += ImgArray1(RGB + BytesInPixel * 1 + 2)
								Else
									If BytesInPixel = 4 Then
										Alpha += ImgArray1(RGB + 3)
									End If
									Red += ImgArray1(RGB + 0)
									Green += ImgArray1(RGB + 1)
									Blue += ImgArray1(RGB + 2)
								End If

								If Value.Length < 5 OrElse Value(4) = 0 Then
									If RGB - BytesInPixel * (ImageSize.Width * 1) > 0 Then
										If BytesInPixel = 4 Then
											Alpha += ImgArray1(RGB - BytesInPixel * (ImageSize.Width * 1) + 3)
										End If
										Red += ImgArray1(RGB - BytesInPixel * (ImageSize.Width * 1) + 0)
										Green += ImgArray1(RGB - BytesInPixel * (ImageSize.Width * 1) + 1)
										Blue += ImgArray1(RGB - BytesInPixel * (ImageSize.Width * 1) + 2)
									Else
										If BytesInPixel = 4 Then
											Alpha += ImgArray1(RGB + 3)
										End If
										Red += ImgArray1(RGB + 0)
										Green += ImgArray1(RGB + 1)
										Blue += ImgArray1(RGB + 2)
									End If
								End If

								If RGB + BytesInPixel * (ImageSize.Width * 1) < ImgArraySize - BytesInPixel Then
									If BytesInPixel = 4 Then
										Alpha += ImgArray1(RGB + BytesInPixel * (ImageSize.Width * 1) + 3)
									End If
									Red += ImgArray1(RGB + BytesInPixel * (ImageSize.Width * 1) + 0)
									Green += ImgArray1(RGB + BytesInPixel * (ImageSize.Width * 1) + 1)
									Blue += ImgArray1(RGB + BytesInPixel * (ImageSize.Width * 1) + 2)
								Else
									If BytesInPixel = 4 Then
										Alpha += ImgArray1(RGB + 3)
									End If
									Red += ImgArray1(RGB + 0)
									Green += ImgArray1(RGB + 1)
									Blue += ImgArray1(RGB + 2)
								End If

								newAlpha = A * (1 - Vg)
								newRed = R * (1 - Vg)
								newGreen = G * (1 - Vg)
								newBlue = B * (1 - Vg)

								If Value.Length < 5 OrElse Value(4) = 0 Then
									Alpha = Alpha / 5
									Red = Red / 5
									Green = Green / 5
									Blue = Blue / 5
								Else
									Alpha = Alpha / 3
									Red = Red / 3
									Green = Green / 3
									Blue = Blue / 3
								End If

								' Value(3) is always read in this mode, so Value needs at least
								' four entries.
								If Value(3) = 1 Then 'with Alpha?
									Alpha = A
								End If

							Case 4 'Color Combination (gray)
								Alpha = A
								Vg = 0
								newRed = 0

								' The selected bytes are averaged and the average is written to
								' all three. Selecting all three with 30, 60, 90 gives 60;
								' selecting none gives 0.
								If Value(1) = 1 Then
									newRed += B
									Vg += 1
								End If
								If Value(2) = 1 Then
									newRed += G
									Vg += 1
								End If
								If Value(3) = 1 Then
									newRed += R
									Vg += 1
								End If
								If Vg > 0 Then
									newRed = newRed / Vg
								End If
								Red = newRed
								Green = newRed
								Blue = newRed
							Case 5 'Blend by weight
								Alpha = A

								' Value(1) = 250 with R = 200 and Rb2 = 40 gives 50 + 30 = 80. A
								' weight of 1000 keeps the first image only.
								Red = R / 1000 * Value(1) + Rb2 / 1000 * (1000 - (Value(1)))
								Green = G / 1000 * Value(1) + Gb2 / 1000 * (1000 - (Value(1)))
								Blue = B / 1000 * Value(1) + Bb2 / 1000 * (1000 - (Value(1)))
							Case 6 'Threshold
								Alpha = A
								Vg = 0
								newRed = 0

								If Value(1) = 1 Then
									newRed += B
									Vg += 1
								End If
								If Value(2) = 1 Then
									newRed += G
									Vg += 1
								End If
								If Value(3) = 1 Then
									newRed += R
									Vg += 1
								End If
								If Vg > 0 Then
									newRed = newRed / Vg
								End If

								' Value(1), Value(2), Value(3) = 1 set byte 2, 1, 0 to the R, G, B
								' of Value(5) when the average is below Value(4), else to those of
								' Value(6). Alpha comes from Value(5) if any selected byte was
								' below the threshold.
								Vg = 0
								If Value(1) = 1 Then
									If newRed < Value(4) Then
										NewColor = Color.FromArgb(Value(5))
										Blue = NewColor.R
										Vg += 1
									Else
										NewColor = Color.FromArgb(Value(6))
										Blue = NewColor.R
									End If
								End If
								If Value(2) = 1 Then
									If newRed < Value(4) Then
										NewColor = Color.FromArgb(Value(5))
										Green = NewColor.G
										Vg += 1
									Else
										NewColor = Color.FromArgb(Value(6))
										Green = NewColor.G
									End If
								End If
								If Value(3) = 1 Then
									If newRed < Value(4) Then
										NewColor = Color.FromArgb(Value(5))
										Red = NewColor.B
										Vg += 1
									Else
										NewColor = Color.FromArgb(Value(6))
										Red = NewColor.B
									End If
								End If

								If Vg > 0 Then
									NewColor = Color.FromArgb(Value(5))
									Alpha = NewColor.A
								Else
									NewColor = Color.FromArgb(Value(6))
									Alpha = NewColor.A
								End If
							Case 7 'Difference
								Alpha = 255
								' Value(1) = 0 gives the absolute difference times the gain.
								' Otherwise the pixel is averaged with the inverted second pixel
								' and stretched around 127. Equal pixels end near mid-gray: 100
								' and 100 give 127.5 before rounding.
								If Value(1) = 0 Then
									Red = System.Math.Abs(R - Rb2)
									Green = System.Math.Abs(G - Gb2)
									Blue = System.Math.Abs(B - Bb2)

									Red = Red * Vg
									Green = Green * Vg
									Blue = Blue * Vg
								Else
									Red = (R * 0.5 + (255 - Rb2) * 0.5)
									Green = (G * 0.5 + (255 - Gb2) * 0.5)
									Blue = (B * 0.5 + (255 - Bb2) * 0.5)

									Red = (Red - 127) * Vg + 127
									Green = (Green - 127) * Vg + 127
									Blue = (Blue - 127) * Vg + 127
								End If
							Case 8 'Add
								' Added bytes saturate at 255: 200 + 100 gives 255.
								If Value(1) = 1 Then
									Alpha = System.Math.Min(255, A + Ab2)
								Else
									Alpha = A
								End If

								If Value(2) = 1 Then
									Red = System.Math.Min(255, R + Rb2)
								Else
									Red = R
								End If

								If Value(3) = 1 Then
									Green = System.Math.Min(255, G + Gb2)
								Else
									Green = G
								End If

								If Value(4) = 1 Then
									Blue = System.Math.Min(255, B + Bb2)
								Else
									Blue = B
								End If

						End Select

						'Correct wrong values
						NewRawArray(RGB + 0) = Convert.ToByte(System.Math.Max(System.Math.Min(Red, 255), 0))
						NewRawArray(RGB + 1) = Convert.ToByte(System.Math.Max(System.Math.Min(Green, 255), 0))
						NewRawArray(RGB + 2) = Convert.ToByte(System.Math.Max(System.Math.Min(Blue, 255), 0))
						' Alpha is stored without clamping. CByte throws OverflowException outside
						' 0 to 255, so every mode has to keep Alpha in that range.
						If BytesInPixel = 4 Then
							NewRawArray(RGB + 3) = CByte(Alpha)
						End If
					Next K
					If RGB > ImgArraySize Then
						Exit For
					End If
				Next i
				' ImgArray1 is ByRef: the caller gets the new array, and the next pass reads the
				' result of this one.
				ImgArray1 = CType(NewRawArray.Clone(), Byte())

			Next Pass

			' Nothing converts to 0 in an Integer function, which is the success value.
			Return Nothing
		End Function

		''' <summary>
		''' Directly GrayScales the image.
		''' </summary>
		''' <param name="bmSrc">Source bitmap.</param>
		''' <returns>Bitmap or Nothing</returns>
		''' <remarks>Works only with 24/32bpp bitmaps.</remarks>
		Public Function GrayScaleImage(ByVal bmSrc As Bitmap) As Bitmap
			If bmSrc Is Nothing Then
				Return Nothing
			End If

			Dim bmDst As Bitmap
			Dim bmData As BitmapData
			Dim bpp, Pos As Integer

			Dim Filter, B, G, R As Integer

			' Works on a clone, so bmSrc stays unchanged.
			bmDst = CType(bmSrc.Clone(), Bitmap)

			'Zielformat ansetzen
			If bmDst.PixelFormat <> PixelFormat.Format32bppArgb And bmDst.PixelFormat <> PixelFormat.Format24bppRgb Then
				' Formats other than 24/32 bpp are redrawn into 24 bpp, which drops any alpha.
				Dim NewTemp As New Bitmap(bmDst.Width, bmDst.Height, PixelFormat.Format24bppRgb)

				Using grph As Graphics = Graphics.FromImage(NewTemp)
					grph.DrawImage(bmDst, New Point(0, 0))
				End Using 'using grph

				bmDst = NewTemp
			End If

			bmData = bmDst.LockBits(New Rectangle(0, 0, bmDst.Width, bmDst.Height), ImageLockMode.ReadWrite, bmDst.PixelFormat)

			bpp = 3

			If bmDst.PixelFormat = PixelFormat.Format32bppArgb Then bpp = 4

			For j As Integer = 0 To bmDst.Height - 1
				For i As Integer = 0 To bmDst.Width - 1
					' Stride includes row padding, so rows are addressed by stride, not by width ×
					' bytes.
					Pos = j * bmData.Stride + i * bpp

					B = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, Pos + 0)
					G = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, Pos + 1)
					R = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, Pos + 2)
					' A plain average, rounded: (10 + 20 + 31) / 3 = 20.33 gives 20. Byte 3 (alpha
					' in 32 bpp) is left as it is.
					Filter = (B + G + R) / 3

					Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, Pos + 0, CByte(Filter))
					Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, Pos + 1, CByte(Filter))
					Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, Pos + 2, CByte(Filter))
				Next
			Next
			bmDst.UnlockBits(bmData)
			Return bmDst
		End Function

#End Region


		''' <summary>
		''' Sets the alphavalue of the whole image
		''' </summary>
		''' <param name="bm32BppSrc">Bitmep to change.</param>
		''' <param name="NewValue">New alphavalue.</param>
		''' <remarks>Uses Alpha-Premultiplication.</remarks>
		Public Sub SetAlphaValueToImage(ByRef bm32BppSrc As Bitmap, ByVal NewValue As Byte)
			Dim bmDst As Bitmap = bm32BppSrc
			Dim bmData As BitmapData
			Dim bpp, Pos As Integer

			If bmDst Is Nothing Then Exit Sub
			' Only 32bppPArgb bitmaps are changed. Any other format returns silently.
			If bmDst.PixelFormat <> PixelFormat.Format32bppPArgb Then Exit Sub

			bmData = bmDst.LockBits(New Rectangle(0, 0, bmDst.Width, bmDst.Height), ImageLockMode.ReadWrite, bmDst.PixelFormat)

			bpp = 4

			For j As Integer = 0 To bmDst.Height - 1
				For i As Integer = 0 To bmDst.Width - 1
					Pos = j * bmData.Stride + i * bpp

					Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, Pos + 3, NewValue)
				Next
			Next

			bmDst.UnlockBits(bmData)
		End Sub

		''' <summary>
		''' Sequential layout keeps the fields in their declared order when the structure is
		''' marshaled.
		''' </summary>
		<StructLayoutAttribute(LayoutKind.Sequential)> _
		Public Structure ImageDataInfoStructure
			Dim ImageWidth As Integer
			Dim ImageHeight As Integer
			Dim ImageMemoryIntPtr As IntPtr
			Dim ImageStrideCurrent As Integer
			Dim ImageDataByteLenght As Integer
			Dim BitsPerPixelCurrent As Integer
			Dim BitsPerPixelSource As Integer
			Dim PaletteLength As Integer
			Dim ErrorNumberOfFunction As Integer
			Dim Reserved As Integer
		End Structure

		Public Function Bitmap_To_ImageDataInfoStructure(ByVal bm As Bitmap) As ImageDataInfoStructure
			Dim ImgStruck As New ImageDataInfoStructure
			Try
				Dim ImgData() As Byte

				' ErrorNumberOfFunction records the last step reached: 1 start, 2 valid bitmap, 3
				' data copied, 4 pointer taken, 0 done. After a caught exception the function
				' returns the structure with the step it failed at.
				ImgStruck.ErrorNumberOfFunction = 1

				If (Not bm Is Nothing) AndAlso (Not bm.Size.IsEmpty) Then
					ImgStruck.ErrorNumberOfFunction = 2

					'Get Information from Source Image
					ImgStruck.BitsPerPixelSource = modImaging.BytesInPixelFormat(bm.PixelFormat)
					If Not bm.Palette Is Nothing AndAlso bm.Palette.Entries.Length > 0 Then
						ImgStruck.PaletteLength = bm.Palette.Entries.Length
					End If

					'need to change Format ?
					modImaging.BitmapToNewPixelFormat(bm, PixelFormat.Format24bppRgb)
					' Both BitsPerPixel fields receive byte counts from BytesInPixelFormat, for
					' example 3 for 24 bpp. bm is ByVal, so the 24 bpp conversion replaces only
					' the local reference; the caller's bitmap keeps its format.
					ImgStruck.BitsPerPixelCurrent = modImaging.BytesInPixelFormat(bm.PixelFormat)
				End If

				'Get the raw data and its pointer
				ImgData = modImaging.BitmapDataToArray(bm, bm.PixelFormat)
				ImgStruck.ErrorNumberOfFunction = 3
				' A copy in unmanaged memory, which the garbage collector neither moves nor frees. The
				' caller frees it with Marshal.FreeHGlobal once no bitmap made from it is used.
				ImgStruck.ImageMemoryIntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(ImgData.Length)
				Runtime.InteropServices.Marshal.Copy(ImgData, 0, ImgStruck.ImageMemoryIntPtr, ImgData.Length)
				ImgStruck.ErrorNumberOfFunction = 4

				If Not ImgData Is Nothing Then
					ImgStruck.ImageDataByteLenght = ImgData.Length
					ImgStruck.ImageWidth = bm.Width
					ImgStruck.ImageHeight = bm.Height
					ImgStruck.ImageStrideCurrent = modImaging.GetScanline(bm.Size, bm.PixelFormat)
				End If

				ImgStruck.ErrorNumberOfFunction = 0

				Return ImgStruck

			Catch ex As Exception
				MsgBox("Error in modImaging:Bitmap_To_ImageDataInfoStructure: " & ex.Message)
			End Try

			Return ImgStruck
		End Function

		''' <summary>
		''' Returns a valid bitmap object from an ImageDataInfoStructure
		''' </summary>
		''' <param name="ImgInfo"></param>
		''' <returns>New valid bitmap object or null</returns>
		''' <remarks></remarks>
		Public Function ImageDataInfoStructure_To_Bitmap(ByVal ImgInfo As ImageDataInfoStructure) As Bitmap
			Try
				Dim Back As Bitmap = Nothing

				'Pointer cant be nothing
				If ImgInfo.ImageDataByteLenght < 1 Or ImgInfo.ImageWidth <= 0 Or ImgInfo.ImageHeight <= 0 Then
					Return Nothing
				End If

				'Use Pointer Data directly to Bitmap
				Back = New Bitmap(ImgInfo.ImageWidth, ImgInfo.ImageHeight, ImgInfo.ImageStrideCurrent, modImaging.PixelFormatInBytes(CInt(ImgInfo.BitsPerPixelCurrent / 8)), ImgInfo.ImageMemoryIntPtr)

				' This Bitmap constructor does not copy. The pixels stay at ImageMemoryIntPtr,
				' which must stay valid and unmoved for as long as the bitmap is used.
				Return Back

			Catch ex As Exception
				MsgBox("Error in modImaging:ImageDataInfoStructure_To_Bitmap: " & ex.Message)
			End Try

			Return Nothing
		End Function

#End Region

#Region "AlphaBlend"

		''' <summary>
		''' Blends two images togheter using the AlphaBlendPercent.
		''' Images must have same size and format.
		''' </summary>
		''' <param name="bmSrc1">Background image.</param>
		''' <param name="bmSrc2">Image to blend over the background.</param>
		''' <param name="BlendPercent">Blendfactor</param>
		''' <returns>Bitmap or Nothing</returns>
		''' <remarks></remarks>
		Public Function AlphaBlendPicture(ByVal bmSrc1 As Bitmap, ByVal bmSrc2 As Bitmap, ByVal BlendPercent As Single) As Bitmap
			If bmSrc1 Is Nothing Then
				Return Nothing
			End If

			' Without an overlay the background instance comes back unchanged.
			If bmSrc2 Is Nothing Then
				Return bmSrc1
			End If

			' The matrix scales only alpha. BlendPercent 40 gives 0.4, so an opaque overlay pixel
			' is drawn with 40 percent coverage.
			Dim AlphaBlendFactor As Single = BlendPercent / 100
			Dim NewColorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
				{New Single() {1, 0, 0, 0, 0}, _
				New Single() {0, 1, 0, 0, 0}, _
				New Single() {0, 0, 1, 0, 0}, _
				New Single() {0, 0, 0, AlphaBlendFactor, 0}, _
				New Single() {0, 0, 0, 0, 1}})
			Dim imgAttr As New System.Drawing.Imaging.ImageAttributes
			Dim rect As Rectangle

			' Draw faded image at final position
			Using G As Graphics = Graphics.FromImage(bmSrc1)
				' Draws into bmSrc1 itself, so the caller's bitmap is changed and returned. The
				' target and source rectangles both use bmSrc2's size, so it is drawn unscaled at the
				' top left.
				rect = New Rectangle(0, 0, bmSrc2.Width, bmSrc2.Height)
				imgAttr.SetColorMatrix(NewColorMatrix)
				G.DrawImage(bmSrc2, rect, 0, 0, bmSrc2.Width, bmSrc2.Height, GraphicsUnit.Pixel, imgAttr)
			End Using

			imgAttr.Dispose()
			Return bmSrc1
		End Function

#End Region

#Region "RotatePicture"

		''' <summary>
		''' Rotates the given bitmap, angle can be +- 360.
		''' Sets the background color to gray hex 808080 if no brush is given. <strong>Makes sense to save the image as png.</strong>
		''' </summary>
		''' <param name="bmSrc">Bitmap to rotate.</param>
		''' <param name="Angle">Angle. Wil be automatically trimmed to +-360</param>
		''' <param name="BackGroundBrush">Brush for background fill, can be nothing.</param>
		''' <param name="Interpolationmode">Interpolation Mode. High quality except if you need speed.</param>
		''' <param name="AllowExpandImageSize">Enlarges the new image so the original image can be stored in one whole. no angle will be cutted off.</param>
		''' <returns>Bitmap or Nothing</returns>
		''' <remarks>Alpha/Blur values are not rotated.</remarks>
		Public Function RotatePicture(ByVal bmSrc As Bitmap, ByVal Angle As Single, ByVal BackGroundBrush As TextureBrush, ByVal Interpolationmode As System.Drawing.Drawing2D.InterpolationMode, ByVal AllowExpandImageSize As Boolean) As Bitmap
			' Angle 0 returns bmSrc itself, not a copy, while 360 is still rotated. bmSrc must not
			' be Nothing.
			If Angle = 0 Then
				Return bmSrc
			End If

			Dim bmDst As Bitmap
			Dim matrix As New Matrix()
			Dim rect0 As Rectangle
			Dim rect1 As Rectangle
			Dim FltR As Single
			Dim FltH As Single
			Dim DblR As Double

			Angle = MyTrimAngle(Angle)

			rect0 = New Rectangle(0, 0, bmSrc.Width, bmSrc.Height)

			If AllowExpandImageSize Then
				DblR = System.Math.PI / 180.0
				' Bounding box of the rotated rectangle: 100 x 50 at 90° gives 50 x 100; at 45°
				' both sides give (50 + 100) × 0.707 = 106.
				FltR = System.Math.Abs(rect0.Height * System.Math.Sin((Angle * DblR))) + System.Math.Abs(rect0.Width * System.Math.Cos((Angle * DblR)))
				FltH = System.Math.Abs(rect0.Height * System.Math.Cos((Angle * DblR))) + System.Math.Abs(rect0.Width * System.Math.Sin((Angle * DblR)))

				bmDst = New Bitmap(System.Math.Abs(CInt(FltR)), System.Math.Abs(CInt(FltH)), bmSrc.PixelFormat)
			Else
				bmDst = New Bitmap(bmSrc.Width, bmSrc.Height, bmSrc.PixelFormat)
			End If

			Dim rotationPoint As New PointF(bmDst.Width / 2.0, bmDst.Height / 2.0)

			' Centers the source in the target; for example, 100 x 50 in 106 x 106 starts at (3,
			' 28). Rotating about the target center then keeps it centered.
			rect1 = New Rectangle((bmDst.Width - rect0.Width) / 2.0, (bmDst.Height - rect0.Height) / 2.0, rect0.Width, rect0.Height)

			' bmDst takes bmSrc's pixel format, and Graphics.FromImage throws for indexed formats.
			Using G As Graphics = Graphics.FromImage(bmDst)
				G.InterpolationMode = Interpolationmode
				If Not (BackGroundBrush Is Nothing) Then
					G.FillRectangle(BackGroundBrush, New Rectangle(0, 0, bmDst.Width, bmDst.Height))
				Else
					G.Clear(Color.FromArgb(128, 128, 128)) 'color that makes sense for the .png Alpha Channel
				End If

				matrix.RotateAt(Angle, rotationPoint)
				G.Transform = matrix
				G.DrawImage(bmSrc, rect1, rect0, GraphicsUnit.Pixel)
			End Using

			Return bmDst
		End Function

		''' <summary>
		''' Trims the angle to 0/360 deg.
		''' </summary>
		''' <param name="Angle"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function MyTrimAngle(ByVal Angle As Single) As Single
			' Brings the angle into 0..360 inclusive: -30 gives 330, 725 gives 5.
			Do While Angle > 360
				Angle = Angle - 360
			Loop

			Do While Angle < 0
				Angle = Angle + 360
			Loop

			Return Angle
		End Function

#End Region

#Region "CaptureScreen"

		''' <summary>
		''' Takes a screenshot from the desktop.
		''' </summary>
		''' <returns>Captured bitmap.</returns>
		''' <remarks></remarks>
		Public Function CaptureScreen() As Bitmap
			Return CaptureScreen(User32.GetDesktopWindow())
		End Function

		''' <summary>
		''' Takes a screenshot and saves the screenshot in the given format under the filename.
		''' </summary>
		''' <param name="handle">Desktophandle.</param>
		''' <param name="filename">File which to save the image.</param>
		''' <param name="format">Format to saveimage with.</param>
		''' <remarks></remarks>
		Public Sub CaptureScreen(ByVal handle As IntPtr, ByVal filename As String, ByVal format As ImageFormat)
			Dim img As Image = CaptureScreen(handle)

			img.Save(filename, format)
			img.Dispose()
		End Sub

		''' <summary>
		''' Takes a screenshot of the desktop.
		''' </summary>
		''' <param name="handle">Desktophandle.</param>
		''' <returns>Screenshot or Nothing.</returns>
		''' <remarks></remarks>
		Public Function CaptureScreen(ByVal handle As IntPtr) As Image
			Dim hdcsrc As IntPtr = User32.GetWindowDC(handle)
			Dim hdcdest As IntPtr

			Dim hBMP As IntPtr
			Dim BMP As Image

			Dim r As New User32.RECT()

			User32.GetWindowRect(handle, r)

			' GetWindowRect returns screen coordinates, so width and height are the differences.
			Dim ScreenWidth As Integer = r.right - r.left
			Dim ScreenHight As Integer = r.bottom - r.top

			hdcdest = GDI32.CreateCompatibleDC(hdcsrc)

			hBMP = GDI32.CreateCompatibleBitmap(hdcsrc, ScreenWidth, ScreenHight)

			' SelectObject returns the previously selected object. It is put back before DeleteDC,
			' so the bitmap is no longer selected into a DC when it is deleted.
			Dim hBMPOld As IntPtr = GDI32.SelectObject(hdcdest, hBMP)

			GDI32.BitBlt(hdcdest, 0, 0, ScreenWidth, ScreenHight, hdcsrc, 0, 0, GDI32.SRCCOPY)

			GDI32.SelectObject(hdcdest, hBMPOld)

			GDI32.DeleteDC(hdcdest)

			User32.ReleaseDC(handle, hdcsrc)

			' FromHbitmap copies the GDI bitmap, so hBMP can be deleted right after.
			BMP = Bitmap.FromHbitmap(hBMP)

			GDI32.DeleteObject(hBMP)

			Return BMP
		End Function

#End Region

#Region "IconFromBitmap"

		''' <summary>
		''' Extracts the first Icon from an bitmap.
		''' </summary>
		''' <param name="bm">Source bitmap.</param>
		''' <returns>Icon or Nothing.</returns>
		''' <remarks></remarks>
		Public Function IconFromBitmap(ByVal bm As Bitmap) As Icon
			Try
				' Any failure, including bm being Nothing, returns Nothing.
				Dim hIcon As IntPtr = bm.GetHicon
				Try
					' The clone owns its own handle, so the one from GetHicon can be destroyed.
					Using ico As Icon = Icon.FromHandle(hIcon)
						Return CType(ico.Clone(), Icon)
					End Using
				Finally
					User32.DestroyIcon(hIcon)
				End Try
			Catch ex As Exception
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' Extracts the first Icon from an bitmap.
		''' </summary>
		''' <param name="img">Source image.</param>
		''' <returns>Icon or Nothing.</returns>
		''' <remarks></remarks>
		Public Function IconFromBitmap(ByVal img As Image) As Icon
			' img must be a Bitmap. For other images the cast throws before the Try of the
			' overload.
			Return IconFromBitmap(CType(img, Bitmap))
		End Function

#End Region

#Region "Load Mouse Cursor"

		''' <summary>
		''' Loads *.cur or *.ani Cursorfile into a valid Mousecursor.
		''' </summary>
		''' <param name="FileName">Filename of cursorfile.</param>
		''' <returns>MouseCursor or Nothing.</returns>
		''' <remarks></remarks>
		Public Function LoadCursor(ByVal FileName As String) As Cursor
			If Not File.Exists(FileName) Then
				Return Nothing
			Else
				Dim Curs As Cursor
				Dim ptr As IntPtr

				Curs = New Cursor(FileName)
				ptr = User32.LoadCursorFromFile(FileName)
				' Sets the Cursor's private "handle" field by reflection to the handle from
				' LoadCursorFromFile. This depends on that field name inside Windows Forms.
				Curs.[GetType]().InvokeMember("handle", Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.SetField, Nothing, Curs, New Object() {ptr})

				Return Curs
			End If
		End Function

#End Region

#Region "Load Associated Icon from file"

		''' <summary>
		''' Loads the "Associated" Icon from a file. 16 x 16 Pixels
		''' </summary>
		''' <param name="fi">File to load the icon from.</param>
		''' <returns>Icon or Nothing.</returns>
		''' <remarks>ImageWithTransparenz</remarks>
		Public Function ImageFromAssociatedFile(ByVal fi As FileInfo) As Bitmap
			Return ImageFromAssociatedFile(fi, New Size(16, 16))
		End Function

		''' <summary>
		''' Loads the "Associated" Icon from a file.
		''' </summary>
		''' <param name="fi">File to load the icon from.</param>
		''' <param name="ImageSize">Size of the resulting image</param>
		''' <returns>Icon or Nothing</returns>
		''' <remarks>ImageWithTransparenz</remarks>
		Public Function ImageFromAssociatedFile(ByVal fi As FileInfo, ByVal ImageSize As Size) As Bitmap
			' Blank bitmap of the requested size. Any failure below returns it instead of Nothing.
			Dim Back As New Bitmap(ImageSize.Width, ImageSize.Height)

			Try
				Using ico As Icon = Icon.ExtractAssociatedIcon(fi.FullName), bm As Bitmap = ico.ToBitmap
					Dim thumb As Bitmap = CType(bm.GetThumbnailImage(ImageSize.Width, ImageSize.Height, Nothing, IntPtr.Zero), Bitmap)
					Back.Dispose()
					Back = thumb
				End Using
			Catch ex As Exception
			End Try
			Return Back
		End Function

#End Region

#Region "Load Bitmap"

		''' <summary>
		''' Loads a bitmap from file without <em>locking</em> the source-file.
		''' </summary>
		''' <param name="FileName">File to load.</param>
		''' <param name="WithDrawingMethode">Copy with drawing function for performance. (Set to True if called from server)</param>
		''' <returns>Bitmap or Nothing.</returns>
		''' <remarks></remarks>
		Public Function LoadBitmapWithoutLock(ByVal FileName As String, ByVal WithDrawingMethode As Boolean) As Bitmap
			'Exit if possible
			If Not File.Exists(FileName) Then
				Return Nothing
			End If

			Dim ImageFromDisk As Bitmap
			Dim newImage As Bitmap
			Dim Fra As FileStream

			ImageFromDisk = Nothing
			newImage = Nothing
			Fra = Nothing

			' Exceptions are swallowed, and the stream is closed in every case.
			Try
				'Open the file with FileStream to prevent locking of the file.
				Fra = New FileStream(FileName, FileMode.Open, FileAccess.Read)

				'Load Inmage in a temp placeholder
				ImageFromDisk = New Bitmap(Fra)

				'Copy Image
				If WithDrawingMethode Then
					' Indexed source formats get 32bppArgb because Graphics.FromImage throws for
					' indexed images. Other formats are kept.
					Dim pixfmt As PixelFormat = PixelFormat.Format32bppArgb

					'Retain indexed pixel format
					If (ImageFromDisk.PixelFormat And PixelFormat.Indexed) = 0 Then
						pixfmt = ImageFromDisk.PixelFormat
					End If

					'Bouncing a bitmap through a canvas bitmap makes the references independent
					'of the original data stream, so the original can be closed.
					' This also converts an indexed format to a non-indexed format
					newImage = New Bitmap(ImageFromDisk.Width, ImageFromDisk.Height, pixfmt)

					Using G As Graphics = Graphics.FromImage(newImage)
						If ImageFromDisk.HorizontalResolution = newImage.HorizontalResolution And ImageFromDisk.VerticalResolution = newImage.VerticalResolution Then
							'The graphics function will upscale if the resolution
							'differs, so we only use it if the resolutions match.
							G.DrawImageUnscaled(ImageFromDisk, 0, 0)
						Else
							'If the resolutions differ, just use a StretchBlt to "correct"
							'the original size to the higher resolution of the system.
							G.DrawImage(ImageFromDisk, New Rectangle(0, 0, newImage.Width, newImage.Height), 0, 0, ImageFromDisk.Width, ImageFromDisk.Height, GraphicsUnit.Pixel)
						End If
					End Using

					ImageFromDisk.Dispose()
				Else
					' The copy holds its own pixels, so the stream can be closed.
					newImage = New Bitmap(ImageFromDisk)
					ImageFromDisk.Dispose()
				End If
			Catch ex As Exception

			Finally
				'Forces close of stream
				If Not Fra Is Nothing Then
					Fra.Close()
				End If
			End Try

			Return newImage
		End Function

#End Region

#Region "CreateColorFade"

		''' <summary>
		''' Creates a color fade
		''' </summary>
		''' <param name="ObjSize">Sizeinpixel of the new image.</param>
		''' <param name="Col1">Start Color as ArdbValue</param>
		''' <param name="Col2">End Color as ArdbValue</param>
		''' <returns>Bitmap</returns>
		''' <remarks></remarks>
		Public Function FarbVerlauf(ByVal ObjSize As Size, Optional ByVal Col1 As Integer = -1, Optional ByVal Col2 As Integer = -1) As Bitmap
			' -1 is also the ARGB value of opaque white, so white cannot be passed as Col2; it
			' becomes gray.
			If Col1 = -1 Then Col1 = Color.White.ToArgb()
			If Col2 = -1 Then Col2 = Color.Gray.ToArgb()

			' ObjSize needs a positive width and height, because both the bitmap and the gradient
			' brush throw on zero.
			Dim bm1 As Bitmap = New Bitmap(ObjSize.Width, ObjSize.Height)
			Dim g1 As Graphics = Graphics.FromImage(bm1)
			Dim ZielRechteck As Rectangle = New Rectangle(0, 0, ObjSize.Width, ObjSize.Height)
			' Vertical mode runs from Col1 at the top to Col2 at the bottom.
			Dim VerlaufBrush As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(ZielRechteck, _
																Color.FromArgb(Col1), _
																Color.FromArgb(Col2), _
																LinearGradientMode.Vertical)

			g1.FillRectangle(VerlaufBrush, ZielRechteck)
			VerlaufBrush.Dispose()
			g1.Dispose()
			Return bm1
		End Function

#End Region

#Region "Save Bitmap as JPG"

		''' <summary>
		''' Saves the desired image as JPG in memory
		''' </summary>
		''' <param name="Img">Image to save</param>
		''' <param name="QualityPercent">Saving quality (0 - 100)</param>
		''' <returns>Memoory stream that is filled with the JPG file</returns>
		''' <remarks></remarks>
		Public Function SaveJpg(ByVal Img As Image, ByVal QualityPercent As Long) As System.IO.MemoryStream
			' Out-of-range quality falls back to 100, not to the nearest limit: -5 and 150 both
			' give 100.
			If QualityPercent < 0 Or QualityPercent > 100 Then
				QualityPercent = 100
			End If

			'jpeg image codec 
			Dim qualityParam As EncoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, QualityPercent)
			Dim jpegCodec As ImageCodecInfo = GetEncoderInfo("image/jpeg")
			Dim encoderParams As EncoderParameters = New EncoderParameters(1)

			encoderParams.Param(0) = qualityParam

			Dim Jpg As System.IO.MemoryStream = New System.IO.MemoryStream
			Img.Save(Jpg, jpegCodec, encoderParams)

			' The stream position is at its end after Save, so rewind it before reading.
			Return Jpg
		End Function

		''' <summary>
		''' Saves the desired image as JPG under the given filename with the desired quality.
		''' </summary>
		''' <param name="FileName">Filename to save image.</param>
		''' <param name="Img">Image to save.</param>
		''' <param name="QualityPercent">Quality of image.</param>
		''' <remarks></remarks>
		Public Sub SaveJpg(ByVal FileName As String, ByVal Img As Image, ByVal QualityPercent As Long)
			If QualityPercent < 0 Or QualityPercent > 100 Then
				QualityPercent = 100
			End If

			Dim qualityParam As EncoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, QualityPercent)
			Dim jpegCodec As ImageCodecInfo = GetEncoderInfo("image/jpeg")
			Dim encoderParams As EncoderParameters = New EncoderParameters(1)

			encoderParams.Param(0) = qualityParam
			Img.Save(FileName, jpegCodec, encoderParams)
		End Sub

		''' <summary>
		''' Gets the codecs for the given mimetype.
		''' </summary>
		''' <param name="MimeType">Mimetype to search for.</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function GetEncoderInfo(ByVal MimeType As String) As ImageCodecInfo
			' get image encoders
			Dim codecs() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
			Dim i As Integer

			For i = 0 To UBound(codecs)
				' search for the corresponding encoder
				If codecs(i).MimeType = MimeType Then
					Return codecs(i)
				End If
			Next

			' no corresponding encoder
			Return Nothing
		End Function

#End Region

#Region "CreateReScaledImage"

		''' <summary>
		''' Creates a Rescaled image in low quality mode.
		''' </summary>
		''' <param name="SrcBm">Source image.</param>
		''' <param name="Percent">Percent to rescale the image to.</param>
		''' <returns>Rescaled image or Nothing.</returns>
		''' <remarks></remarks>
		Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single) As Bitmap
			Return CreateReScaledImage(SrcBm, Percent, False)
		End Function

		''' <summary>
		''' Creates a Rescaled image.
		''' </summary>
		''' <param name="SrcBm">Source image.</param>
		''' <param name="Percent">Percent to rescale the image to.</param>
		''' <param name="QualityMode">If true, then quality has priority over performance.</param>
		''' <returns>Rescaled image or Nothing.</returns>
		''' <remarks></remarks>
		Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single, ByVal QualityMode As Boolean) As Bitmap
			If SrcBm Is Nothing Then
				Return Nothing
			End If

			' Example: 250 pixels at 40 percent gives 2.5 × 40 = 100.
			Dim iW As Integer = (SrcBm.Width / 100) * Percent
			Dim iH As Integer = (SrcBm.Height / 100) * Percent

			Return CreateReScaledImage(SrcBm, New Size(iW, iH), QualityMode)
		End Function

		''' <summary>
		''' Creates a rescaled image in low quality mode
		''' </summary>
		''' <param name="SrcBm">Source image.</param>
		''' <param name="NewSize">New image size.</param>
		''' <returns>Rescaled image or Nothing.</returns>
		''' <remarks></remarks>
		Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size) As Bitmap
			Return CreateReScaledImage(SrcBm, NewSize, False)
		End Function

		''' <summary>
		''' Creates a rescaled image.
		''' </summary>
		''' <param name="SrcBm">Source image.</param>
		''' <param name="NewSize">New image size.</param>
		''' <param name="QualityMode">If true, then quality has priority over performance.</param>
		''' <returns>Rescaled image or Nothing.</returns>
		''' <remarks></remarks>
		Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size, ByVal QualityMode As Boolean) As Bitmap
			If SrcBm Is Nothing Then
				Return Nothing
			End If

			' Even at the same size a clone comes back, so the result is always a new bitmap.
			If SrcBm.Size = NewSize Then
				Return CType(SrcBm.Clone(), Bitmap)
			End If

			' The target is created before the clamps below, so NewSize needs at least 1 x 1.
			' SrcBm must not be indexed, because Graphics.FromImage throws for indexed formats.
			Dim bmDst As Bitmap = New Bitmap(NewSize.Width, NewSize.Height, SrcBm.PixelFormat)

			Using G As Graphics = Graphics.FromImage(bmDst)
				Dim SrcRect As New Rectangle(0, 0, SrcBm.Width, SrcBm.Height)
				Dim DstRect As New Rectangle(0, 0, NewSize.Width, NewSize.Height)

				If DstRect.Width < 1 Then DstRect.Width = 1
				If DstRect.Height < 1 Then DstRect.Height = 1
				If SrcRect.Height <= 1 Then DstRect.Height *= 2

				If QualityMode Then
					G.InterpolationMode = Drawing2D.InterpolationMode.Bicubic
					G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
				Else
					G.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
					G.SmoothingMode = Drawing2D.SmoothingMode.None
				End If

				G.DrawImage(SrcBm, DstRect, SrcRect, GraphicsUnit.Pixel)
			End Using

			Return bmDst
		End Function

#End Region

#Region "Convert Image <-> UnsafeArray"

		''' <summary>
		''' Returns the rawdata of the given image
		''' in its own pixel format.
		''' </summary>
		''' <param name="bmSrc">Source bitmap</param>
		''' <returns>Aray with rawdata and large enough to be a multiply of 4 bytes with empty entries if needed</returns>
		''' <remarks></remarks>
		Public Function BitmapDataToArray(ByVal bmSrc As Bitmap) As Byte()
			Return BitmapDataToArray(bmSrc, bmSrc.PixelFormat)
		End Function


		''' <summary>
		''' Returns the rawdata of a bitmap.
		''' </summary>
		''' <param name="bmSrc">Bitmap to get the data from.</param>
		''' <param name="NeededDestinationPixelFormat">Needed DestinationPixelFormat, converted it will be.</param>
		''' <returns>Aray with rawdata and large enough to be a multiply of 4 bytes with empty entries if needed</returns>
		''' <remarks></remarks>
		Public Function BitmapDataToArray(ByVal bmSrc As Bitmap, ByVal NeededDestinationPixelFormat As PixelFormat) As Byte()
			Dim DstStride As Integer
			Return BitmapDataToArray(bmSrc, NeededDestinationPixelFormat, DstStride)
		End Function

		''' <summary>
		''' Returns the rawdata of a bitmap.
		''' </summary>
		''' <param name="bmSrc">Bitmap to get the data from.</param>
		''' <param name="NeededDestinationPixelFormat">Needed DestinationPixelFormat, converted it will be.</param>
		''' <returns>Aray with rawdata and large enough to be a multiply of 4 bytes with empty entries if needed</returns>
		''' <remarks></remarks>
		Public Function BitmapDataToArray(ByVal bmSrc As Bitmap, ByVal NeededDestinationPixelFormat As PixelFormat, ByRef DstStride As Integer) As Byte()
			'+ Rückgabe ist 4 es Format in ARGB
			'   RD(0) Blue-Byte 
			'   RD(1) Green-Byte 
			'   RD(2) Red-Byte 
			'   RD(3) Alpha-Byte 
			Dim ReturnData() As Byte = Nothing
			Dim NewBm As Bitmap = Nothing
			Dim BMData As System.Drawing.Imaging.BitmapData
			Dim bpp, ByteLenght As Integer
			Dim Size As Size
			Dim NewStride As Integer
			Dim G As Graphics
			Dim DataOffset As Integer
			Dim ScanPtr As IntPtr
			Dim i As Integer
			Dim rect As Rectangle

			If bmSrc Is Nothing Then
				Return ReturnData
			End If

			' Get width and height of bitmap
			Size = bmSrc.Size
			bpp = BytesInPixelFormat(NeededDestinationPixelFormat)

			'Create new BM with certain fomat
			If NeededDestinationPixelFormat <> bmSrc.PixelFormat Then
				' The conversion draws the source into a bitmap of the wanted format. An indexed
				' target makes Graphics.FromImage throw.
				NewBm = New Bitmap(Size.Width, Size.Height, NeededDestinationPixelFormat)

				'Draw bm to receive ARGB Colorpixel
				G = Graphics.FromImage(NewBm)
				Try
					G.DrawImage(bmSrc, 0, 0)
				Finally
					If Not G Is Nothing Then
						G.Dispose()
					End If
				End Try

				bmSrc = NewBm
			End If


			' Lock bitmap and return bitmap data
			rect = New Rectangle(0, 0, Size.Width, Size.Height)
			BMData = bmSrc.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadOnly, NeededDestinationPixelFormat)

			NewStride = BMData.Stride
			' A negative stride means bottom-up rows: row i starts at Scan0 minus i × |stride|.
			' Rows are copied in that order, so the array is always top-down with a positive
			' stride.
			If NewStride < 0 Then 'Source Vert. Flip
				'if Stride negativ need to change ScanPtr and DataOffset

				'Reading error when Array-Lenght<> bmp.Lenght
				NewStride = NewStride * -1
				' Includes row padding: 5 pixels at 3 bytes with 10 rows gives stride 16 and 160
				' bytes.
				ByteLenght = Size.Height * NewStride

				If ByteLenght > 0 Then
					ReDim ReturnData(0 To ByteLenght - 1)

					DataOffset = 0

					'Copy Data from Bitmem to Array----------
					For i = 0 To Size.Height - 1
						ScanPtr = IntPtr.Add(BMData.Scan0, -DataOffset) 'get ScanBeginPtr

						Runtime.InteropServices.Marshal.Copy(ScanPtr, ReturnData, i * NewStride, NewStride)
						DataOffset += NewStride 'set NewOffset
					Next
				End If
			Else 'Source Vert. not Flip
				ByteLenght = Size.Height * NewStride

				If ByteLenght > 0 Then
					ReDim ReturnData(0 To ByteLenght - 1)
					Runtime.InteropServices.Marshal.Copy(BMData.Scan0, ReturnData, 0, ReturnData.Length)
				End If
			End If

			' Unlock bitmap data
			bmSrc.UnlockBits(BMData)

			' Always the positive stride of the returned array.
			DstStride = NewStride

			If Not NewBm Is Nothing Then
				NewBm.Dispose()
				NewBm = Nothing
			End If

			Return ReturnData
		End Function

		''' <summary>
		''' Retruns the scanline of the Image.
		''' </summary>
		''' <param name="bm">Source Image or Nothing</param>
		''' <returns>ScanLine(Stride) or Nothing</returns>
		''' <remarks>Differs each from image format and size.</remarks>
		Public Function GetScanline(ByVal bm As Bitmap) As Integer
			' Nothing becomes 0 in an Integer function.
			If bm Is Nothing Then Return Nothing
			Return GetScanline(bm.Size, bm.PixelFormat)
		End Function

		''' <summary>
		''' Retruns the scanline of the Image.
		''' </summary>
		''' <param name="ImgSize">Image Size</param>
		''' <param name="PixelFormat">PixelFormat</param>
		''' <returns>ScanLine(Stride)</returns>
		''' <remarks>Differs each from image format and size.</remarks>
		Public Function GetScanline(ByVal ImgSize As Size, ByVal PixelFormat As PixelFormat) As Integer
			Dim BytesInPixel As Integer = BytesInPixelFormat(PixelFormat)
			' Example: width 5 at 3 bytes gives 15; 15 Mod 4 is 3, so 1 padding byte makes 16.
			If (ImgSize.Width * BytesInPixel) Mod 4 = 0 Then
				'Width in Bytes
				Return ImgSize.Width * BytesInPixel
			Else
				'Width in Bytes padded to 4 bytes.
				Dim Strid As Integer = ImgSize.Width * BytesInPixel
				Dim Rest As Integer = 4 - ImgSize.Width * BytesInPixel Mod 4
				Return Strid + Rest
			End If
		End Function

		''' <summary>
		''' Holds the pin of an array whose memory a bitmap from ArrayToBitmapData uses, and frees it
		''' once that bitmap has been collected.
		''' </summary>
		Private NotInheritable Class PinnedArray
			Public Handle As GCHandle
			Protected Overrides Sub Finalize()
				Handle.Free()
			End Sub
		End Class
		Private ReadOnly PinnedArrays As New Runtime.CompilerServices.ConditionalWeakTable(Of Bitmap, PinnedArray)

		''' <summary>
		''' Converts a Array to a new Bitmap or converts a Array to a Pointer to the first element in the Array
		''' </summary>
		''' <param name="ArrSrc">Source Array</param>
		''' <param name="ImageSize">Size of new Bitmap</param>
		''' <param name="SourceArrayPixelFormat">Needed PixelFormat</param>
		''' <param name="Stride">ScanLine or Stride for this Array</param>
		''' <param name="MakeACopy">True = Copy Data to new Bitmap / False = Pointer and unsafe</param>
		''' <returns>New Bitmap with defined Format</returns>
		''' <remarks></remarks>
		Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat, ByVal Stride As Integer, ByVal MakeACopy As Boolean) As Bitmap
			If MakeACopy Then
				' This path copies into memory owned by the new bitmap, so the array can be
				' changed or dropped afterwards.
				Return (ArrayToBitmapData(ArrSrc, ImageSize, SourceArrayPixelFormat))
			Else
				Dim bmDst As Bitmap = Nothing
				Dim ImageHandle As GCHandle

				ImageHandle = GCHandle.Alloc(ArrSrc, GCHandleType.Pinned)
				Dim ImgPointer As IntPtr = ImageHandle.AddrOfPinnedObject()
				bmDst = New Bitmap(ImageSize.Width, ImageSize.Height, Stride, SourceArrayPixelFormat, ImgPointer)
				' The bitmap uses the array's memory, so the pin lasts until the bitmap is collected.
				PinnedArrays.Add(bmDst, New PinnedArray With {.Handle = ImageHandle})

				Return bmDst
			End If
		End Function

		''' <summary>
		''' Converts a string to a valid bitmap
		''' </summary>
		''' <param name="value">string containing bitmap information</param>
		''' <returns>Valid bitmap or Nothing</returns>
		''' <remarks></remarks>
		Public Function StringToBitmap(ByVal value As String) As Bitmap
			If value Is Nothing Then
				Return Nothing
			End If

			' A string starting with ERROR is treated as no image.
			If value.StartsWith("ERROR") Then
				Return Nothing
			End If

			Dim bm As Bitmap = Nothing

			Try
				Dim bytearray As Byte() = Nothing

				'Decode the Base64 string straight to the bytes
				Try
					' If decoding throws, the string is used as it is.
					bytearray = Convert.FromBase64String(value)
				Catch ex As Exception
				End Try

				If bytearray Is Nothing Then
					' Convert the String to an array of bytes. 
					bytearray = Encoding.Unicode.GetBytes(value.ToCharArray())
				End If

				' Convert the array of Bytes To bitmap.
				If Not bytearray Is Nothing AndAlso bytearray.Length > 0 Then
					' Mirrors BitmapToString: the Base64 text holds the file bytes themselves, not
					' their UTF-16 text, which would replace pairs that are no valid UTF-16.
					bm = ArrayToBitmap(bytearray)
				End If

			Catch ex As Exception
			End Try

			Return bm
		End Function

		''' <summary>
		''' Converts the given image to a string that contains all pixels.
		''' </summary>
		''' <param name="bm">Image to convert</param>
		''' <returns>String with image data</returns>
		''' <remarks></remarks>
		Public Function BitmapToString(ByVal bm As Bitmap) As String
			If bm Is Nothing Then
				Return Nothing
			End If

			Dim bytearray As Byte()

			' First gets the String from the Bitmap. 
			Dim temp As String = Nothing
			Try
				' The string carries a complete BMP file, not raw pixels. Any failure returns
				' Nothing.
				bytearray = BitmapToArray(bm, ImageFormat.Bmp)
				temp = Convert.ToBase64String(bytearray)
			Catch ex As Exception
			End Try

			Return temp
		End Function

		''' <summary>
		''' Converts a Array to a new Bitmap
		''' </summary>
		''' <param name="ArrSrc">Source Array</param>
		''' <param name="ImageSize">Size of new Bitmap</param>
		''' <param name="SourceArrayPixelFormat">Needed PixelFormat</param>
		''' <returns>New Bitmap with defined Format</returns>
		''' <remarks></remarks>
		Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat) As Bitmap
			Dim bmDst As Bitmap = Nothing
			Dim BMData As System.Drawing.Imaging.BitmapData
			Dim ByteLenght, BytesInPixel, Stride As Integer
			Dim Size As Size

			If ArrSrc Is Nothing Then Return bmDst

			Size = ImageSize
			bmDst = New Bitmap(Size.Width, Size.Height, SourceArrayPixelFormat)

			'calculate Stride
			BytesInPixel = BytesInPixelFormat(SourceArrayPixelFormat)

			BMData = bmDst.LockBits(New Rectangle(0, 0, Size.Width, Size.Height), System.Drawing.Imaging.ImageLockMode.WriteOnly, SourceArrayPixelFormat)

			'Calculate Stride
			Stride = GetScanline(Size, SourceArrayPixelFormat)

			'Copy Linewise
			ByteLenght = Size.Height * BMData.Stride
			' The array must hold at least Height × the bitmap's own stride bytes, laid out with
			' that stride. A shorter array is not copied, and the bitmap is returned without its
			' data.
			If ArrSrc.Length >= ByteLenght Then
				Runtime.InteropServices.Marshal.Copy(ArrSrc, 0, BMData.Scan0, ByteLenght)
			End If

			bmDst.UnlockBits(BMData)

			Return bmDst
		End Function

		''' <summary>
		''' Returns the pixles of a pixelformat ?bpp / 8
		''' </summary>
		''' <param name="bm">Source image or Nothing if error.</param>
		''' <returns>bytes of 1 pixel (2, 3,4)</returns>
		''' <remarks></remarks>
		Public Function BytesInPixelFormat(ByVal bm As Bitmap) As Integer
			If bm Is Nothing Then Return Nothing
			Return BytesInPixelFormat(bm.PixelFormat)
		End Function

		''' <summary>
		''' Returns the pixles of a pixelformat ?bpp / 8
		''' </summary>
		''' <param name="PixelFormat">PixelFormat</param>
		''' <returns>bytes of 1 pixel (2, 3,4)</returns>
		''' <remarks></remarks>
		Public Function BytesInPixelFormat(ByVal PixelFormat As PixelFormat) As Integer
			Dim Back As Integer = Nothing

			If Back = Nothing Then
				Select Case PixelFormat

					Case Is = Drawing.Imaging.PixelFormat.Format8bppIndexed
						Back = 1
					Case Is = Drawing.Imaging.PixelFormat.Format24bppRgb
						Back = 3
					Case Is = Drawing.Imaging.PixelFormat.Format32bppArgb
						Back = 4
					Case Is = Drawing.Imaging.PixelFormat.Format32bppRgb
						Back = 4
					Case Else
						'unknown fromat so this try
						Dim w As String = PixelFormat.ToString
						w = w.ToLower

						' Later checks override earlier ones, so Format48bppRgb first matches 8,
						' then 48, and gives 6. Names with none of these numbers, such as
						' Format4bppIndexed, give 3.
						If w.Contains("8") Then
							Back = 1
						End If
						If w.Contains("16") Then
							Back = 2
						End If
						If w.Contains("24") Then
							Back = 3
						End If
						If w.Contains("32") Then
							Back = 4
						End If
						If w.Contains("48") Then
							Back = 6
						End If
						If w.Contains("64") Then
							Back = 8
						End If
						If Back = Nothing Then
							Back = 3
						End If
				End Select
			End If

			Return Back
		End Function

		''' <summary>
		''' Returns the bestmatch for this colortype
		''' </summary>
		''' <param name="Bytes">pixles (bpp /8)</param>
		''' <returns>PixelFormat for bytes</returns>
		''' <remarks></remarks>
		Public Function PixelFormatInBytes(ByVal Bytes As Integer) As PixelFormat
			Select Case Bytes
				Case 1
					Return PixelFormat.Format8bppIndexed
				Case 3
					Return PixelFormat.Format24bppRgb
				Case 4
					Return PixelFormat.Format32bppArgb
				' 2 and any other unlisted count fall back to 24 bpp.
				Case Else
					Return PixelFormat.Format24bppRgb
			End Select
		End Function

		''' <summary>
		''' Converts a bitmap to a new bitmap with another pixelformat
		''' </summary>
		''' <param name="bm">Source bitmap obect if success the src object is droped</param>
		''' <param name="DstPixelFormat">Needed PixelFormat</param>
		''' <remarks>direct effect on src object ByRef</remarks>
		Public Sub BitmapToNewPixelFormat(ByRef bm As Bitmap, ByVal DstPixelFormat As PixelFormat)
			Dim Dst As Bitmap

			If bm Is Nothing Then Exit Sub
			'No Change needed ?
			If bm.PixelFormat = DstPixelFormat Then Exit Sub

			'Make new 
			Dst = New Bitmap(bm.Width, bm.Height, DstPixelFormat)

			'Draw Image to new canvas
			Using G As Graphics = Graphics.FromImage(Dst)
				' Same-size pixel rectangles with nearest-neighbour interpolation give a
				' pixel-for-pixel copy, whatever the resolutions.
				G.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
				G.DrawImage(bm, New Rectangle(0, 0, Dst.Width, Dst.Height), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
			End Using

			'drop Old and throw new
			Dim Temp As Bitmap = bm
			' bm is ByRef, so the caller's variable now holds the converted bitmap. DstPixelFormat
			' must not be indexed, because Graphics.FromImage throws for indexed images.
			bm = Dst
		End Sub

#End Region

#Region "Convert Image <-> ByteArray"

		''' <summary>
		''' Converts a bitmap to a array.
		''' </summary>
		''' <param name="Bm">Source bitmap.</param>
		''' <param name="ImageFormat">Format to encode image to.</param>
		''' <returns>Encoded image or Nothing.</returns>
		''' <remarks></remarks>
		Public Function BitmapToArray(ByVal Bm As Bitmap, ByVal ImageFormat As ImageFormat) As Byte()
			If Bm Is Nothing Then
				Return Nothing
			End If

			Dim ImgStream As New MemoryStream

			Bm.Save(ImgStream, ImageFormat)

			' ToArray copies the whole buffer regardless of the stream position.
			Return ImgStream.ToArray()
		End Function

		''' <summary>
		''' Converts an byte array to an bitmap.
		''' </summary>
		''' <param name="B">Byte array to decode.</param>
		''' <returns>Decoded image.</returns>
		''' <remarks></remarks>
		Public Function ArrayToBitmap(ByVal B() As Byte) As Bitmap
			' GDI+ needs the stream to stay open for the image's lifetime, so the MemoryStream is
			' not disposed here.
			Return CType(Image.FromStream(New MemoryStream(B)), Bitmap)
		End Function

		Private Class GDI32
			<DllImport("gdi32.dll")> _
			Public Shared Function BitBlt(ByVal hObject As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hObjectSource As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
			End Function

			<DllImport("gdi32.dll")> _
			Public Shared Function CreateCompatibleBitmap(ByVal hDC As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
			End Function

			<DllImport("gdi32.dll")> _
			Public Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
			End Function

			<DllImport("gdi32.dll")> _
			Public Shared Function DeleteDC(ByVal hDC As IntPtr) As Boolean
			End Function

			<DllImport("gdi32.dll")> _
			Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
			End Function

			<DllImport("gdi32.dll")> _
			Public Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
			End Function

			''' <summary>
			''' SRCCOPY is the raster operation that copies the source unchanged.
			''' </summary>
			Public Shared SRCCOPY As Integer = &HCC0020
		End Class

		Private Class User32
			<DllImport("user32.dll")> _
			Public Shared Function LoadCursorFromFile(ByVal fileName As String) As IntPtr
			End Function

			<DllImport("user32.dll")> _
			Public Shared Function GetDesktopWindow() As IntPtr
			End Function

			<DllImport("user32.dll")> _
			Public Shared Function GetWindowDC(ByVal hWnd As IntPtr) As IntPtr
			End Function

			<DllImport("user32.dll")> _
			Public Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef rect As RECT) As IntPtr
			End Function

			<DllImport("user32.dll")> _
			Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As IntPtr
			End Function

			<DllImport("user32.dll")> _
			Public Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
			End Function


			''' <summary>
			''' Field order matches the Win32 RECT: left, top, right, bottom.
			''' </summary>
			Public Structure RECT
				Public left As Integer
				Public top As Integer
				Public right As Integer
				Public bottom As Integer
			End Structure
		End Class

#End Region

		''' <summary>
		''' Alpha is dropped, and each channel becomes two upper-case hex digits; Color.FromArgb(255,
		''' 128, 0) gives "FF8000".
		''' </summary>
		Public Function ColorToHexConverter(ByVal col As Color) As String
			Return col.R.ToString("X2") & col.G.ToString("X2") & col.B.ToString("X2")
		End Function

	End Module
End Namespace
