' Collects stateless numeric helpers: byte/bit/hex string conversion, percent scaling, mapping
' between map coordinates and image pixels, rectangle normalisation and hit tests, angle and
' trapezoid geometry, key-driven sorting of index arrays, unit formatting for byte sizes and
' frequencies, clamping, and tolerant string-to-number parsing. Many functions build on each
' other. The hex formatters funnel into ByteToHex, and the rectangle mappings split a rectangle
' into two corners and call the point versions. The intersection tests normalise through
' RectToPositiveRect, which uses Swap. The string parsers rely on myVal and DecimalPoint. No
' module-level state exists, so the functions can be called in any order; only MathTrapezoidClass
' keeps data, its four side lengths.
Imports System.ComponentModel
Imports System.Drawing
Imports INPUT___CameraCapture_WPF.TB.String

Namespace TB.Math
Public Module modMath
    ''' <summary>
    ''' Convert.ToString(value, 2) drops leading zeros, so the result is left-padded to eight
    ''' characters: 5 gives "101", and "00000000".Substring(3) prepends "00000" to make "00000101".
    ''' </summary>
    Public Function ByteToBitString(value As Byte) As String
        Dim T As String = Convert.ToString(value, 2)
        Return "00000000".Substring(T.Length) + T
    End Function
    ''' <summary>
    ''' Only the first eight characters are parsed, because the loop exits once one byte is
    ''' collected: "0000010111111111" gives 5. An empty string yields 0.
    ''' </summary>
    Public Function BitStringToByte(value As String) As Byte
        Dim List As New List(Of Byte)
        For i As Integer = 0 To value.Length - 1 Step +8
            If List.Count > 0 Then Exit For
            Dim bb As Byte = Convert.ToByte(value.Substring(i, 8), 2)
            List.Add(bb)
        Next
        If List.Count = 0 Then List.Add(0)
        Return List(0)
    End Function
    ''' <summary>
    ''' Picks the separator by looking for "-" first and then ",". Input with neither is treated as
    ''' a packed run of two-character pairs.
    ''' </summary>
    Public Function HexToByte(HexValue As String) As Byte()
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""
        If HexValue.Contains("-") Then
            Return HexToByte(HexValue, "-")
        ElseIf HexValue.Contains(",") Then
            Return HexToByte(HexValue, ",")
        Else
            Return HexToByte(HexValue, "")
        End If
    End Function
    ''' <summary>
    ''' The bytes are put in most-significant-first order before formatting, so on little-endian
    ''' machines the hex reads like the written number. For example, Int16 258 becomes bytes 01,02,
    ''' shown as "0102" with an empty separator.
    ''' </summary>
    Public Function ValueToHex(value As Long, Separator As String) As String
        Dim bb As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(bb)
        Return ByteToHex(bb, Separator)
    End Function
    Public Function ValueToHex(value As UInt16, Separator As String) As String
        Dim bb As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(bb)
        Return ByteToHex(bb, Separator)
    End Function
    Public Function ValueToHex(value As Int16, Separator As String) As String
        Dim bb As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(bb)
        Return ByteToHex(bb, Separator)
    End Function
    Public Function ValueToHex(value As Int32, Separator As String) As String
        Dim bb As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(bb)
        Return ByteToHex(bb, Separator)
    End Function

    ''' <summary>
    ''' Returns an empty array for null or empty input. Each pair or token is read as base 16 and
    ''' must fit in 0 to 255.
    ''' </summary>
    Public Function HexToByte(HexValue As String, Separator As String) As Byte()
        Dim List As New List(Of Byte)
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""
        ' A lone digit such as "A" is widened to "0A", so it parses as one byte (10) instead of an
        ' incomplete pair.
        If HexValue.Length = 1 Then HexValue = "0" + HexValue

        If String.IsNullOrEmpty(Separator) Then
            ' Without a separator the string is walked in steps of two characters: "0A1F" gives 10
            ' and 31.
            For i As Integer = 0 To HexValue.Length - 1 Step +2
                Dim c As Integer = Convert.ToInt32(HexValue.Substring(i, 2), 16)
                Dim cc As Byte = Convert.ToByte(c)
                List.Add(cc)
            Next
        Else
            ' A trailing separator is dropped before splitting, so "0A-1F-" yields two tokens
            ' rather than an empty third one.
            If HexValue.EndsWith(Separator) Then HexValue = HexValue.TrimEnd(Separator)
            Dim a As String() = HexValue.Split(Separator)
            For Each h As String In a
                Dim c As Integer = Convert.ToInt32(h, 16)
                Dim cc As Byte = Convert.ToByte(c)
                List.Add(cc)
            Next
        End If
        Return List.ToArray
    End Function

    Public Function ByteToHex(data() As Byte) As String
        Return ByteToHex(data, "-")
    End Function
    ''' <summary>
    ''' Returns "" for a null array. Bytes are formatted with "X", which has no fixed width.
    ''' Zero-padding to two digits happens only when the separator is empty, so with "-" the bytes 1
    ''' and 2 give "1-2".
    ''' </summary>
    Public Function ByteToHex(data() As Byte, separator As String) As String
        If data Is Nothing Then Return ""
        Dim buf As String = ""
        For Each b As Byte In data
            Dim a As String = b.ToString("X")
            If String.IsNullOrEmpty(separator) AndAlso a.Length = 1 Then a = "0" & a
            buf &= a & separator
        Next
        ' Removes the separator appended after the last byte.
        buf = buf.TrimEnd(separator)
        Return buf
    End Function

    ''' <summary>
    ''' Maps a 0–100 percentage linearly onto Min..Max: 50 with Min 10 and Max 30 gives 20/100*50 +
    ''' 10 = 20. Percentages outside 0–100 extrapolate past the range.
    ''' </summary>
    Public Function FromPercent(valuePercent As Single, Min As Single, Max As Single) As Single
        Dim val As Single = ((Max - Min) / 100 * valuePercent)
        val += Min
        Return val
    End Function
    ''' <summary>
    ''' Inverse of FromPercent: 20 in 10..30 gives (20-10)/20 = 0.5, then 50. When Min equals Max
    ''' the division gives NaN or infinity, which is replaced by 0.
    ''' </summary>
    Public Function ToPercent(value As Single, Min As Single, Max As Single) As Single
        Dim val As Single = (value - Min) / (Max - Min)
        If Single.IsInfinity(val) OrElse Single.IsNaN(val) Then val = 0
        val *= 100
        Return val
    End Function

    ''' <summary>
    ''' Any value is turned into text by its type's TypeDescriptor converter, then lowercased and
    ''' wrapped in semicolons. An exact match against the word list gives True: True, "Yes", "ON"
    ''' and 1 all match, while "2", "no" and unknown text give False.
    ''' </summary>
    Public Function BooleanConverter(Src As Object) As Boolean
        If Src Is Nothing Then Return False
        Dim OnWords As String = ";yes;on;1;1;y;enabled;ein;true;"
        Dim myString As String = TypeDescriptor.GetConverter(Src.GetType).ConvertToString(Src)
        If OnWords.Contains(";" + myString.ToLower + ";") Then Return True
        Return False
    End Function

    ''' <summary>Konvertiert Pixelangaben zur Geo-Position</summary>
    Public Function PixToPos(R As RectangleF, MapSize As RectangleF, ImgSize As SizeF) As RectangleF
        ' Both corners are mapped on their own and the rectangle is rebuilt from them, so a
        ' rectangle with negative size keeps its orientation.
        Dim PT1 As New PointF
        Dim PT2 As New PointF
        PT1.X = R.X
        PT2.X = R.Right
        PT1.Y = R.Y
        PT2.Y = R.Bottom
        PT1 = PixToPos(PT1, MapSize, ImgSize)
        PT2 = PixToPos(PT2, MapSize, ImgSize)
        Return RectangleF.FromLTRB(PT1.X, PT1.Y, PT2.X, PT2.Y)
    End Function

    ''' <summary>Konvertiert Geo-Position zur Pixelposition</summary>
    Public Function PosToPix(pos As PointF, MapSize As RectangleF, ImgSize As Size) As PointF
        ' Wraps the image size in a rectangle at the origin so the RectangleF overload can do the
        ' mapping.
        Dim TempRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PosToPix(pos, MapSize, TempRect)
    End Function

    ''' <summary>Konvertiert Geo-Position zur Pixelposition</summary>
    Public Function PosToPix(R As RectangleF, MapSize As RectangleF, ImgSize As SizeF) As RectangleF
        Return PosToPix(R, MapSize, New RectangleF(0, 0, ImgSize.Width, ImgSize.Height))
    End Function

    ''' <summary>Konvertiert Geo-Position zur Pixelposition</summary>
    Public Function PosToPix(R As RectangleF, MapSize As RectangleF, ImgRect As RectangleF) As RectangleF
        ' Maps the top-left and bottom-right corners separately through the point overload and
        ' rebuilds the rectangle from the mapped edges.
        Dim PT1 As New PointF
        Dim PT2 As New PointF
        PT1.X = R.X
        PT2.X = R.Right
        PT1.Y = R.Y
        PT2.Y = R.Bottom

        PT1 = PosToPix(PT1, MapSize, ImgRect)
        PT2 = PosToPix(PT2, MapSize, ImgRect)

        Dim Left As Single = PT1.X
        Dim Top As Single = PT1.Y
        Dim Right As Single = PT2.X
        Dim Bottom As Single = PT2.Y
        Return Rectangle.FromLTRB(Left, Top, Right, Bottom)
    End Function

    ''' <summary>Konvertiert Geo-Position zur Pixelposition </summary>
    Public Function PosToPix(pos As PointF, MapSize As RectangleF, ImgRect As RectangleF) As PointF
        ' A zero-sized map or a non-finite coordinate would give division by zero or NaN. Such
        ' input returns the fixed point (1,1) instead.
        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.Y) Then Return New PointF(1, 1)

        ' Shifts the position to the map's origin, then scales by the ratio of image size to map
        ' size. With map X 100, map width 50, image width 200 and pos.X 125, X becomes 25/50*200 =
        ' 100. Only the image rectangle's width and height are used; its X and Y are not added.
        Dim X As Single = (pos.X - MapSize.Left)
        Dim Y As Single = (pos.Y - MapSize.Top)
        X = X / MapSize.Width * ImgRect.Width
        Y = Y / MapSize.Height * ImgRect.Height

        Return New PointF(X, Y)
    End Function

    ''' <summary>Konvertiert Pixelangaben zur Geo-Position</summary>
    Public Function PixToPos(PixelPos As Drawing.PointF, MapSize As RectangleF, ImgSize As SizeF) As Drawing.PointF
        Return PixToPos(PixelPos, MapSize, New RectangleF(0, 0, ImgSize.Width, ImgSize.Height))
    End Function

    ''' <summary>Konvertiert Pixelangaben zur Geo-Position</summary>
    Public Function PixToPos(PixelPos As Drawing.PointF, MapSize As RectangleF, ImgRect As RectangleF) As Drawing.PointF
        ' Same guards as PosToPix: a zero-sized map or a non-finite pixel gives the point (1,1).
        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.Y) Then Return New PointF(1, 1)

        Dim X As Single = PixelPos.X
        Dim Y As Single = PixelPos.Y
        ' Exact inverse of PosToPix. Pixel 100 in a 200-wide image with a map starting at 100 and
        ' 50 wide gives 100/200*50 + 100 = 125.
        X = X / ImgRect.Width * MapSize.Width
        Y = Y / ImgRect.Height * MapSize.Height
        X += MapSize.Left
        Y += MapSize.Top
        Return New PointF(X, Y)
    End Function

    ''' <summary>Sorgt dafür, daß die Rectangle-Positionen positiv werden, ohne das Rectangle-Maß zu verändern</summary>
    ''' <remarks>Spiegelt das Rectangle, falls nötig</remarks>
    Public Function RectToPositiveRect(X1 As Single, Y1 As Single, X2 As Single, Y2 As Single) As RectangleF
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function
    Public Function RectToPositiveRect(sX1 As String, sY1 As String, sX2 As String, sY2 As String) As RectangleF
        ' Each coordinate is parsed with the tolerant myVal, so unparseable text becomes 0 instead
        ' of throwing.
        Dim X1 As Single = myVal(sX1)
        Dim Y1 As Single = myVal(sY1)
        Dim X2 As Single = myVal(sX2)
        Dim Y2 As Single = myVal(sY2)
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function
    ''' <summary>
    ''' Reorders the edges so Left &lt;= Right and Top &lt;= Bottom while keeping the covered area.
    ''' A rectangle from (10,0) to (2,5) becomes (2,0) to (10,5) with width 8.
    ''' </summary>
    Public Function RectToPositiveRect(R As RectangleF) As RectangleF
        Dim X1 As Single = R.X
        Dim Y1 As Single = R.Y
        Dim X2 As Single = R.Right
        Dim Y2 As Single = R.Bottom
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return RectangleF.FromLTRB(X1, Y1, X2, Y2)
    End Function
    Public Function RectToPositiveRect(R As Rectangle) As Rectangle
        Dim X1 As Integer = R.X
        Dim Y1 As Integer = R.Y
        Dim X2 As Integer = R.Right
        Dim Y2 As Integer = R.Bottom
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return Rectangle.FromLTRB(X1, Y1, X2, Y2)
    End Function

    '''<summary>Vergrößert ein Rectangle ohne das Mittelpunkt oder Lage des Rechtecks zu ändern</summary>
    Public Function InflateRect(SrcRect As RectangleF, Width As Single, Height As Single) As RectangleF
        ' Grows the rectangle by Width on each horizontal side and Height on each vertical side,
        ' whatever its orientation. For a normal rectangle X moves back and the size grows by
        ' twice the amount. For a mirrored one (Left >= Right) X moves forward and the negative
        ' size shrinks, so the span still widens. X 10 with width -4 and Width 1 becomes X 11 with
        ' width -6, covering 5..11. A zero width takes the second branch.
        If SrcRect.Left < SrcRect.Right Then
            SrcRect.X -= Width
            SrcRect.Width += (Width * 2)
        Else
            SrcRect.X += Width
            SrcRect.Width -= (Width * 2)
        End If
        If SrcRect.Top < SrcRect.Bottom Then
            SrcRect.Y -= Height
            SrcRect.Height += (Height * 2)
        Else
            SrcRect.Y += Height
            SrcRect.Height -= (Height * 2)
        End If
        Return SrcRect
    End Function


    ''' <summary>Checks if Rectangle intersects with another Rectangle, doesn't verify negative values</summary>
    Public Function InsectsWith(RectangleSrc As Rectangle, Rectangle2 As Rectangle) As Boolean
        ' Both rectangles are normalised first because the framework's IntersectsWith expects
        ' non-negative sizes.
        Return RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2))
    End Function

    ''' <summary>Checks if Rectangle intersects with another Rectangle, doesn't verify negative values</summary>
    Public Function InsectsWith(RectangleSrc As RectangleF, Rectangle2 As RectangleF) As Boolean
        Return RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2))
    End Function

    ''' <summary>Checks if Rectangle contains other Rectangle or Point, doesn't verify negative values</summary>
    Public Function ContainsPoint(RectangleSrc As Rectangle, Pnt As Point) As Boolean
        ' Uses Min and Max of each edge pair, so a mirrored rectangle works without normalising.
        ' All edges are inclusive: a point exactly on Right or Bottom counts as inside.
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function
    ''' <summary>Checks if Rectangle contains other Rectangle or Point, doesn't verify negative values</summary>
    Public Function ContainsPoint(RectangleSrc As RectangleF, Pnt As PointF) As Boolean
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function

    ''' <summary>Durchschnitt über alle Values</summary>
    Public Function Average(values As List(Of Single)) As Single
        ' Keeps a running mean instead of a sum: each new value gets weight 1/i and the previous
        ' mean (i-1)/i. For 2, 4, 6 the mean goes 2, then 3, then 3*(2/3)+6*(1/3) = 4. Null or
        ' empty input gives 0, and any exception leaves the mean reached so far.
        Dim res As Single = 0
        Try
            If values Is Nothing OrElse values.Count = 0 Then Return res
            If values.Count = 1 Then Return values(0)
            res = values(0)
            For i As Int32 = 2 To values.Count
                res = res * CDbl((i - 1) / i) + values(i - 1) * CDbl(1 / i)
            Next
        Catch ex As Exception : End Try
        Return res
    End Function

    Public Function GetAngle(ptFrom As PointF, ptTo As PointF) As Double
        ' Works on the vector from ptFrom to ptTo. The asin of its Y over its length gives
        ' -π/2..π/2 when X is positive. Otherwise π minus that value is used, so the result lies
        ' in -π/2..3π/2. To (-1,0) gives π, to (0,1) gives π/2, and equal points give 0.
        ptTo -= New SizeF(ptFrom)
        Dim d As Double = System.Math.Sqrt(ptTo.X * ptTo.X + ptTo.Y * ptTo.Y)
        If d > 0 Then
            If ptTo.X > 0 Then Return System.Math.Asin(ptTo.Y / d)
            Return System.Math.PI - System.Math.Asin(ptTo.Y / d)
        End If
        Return 0.0
    End Function

    Public Function AngleToPoint(Alpha As Double, Radius As Single, ptFrom As PointF) As PointF
        ' Takes degrees, unlike GetAngle's radians. Sine goes to X and cosine to Y, so 0° points
        ' along +Y: 90° with radius 10 from (0,0) gives about (10,0). The two functions are
        ' therefore not inverses of each other.
        Alpha = (System.Math.PI * Alpha) / 180
        Dim M As Single = System.Math.Sin(Alpha) * Radius
        Dim A As Single = System.Math.Cos(Alpha) * Radius
        Dim P As New PointF(ptFrom.X + M, ptFrom.Y + A)
        Return P
    End Function

    ''' <summary>
    ''' Works out height, area and base angles from the four side lengths of a trapezoid. Negative
    ''' lengths are made positive in the constructor.
    ''' </summary>
    Public Class MathTrapezoidClass

        Private m_longBase As Double
        Private m_shortBase As Double
        Private m_leftLeg As Double
        Private m_rightLeg As Double

        Public Sub New(longbase As Double, shortbase As Double, leftLeg As Double, rightLeg As Double)
            m_longBase = System.Math.Abs(longbase)
            m_shortBase = System.Math.Abs(shortbase)
            m_leftLeg = System.Math.Abs(leftLeg)
            m_rightLeg = System.Math.Abs(rightLeg)
        End Sub

        Private Function GetRightSmallBase() As Double
            ' Gives the horizontal projection x of the right leg. The two legs share the height,
            ' so d² - x² = c² - (a-b-x)², which solves to x = (d² - c² + (a-b)²)/(2(a-b)). With
            ' long base 10, short base 4 and both legs 5, x = 36/12 = 3. Equal bases make the
            ' divisor zero, so the result is not finite.
            Return (m_rightLeg ^ 2 - m_leftLeg ^ 2 + m_longBase ^ 2 + m_shortBase ^ 2 - 2 * m_shortBase * m_longBase) / (2 * (m_longBase - m_shortBase))
        End Function

        Public Function GetHeight() As Double
            Dim smallBase As Double = GetRightSmallBase()
            ' Pythagoras on the right leg: sqrt(5² - 3²) = 4 for the 10/4/5/5 example.
            Return System.Math.Sqrt(m_rightLeg ^ 2 - smallBase ^ 2)
        End Function

        Public Function GetSquare() As Double
            ' Area as height times the average of the bases: 4*(10+4)/2 = 28 for the example.
            Return (GetHeight() * (m_longBase + m_shortBase)) / 2
        End Function

        Public Function GetLeftBaseRadianAngle() As Double
            Dim sinValue As Double = GetHeight() / m_leftLeg
            Return System.Math.Round(System.Math.Asin(sinValue), 2)
        End Function

        Public Function GetRightBaseRadianAngle() As Double
            Dim smallBase As Double = GetRightSmallBase()
            ' Law of cosines in the right triangle of leg, projection and height. For the example,
            ' (25+9-16)/(2*3*5) = 0.6, whose acos is about 0.93 rad. The result is rounded to two
            ' decimals.
            Dim cosValue As Double = (m_rightLeg ^ 2 + smallBase ^ 2 - GetHeight() ^ 2) / (2 * smallBase * m_rightLeg)
            Return System.Math.Round(System.Math.Acos(cosValue), 2)
        End Function

        Public Function GetLeftBaseDegreeAngle() As Double
            ' Degrees come from the unrounded radians, so 3/5 gives 53.13°.
            Dim degree As Double = System.Math.Asin(GetHeight() / m_leftLeg) * 180 / System.Math.PI
            Return System.Math.Round(degree, 2)
        End Function

        Public Function GetRightBaseDegreeAngle() As Double
            Dim smallBase As Double = GetRightSmallBase()
            Dim cosValue As Double = (m_rightLeg ^ 2 + smallBase ^ 2 - GetHeight() ^ 2) / (2 * smallBase * m_rightLeg)
            Dim degree As Double = System.Math.Acos(cosValue) * 180 / System.Math.PI
            Return System.Math.Round(degree, 2)
        End Function
    End Class

#Region "Swap and Sort"
    ''' <summary>
    ''' Compares character codes position by position over the shorter length, and the first
    ''' difference decides. If one string is a prefix of the other, or both are equal, the result is
    ''' False: "abc" versus "ab" gives False.
    ''' </summary>
    Public Function IsLarger(V1 As String, V2 As String) As Boolean
        Dim MaxIndex As Integer = V1.Length
        If V2.Length < MaxIndex Then MaxIndex = V2.Length
        For i As Integer = 1 To MaxIndex
            'Alfa Vergleich
            If Asc(Mid(V1, i, 1)) > Asc(Mid(V2, i, 1)) Then Return True
            If Asc(Mid(V1, i, 1)) < Asc(Mid(V2, i, 1)) Then Exit For
        Next
        Return False
    End Function

    Public Sub Swap(ByRef V1 As DateTime, ByRef V2 As DateTime)
        Dim t As DateTime = V1
        V1 = V2
        V2 = t
    End Sub

    ''' <summary>
    ''' The Swap overloads exchange two variables through ByRef parameters, so the caller's
    ''' variables are changed in place.
    ''' </summary>
    Public Sub Swap(ByRef V1 As Integer, ByRef V2 As Integer)
        Dim t As Integer = V1
        V1 = V2
        V2 = t
    End Sub

    Public Sub Swap(ByRef V1 As Object, ByRef V2 As Object)
        Dim t As Object = V1
        V1 = V2
        V2 = t
    End Sub

    Public Sub Swap(ByRef V1 As Byte(), ByRef V2 As Byte())
        Dim t() As Byte = V1
        V1 = V2
        V2 = t
    End Sub

    ''' <summary>
    ''' myArray is resized to the key count, keeping its leading items. It is then reordered in
    ''' lockstep with the keys, so it comes back as the items arranged by key. Each position i is
    ''' compared with every later one and swapped when out of order. Keys {3,1,2} with items {0,1,2}
    ''' ascending end as keys {1,2,3} and items {1,2,0}. The key array is sorted in place too.
    ''' </summary>
    Public Sub BubbleSort(ByRef myArray() As Integer, SortKeyArray() As Double, Optional ASC As Boolean = True)
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i As Int32 = 0 To UBound(SortKeyArray)
            For ii As Int32 = i + 1 To UBound(SortKeyArray)
                Select Case ASC
                    Case True
                        If SortKeyArray(i) > SortKeyArray(ii) Then
                            'Sortieren
                            Swap(myArray(i), myArray(ii))
                            Swap(SortKeyArray(i), SortKeyArray(ii))
                        End If
                    Case Else
                        If SortKeyArray(i) < SortKeyArray(ii) Then
                            'Sortieren
                            Swap(myArray(i), myArray(ii))
                            Swap(SortKeyArray(i), SortKeyArray(ii))
                        End If
                End Select
            Next
        Next
    End Sub

    Public Sub BubbleSort(ByRef myArray() As Integer, SortKeyArray() As String, Optional ASC As Boolean = True)
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i As Int32 = 0 To UBound(SortKeyArray)
            For ii As Int32 = i + 1 To UBound(SortKeyArray)
                Select Case ASC
                    Case True
                        If IsLarger(SortKeyArray(i), SortKeyArray(ii)) Then
                            'Sortieren
                            Swap(myArray(i), myArray(ii))
                            Swap(SortKeyArray(i), SortKeyArray(ii))
                        End If
                    Case Else
                        ' In descending mode any pair where the first key is not larger is
                        ' swapped, which includes equal keys.
                        If Not IsLarger(SortKeyArray(i), SortKeyArray(ii)) Then
                            'Sortieren
                            Swap(myArray(i), myArray(ii))
                            Swap(SortKeyArray(i), SortKeyArray(ii))
                        End If
                End Select
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same lockstep exchange sort as the other overloads. Date.Compare decides the order, and
    ''' equal dates are never swapped.
    ''' </summary>
    Public Sub BubbleSort(ByRef myArray() As Integer, SortKeyArray() As DateTime, Optional ASC As Boolean = True)
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i As Int32 = 0 To UBound(SortKeyArray)
            For ii As Int32 = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If Date.Compare(SortKeyArray(i), SortKeyArray(ii)) > 0 Then
                        'Sortieren
                        Swap(myArray(i), myArray(ii))
                        Swap(SortKeyArray(i), SortKeyArray(ii))
                    End If
                Else
                    If Date.Compare(SortKeyArray(i), SortKeyArray(ii)) < 0 Then
                        'Sortieren
                        Swap(myArray(i), myArray(ii))
                        Swap(SortKeyArray(i), SortKeyArray(ii))
                    End If
                End If
            Next
        Next
    End Sub
#End Region

    Public Function BytesToKbMbGb(ByteSize As Long) As String
        ' CULng throws OverflowException for a negative size.
        Return BytesToKbMbGb(CULng(ByteSize))
    End Function

    Public Function BytesToKbMbGb(ByteSize As ULong) As String
        Dim Symbols() As String = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        Dim exp As Integer = 0
        Dim Val As Double = ByteSize
        ' Divides by 1024 per step until the value is below 1024, and the step count picks the
        ' unit. Whole results print without decimals, fractional ones with one: 2048 gives "2KB",
        ' 1536 gives "1.5KB".
        While Val >= 1024
            Val /= 1024
            exp += 1
        End While
        If System.Math.Truncate(Val) = Val Then
            Return String.Format("{0:0}", Val) + Symbols(exp)
        Else
            Return String.Format("{0:0.0}", Val) + Symbols(exp)
        End If
    End Function

    Public Function HzToKhzMhz(Hertz As Single, AllowRound As Boolean) As String
        Return HzToKhzMhz(Hertz, 0, AllowRound)
    End Function

    Public Function HzToKhzMhz(Hertz As Single) As String
        Return HzToKhzMhz(Hertz, 1, True)
    End Function

    ''' <summary>
    ''' Infinity and NaN are shown as 0 Hz. Units step by 1000, unlike the 1024 of BytesToKbMbGb.
    ''' </summary>
    Public Function HzToKhzMhz(Hertz As Single, Digits As Integer, AllowRound As Boolean) As String
        If Single.IsInfinity(Hertz) Then Hertz = 0
        If Single.IsNaN(Hertz) Then Hertz = 0

        Dim Symbols() As String = {"Hz", "kHz", "MHz", "GHz", "THz", "PHz", "EHz"}
        Dim txt As String = ""
        Dim exp As Integer = 0
        Dim Val As Single = Hertz
        While Val >= 1000
            ' With AllowRound off, scaling stops as soon as the next unit would need a fraction,
            ' so 1500 stays in Hz rather than becoming 1.5 kHz.
            If AllowRound = False AndAlso GetDecimals(Val / 1000) > 0 Then Exit While
            ' The remainder is kept and rounded to Digits below, so with rounding and one digit
            ' 1500 Hz is shown as "1.5kHz".
            Val = Val / 1000
            exp = exp + 1
        End While
        Try
            ' A fractional value left in plain Hz without rounding is printed in full via
            ' ToString. Every other case uses a fixed number of decimals built from Digits.
            If exp = 0 And GetDecimals(Val) > 0 And AllowRound = False Then
                txt = Val.ToString + Symbols(exp)
            Else
                txt = String.Format("{0:0." + modString.StringDub(Digits, "0") + "}" + Symbols(exp), Val)
            End If
        Catch ex As Exception
            ' If formatting throws, falls back to the raw hertz value in Hz.
            txt = CStr(Hertz) + "Hz"
        End Try

        Return txt
    End Function

    Public Function GetDecimals(V As Single) As Single
        If Single.IsInfinity(V) Then V = 0
        If Single.IsNaN(V) Then V = 0
        ' The fractional part keeps the sign: -2.5 truncates to -2 and gives -0.5. Values outside
        ' the Int32 range fail the conversion.
        Dim vI As Int32 = System.Math.Truncate(V)
        Dim Decs As Single = V - vI
        Return Decs
    End Function

    Public Function GetDecimals(V As Double) As Double
        If Double.IsInfinity(V) Then V = 0
        If Double.IsNaN(V) Then V = 0
        Dim vI As Int32 = System.Math.Truncate(V)
        Dim Decs As Double = V - vI
        Return Decs
    End Function


    Public Function kHzMhzToHz(ValueString As String) As Single
        Dim i As Int16
        Dim Val As Single = 0
        Dim VS As String = ""

        ' If the current culture's decimal separator is absent, "," and "." are both turned into
        ' it, so "2,4k" and "2.4k" read the same.
        If Not ValueString.Contains(DecimalPoint) Then ValueString = ValueString.Replace(",", DecimalPoint).Replace(".", DecimalPoint)

        ' Scans from the end for the last digit. The text after it becomes the unit and the text
        ' up to it is parsed with myVal: "2.4k" gives 2.4 and "k". Input without any digit gives
        ' 0.
        For i = ValueString.Length To 1 Step -1
            If IsNumeric(Mid(ValueString, i, 1)) Then
                VS = Mid(ValueString, i + 1)
                Val = myVal(Left(ValueString, i))
                Exit For
            End If
        Next

        ' The unit must match one of these exactly after lowercasing: "5k" gives 5000, "3MHz"
        ' gives 3,000,000. Any other suffix leaves the number unscaled.
        Select Case VS.ToLower
            Case "", "hz"
                Val = Val
            Case "k", "khz"
                Val *= 1000
            Case "m", "mhz"
                Val *= 1000 * 1000
            Case "g", "ghz"
                Val *= 1000 * 1000 * 1000
            Case Else
        End Select
        kHzMhzToHz = Val
    End Function

#Region "Math.Trim"
    Public Function myTrim(Val As Integer, Min As Byte, Max As Byte) As Byte
        ' Clamps Val into Min..Max and returns it as a Byte: myTrim(300, 0, 255) gives 255.
        ' Because Min is applied last, Min wins if Min > Max.
        Dim Val2 As Byte = Convert.ToByte(System.Math.Max(System.Math.Min(Val, Max), Min))
        Return Val2
    End Function


    Public Function myTrim(Val As Integer, Min As Integer, Max As Integer) As Integer
        ' Min is applied after Max, so myTrim(15, 0, 10) gives 10 and Min wins if Min > Max.
        Dim Val2 As Integer = System.Math.Max(System.Math.Min(Val, Max), Min)
        Return Val2
    End Function

    Public Function myTrim(Val As Long, Min As Long, Max As Long) As Long
        If Single.IsNaN(Val) Then Val = Min
        If Single.IsInfinity(Val) Then Val = Min
        Dim Val2 As Long = System.Math.Max(System.Math.Min(Val, Max), Min)
        Return Val2
    End Function

    Public Function myTrim(Val As Single, Min As Single, Max As Single) As Single
        ' NaN and both infinities are replaced by Min before clamping, so even +Infinity yields
        ' Min, not Max.
        If Single.IsNaN(Val) Then Val = Min
        If Single.IsInfinity(Val) Then Val = Min
        Dim Val2 As Single = System.Math.Max(System.Math.Min(Val, Max), Min)
        Return Val2
    End Function

    Public Function myTrim(Val As Double, Min As Double, Max As Double) As Double
        If Double.IsNaN(Val) Then Val = Min
        If Double.IsInfinity(Val) Then Val = Min
        Dim Val2 As Double = System.Math.Max(System.Math.Min(Val, Max), Min)
        Return Val2
    End Function

    '''<summary>Limitiert einen Winkel auf Positive Werte von 0 bis 360</summary>
    Public Function MyTrimAngle(Angle As Double) As Double
        ' Brings an angle into 0..360 by whole turns: 725 becomes 5 and -30 becomes 330. Exactly
        ' 360 is kept as 360.
        While Angle > 360
            Angle -= 360
        End While
        While Angle < 0
            Angle += 360
        End While
        Return Angle
    End Function
#End Region

#Region "Convert String"
    Public Function DecimalPoint() As String
        ' Uses the current culture, so this is "," under a German culture and "." under an English
        ' one.
        Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function

    ''' <summary>Konvertiert jegliche Zahlen-Strings zu Single</summary>
    Public Function myVal(SourceString As String, RemoveLetters As Boolean) As Single
        ' In cleaning mode every character outside digits, ".", ",", "-" and "+" is removed. "E"
        ' is kept only when "E+" or "E-" appears: "12.5 kg" becomes "12.5", while "1.5E+3" keeps
        ' its exponent. The Double result is narrowed to Single.
        Dim AllowedChars = "0123456789.,-+"
        If SourceString Is Nothing Then Return 0
        If RemoveLetters Then
            'Bereinigen
            If SourceString.Contains("E+") Or SourceString.Contains("E-") Then AllowedChars &= "E"
            Dim i As Integer = 0
            While i <= SourceString.Length - 1
                If Not AllowedChars.Contains(SourceString.Substring(i, 1)) Then
                    SourceString = SourceString.Substring(0, i) & SourceString.Substring(i + 1)
                    ' Stepping the index back makes the loop re-check the position that the next
                    ' character has just moved into.
                    i = i - 1
                End If
                i = i + 1
            End While
        End If
        Return myVal(SourceString)
    End Function

    Public Function myVal(SourceString As String) As Double
        Try
            If SourceString Is Nothing Then Return 0
            If SourceString.Length = 0 Then Return 0
            ' A leading "+" is removed. Both "." and "," are then replaced by the culture's
            ' decimal separator, so "3,5" and "3.5" give 3.5 under any culture.
            If SourceString.StartsWith("+") Then SourceString = SourceString.Substring(1)
            'Lokale Punkte durch Dezimalpunkte ersetzen
            SourceString = SourceString.Replace(".", DecimalPoint)
            SourceString = SourceString.Replace(",", DecimalPoint)
            If SourceString = "-" Then SourceString = "0"
            ' Exponent notation is tried with Double.Parse using NumberStyles.Float, which accepts
            ' exponents. If that fails it falls back to Decimal conversion.
            If SourceString.ToLower.Contains("e") Then
                'https://docs.microsoft.com/de-de/dotnet/standard/base-types/standard-numeric-format-strings
                Try
                    Return Double.Parse(SourceString, Globalization.NumberStyles.Float)
                Catch ex As Exception
                    Return Convert.ToDouble(Convert.ToDecimal(SourceString))
                End Try
            End If
            ' Plain numbers go through Decimal conversion in the current culture. Any failure,
            ' including text such as "abc", makes the outer handler return 0.
            Return Convert.ToDouble(Convert.ToDecimal(SourceString))
        Catch
            'Ignorierung von Fehlern sollte erlaubt sein
            Return 0
        End Try
    End Function
#End Region

End Module
End Namespace
