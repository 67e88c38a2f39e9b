' Provides numeric and geometric helpers as module-level functions: a trapezoid solver that
' derives height, area and base angles from four side lengths, conversions between bytes, bit
' strings and hexadecimal text, linear percent mapping, mapping between map coordinates and image
' pixels, rectangle normalization and hit tests, lenient string-to-number parsing, readable size
' and frequency formatting, clamping, and sorting an index array by a parallel key array. Apart
' from the trapezoid class, which keeps its four sides from construction and recomputes everything
' on each call, no function holds state. Rectangle and size overloads funnel into the point
' versions of PosToPix and PixToPos, hex conversions end in ByteToHex or the two-argument
' HexToByte, and frequency formatting ends in the three-argument HzToKhzMhz. Text parsing goes
' through myVal, which rewrites both '.' and ',' to the current culture's decimal separator before
' converting.
Namespace TB.Math
Public Module modMath
    ''' <summary>
    ''' Holds the two parallel bases and the two legs of a trapezoid. Height, area and base angles
    ''' are derived on demand from these four values.
    ''' </summary>
    Public Class MathTrapezoidClass
        Private m_longBase As Double
        Private m_shortBase As Double
        Private m_leftLeg As Double
        Private m_rightLeg As Double

        ''' <summary>
        ''' Every side is stored through Abs, so a negative length acts like its positive
        ''' counterpart.
        ''' </summary>
        Public Sub New(ByVal longbase As Double, ByVal shortbase As Double, ByVal leftLeg As Double, ByVal rightLeg As Double)
            Me.m_longBase = System.Math.Abs(longbase)
            Me.m_shortBase = System.Math.Abs(shortbase)
            Me.m_leftLeg = System.Math.Abs(leftLeg)
            Me.m_rightLeg = System.Math.Abs(rightLeg)
        End Sub

        ''' <summary>
        ''' Finds the horizontal projection x of the right leg onto the long base. Dropping
        ''' perpendiculars from the top corners splits the long base into the short base plus x and
        ''' d − x, where d = long − short. Setting the height equal from both legs, r² − x² = l² −
        ''' (d − x)², gives x = (r² − l² + d²) / 2d, and the numerator expands d² as long² + short²
        ''' − 2·short·long. Example: bases 10 and 4 with legs 5 and 5 give d = 6 and x = (25 − 25 +
        ''' 36) / 12 = 3. Equal bases make the divisor zero.
        ''' </summary>
        Private Function GetRightSmallBase() As Double
            Dim t As Double
            t = (System.Math.Pow(Me.m_rightLeg, 2) - _
                System.Math.Pow(Me.m_leftLeg, 2) + _
                System.Math.Pow(Me.m_longBase, 2) + _
                System.Math.Pow(Me.m_shortBase, 2) - 2 * Me.m_shortBase * Me.m_longBase) _
                / (2 * (Me.m_longBase - Me.m_shortBase))

            Return t
        End Function

        ''' <summary>
        ''' Height is the remaining side of the right triangle formed by the right leg and its
        ''' projection, sqrt(r² − x²). For the 10/4/5/5 example this is sqrt(25 − 9) = 4. Sides that
        ''' cannot close into a trapezoid give x &gt; r, and Sqrt then returns NaN.
        ''' </summary>
        Public Function GetHeight() As Double
            Dim smallBase As Double = Me.GetRightSmallBase()

            Dim heigth As Double

            heigth = System.Math.Sqrt(System.Math.Pow(Me.m_rightLeg, 2) - System.Math.Pow(smallBase, 2))

            Return heigth
        End Function

        ''' <summary>
        ''' Area is height times the mean of the bases. The 10/4/5/5 example gives 4 × 14 / 2 = 28.
        ''' </summary>
        Public Function GetSquare() As Double
            Dim h As Double = Me.GetHeight()
            Dim square As Double

            square = (h * (Me.m_longBase + Me.m_shortBase)) / 2

            Return square
        End Function

        ''' <summary>
        ''' Reads the angle between the long base and the left leg from its sine, height divided by
        ''' left leg, and returns it in radians.
        ''' </summary>
        Public Function GetLeftBaseRadianAngle() As Double
            Dim h As Double = Me.GetHeight()
            Dim radian As Double
            radian = h / Me.m_leftLeg
            ' Asin only yields 0 to π/2. The value is rounded to 2 places in radians: asin(4 / 5) =
            ' 0.9273 becomes 0.93. The degree overloads work from the unrounded angle, 53.13 degrees.
            radian = System.Math.Round(System.Math.Asin(radian), 2)
            Return radian
        End Function

        ''' <summary>
        ''' Applies the law of cosines to the right triangle with sides right leg, projection x and
        ''' height: cos = (r² + x² − h²) / (2·x·r). Because h² = r² − x², this equals x / r.
        ''' Example: (25 + 9 − 16) / 30 = 0.6, and acos(0.6) = 0.9273 becomes 0.93 after rounding.
        ''' </summary>
        Public Function GetRightBaseRadianAngle() As Double
            Dim smallBase As Double = Me.GetRightSmallBase()
            Dim radian As Double
            radian = (System.Math.Pow(Me.m_rightLeg, 2) + _
                        System.Math.Pow(smallBase, 2) - _
                        System.Math.Pow(Me.GetHeight(), 2)) / _
                        (2 * smallBase * Me.m_rightLeg)
            radian = System.Math.Round(System.Math.Acos(radian), 2)
            Return radian
        End Function

        Public Function GetLeftBaseDegreeAngle() As Double
            Dim r As Double
            r = System.Math.Asin(Me.GetHeight() / Me.m_leftLeg) * 180 / System.Math.PI
            r = System.Math.Round(r, 2)
            Return r
        End Function

        ''' <summary>
        ''' Uses the same cosine as GetRightBaseRadianAngle, but converts to degrees before
        ''' rounding. For the example, acos(0.6) × 180 / π gives 53.13.
        ''' </summary>
        Public Function GetRightBaseDegreeAngle() As Double
            Dim r As Double
            Dim smallBase As Double = Me.GetRightSmallBase()
            r = System.Math.Acos((System.Math.Pow(Me.m_rightLeg, 2) + System.Math.Pow(smallBase, 2) - System.Math.Pow(Me.GetHeight(), 2)) / (2 * smallBase * Me.m_rightLeg)) * 180 / System.Math.PI
            r = System.Math.Round(r, 2)
            Return r
        End Function
    End Class


    ''' <summary>
    ''' Convert.ToString with base 2 drops leading zeros, so the result is left-padded from an
    ''' eight-zero string. For 5, "101" has length 3, Substring(3) supplies "00000", and the result
    ''' is "00000101". A byte's binary form has 1 to 8 digits, so the result always has 8
    ''' characters.
    ''' </summary>
    Public Function ByteToBitString(ByVal value As Byte) As String

        Dim a As String = System.Convert.ToString(value, 2)
        ByteToBitString = "00000000".Substring(a.Length)
        ByteToBitString &= a

    End Function

    ''' <summary>
    ''' Only the first eight characters are converted, because the loop exits as soon as one byte
    ''' has been added. Empty input gives 0. A non-empty string shorter than eight characters makes
    ''' Substring throw, and any character other than 0 or 1 makes Convert.ToByte throw.
    ''' </summary>
    Public Function BitStringToByte(ByVal value As String) As Byte
        Dim Li As New List(Of Byte)

        Dim nVal As Byte
        For i = 0 To value.Length - 1 Step 8
            If Li.Count > 0 Then Exit For
            nVal = System.Convert.ToByte(value.Substring(i, 8), 2)
            Li.Add(nVal)
        Next
        If Li.Count = 0 Then Li.Add(0)
        Return Li(0)
    End Function

    ''' <summary>
    ''' Picks the separator from the content, checking a dash first, then a comma, and otherwise
    ''' reading digit pairs. Both "0A-FF" and "0AFF" yield {10, 255}.
    ''' </summary>
    Public Function HexToByte(ByVal HexValue As String) As Byte()
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""
        If HexValue.Contains("-") Then Return HexToByte(HexValue, "-")
        If HexValue.Contains(",") Then Return HexToByte(HexValue, ",")
        Return HexToByte(HexValue, "")
    End Function

    ''' <summary>
    ''' BitConverter returns bytes in machine order. Reversing them on little-endian hardware puts
    ''' the most significant byte first, so 258 with an empty separator gives "00000102".
    ''' </summary>
    Public Function ValueToHex(ByVal value As Long, ByVal Separator As String) As String
        Dim R As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(R)
        Return ByteToHex(R, Separator)
    End Function
    ''' <summary>
    ''' Same big-endian output for a two-byte value: 1 with an empty separator gives "0001".
    ''' </summary>
    Public Function ValueToHex(ByVal value As UInt16, ByVal Separator As String) As String
        Dim R As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(R)
        Return ByteToHex(R, Separator)
    End Function
    Public Function ValueToHex(ByVal value As Int16, ByVal Separator As String) As String
        Dim R As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(R)
        Return ByteToHex(R, Separator)
    End Function
    Public Function ValueToHex(ByVal value As Integer, ByVal Separator As String) As String
        Dim R As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(R)
        Return ByteToHex(R, Separator)
    End Function
    ''' <summary>
    ''' Without a separator, the text is read in two-character pairs, and a single character is
    ''' first padded, so "F" becomes "0F". An odd length above one makes the last Substring throw.
    ''' With a separator, each part is parsed on its own, so one-digit parts such as "A" are
    ''' accepted. Any part above FF makes Convert.ToByte throw.
    ''' </summary>
    Public Function HexToByte(ByVal HexValue As String, ByVal Separator As String) As Byte()
        Dim R As New List(Of Byte)
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""
        If HexValue.Length = 1 Then HexValue = "0" & HexValue

        If String.IsNullOrEmpty(Separator) Then
            For i = 0 To HexValue.Length - 1 Step 2
                Dim A As Integer
                A = Convert.ToInt32(HexValue.Substring(i, 2), 16)
                Dim Rb As Byte = Convert.ToByte(A)
                R.Add(Rb)
            Next
        Else
            ' Removes a trailing separator so that Split does not produce an empty last part for
            ' Convert.ToInt32.
            If HexValue.EndsWith(Separator) Then HexValue = HexValue.TrimEnd(Separator)
            For Each Hv In HexValue.Split(Separator)
                Dim A As Integer
                A = Convert.ToInt32(Hv, 16)
                Dim Rb As Byte = Convert.ToByte(A)
                R.Add(Rb)
            Next
        End If

        Return R.ToArray
    End Function

    ''' <summary>
    ''' Defaults to a dash separator, which gives "A-FF" for {10, 255}.
    ''' </summary>
    Public Function ByteToHex(ByVal data As Byte()) As String
        Return ByteToHex(data, "-")
    End Function

    ''' <summary>
    ''' Writes each byte in uppercase hex followed by the separator, then trims the trailing
    ''' separator. Bytes are padded to two digits only when there is no separator, which keeps the
    ''' output readable by the pair-reading branch of HexToByte. With a separator the digits are not
    ''' padded, so {1, 255} gives "1-FF". A null array gives an empty result.
    ''' </summary>
    Public Function ByteToHex(ByVal data As Byte(), ByVal separator As String) As String
        If data Is Nothing Then Return ""
        Dim R As String = ""
        For Each b In data
            Dim s As String = b.ToString("X")
            If String.IsNullOrEmpty(separator) AndAlso s.Length = 1 Then s = "0" & s
            R &= s & separator
        Next
        R = R.TrimEnd(separator)
        Return R
    End Function

    ''' <summary>
    ''' Erzeugt einen Float-Wert aus einem (Frequenz-)Bereich und einem Prozentualen Wert
    ''' </summary>
    ''' <param name="valuePercent">Prozentwert</param>
    ''' <param name="Min">Startwert des Bereiches</param>
    ''' <param name="Max">Endwert des Bereiches</param>
    ''' <returns>Errechneter Wert zwischen <paramref name="Min"/> und <paramref name="Max"/></returns>
    Public Function FromPercent(ByVal valuePercent As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' Linear interpolation between Min and Max. For 25 in 100..200, (200 − 100) / 100 × 25 +
        ' 100 = 125. Percentages outside 0..100 extrapolate past the range, and Min greater than
        ' Max runs the range backwards.
        Dim Range As Single = (Max - Min) / 100 * valuePercent
        Range = Range + Min
        Return Range
    End Function

    ''' <summary>
    ''' Erzeugt einen Prozentsatz, den in der Menge des Bereiches <paramref name="Min"/> bis <paramref name="Max"/> <paramref name="Value"/> entspricht.
    ''' Also ist der Wert <paramref name="Min"/> = 0% und <paramref name="Max"/> = 100%
    ''' </summary>
    ''' <param name="value">Wert, der umgerechnet werden soll</param>
    ''' <param name="Min">Startwert des Bereiches</param>
    ''' <param name="Max">Endwert des Bereiches</param>
    ''' <returns>Prozentsatz</returns>
    Public Function ToPercent(ByVal value As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' Inverse of FromPercent: for Max ≠ Min, FromPercent(ToPercent(v, Min, Max), Min, Max)
        ' returns v, up to Single rounding.
        Dim V As Single = (value - Min) / (Max - Min)
        ' If Max equals Min, the result is infinity, or NaN when value also equals Min; both
        ' become 0. Example: 150 in 100..200 gives 0.5 × 100 = 50.
        If Single.IsInfinity(V) OrElse Single.IsNaN(V) Then V = 0
        V = V * 100
        Return V
    End Function

    ''' <summary>
    ''' Turns any object into its type converter's string, lowercases it, and looks for it in the
    ''' semicolon-delimited list. Wrapping the value in semicolons forces a whole-token match, so
    ''' "y" matches but "ye" does not. Boolean True becomes "true" and matches, Integer 1 matches,
    ''' and 2 does not.
    ''' </summary>
    Public Function BooleanConverter(Src As Object) As Boolean
        If Src Is Nothing Then Return False
        Dim trueStrs As String = ";yes;on;1;1;y;enabled;ein;true;"
        Dim R As String = System.ComponentModel.TypeDescriptor.GetConverter(Src.GetType()).ConvertToString(Src)
        If trueStrs.Contains(";" & R.ToLower & ";") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Converts the two opposite corners separately and rebuilds the rectangle from them, so width
    ''' and height scale with the corners.
    ''' </summary>
    Public Function PixToPos(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As RectangleF
        Dim p1, p2 As New PointF
        p1.X = R.X
        p2.X = R.Right

        p1.Y = R.Y
        p2.Y = R.Bottom
        p1 = PixToPos(p1, MapSize, ImgSize)
        p2 = PixToPos(p2, MapSize, ImgSize)
        Return RectangleF.FromLTRB(p1.X, p1.Y, p2.X, p2.Y)
    End Function

    ''' <summary>
    ''' Wraps the image size into a rectangle at the origin for the point version.
    ''' </summary>
    Public Function PosToPix(ByVal pos As PointF, ByVal MapSize As RectangleF, ByVal ImgSize As Drawing.Size) As PointF
        Dim ImgRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PosToPix(pos, MapSize, ImgRect)
    End Function

    Public Function PosToPix(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As RectangleF
        Dim ImgRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PosToPix(R, MapSize, ImgRect)
    End Function

    ''' <summary>
    ''' Maps the two opposite corners through the point version and rebuilds the rectangle from
    ''' left, top, right and bottom.
    ''' </summary>
    Public Function PosToPix(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As RectangleF
        Dim p1, p2 As New PointF
        p1.X = R.X
        p2.X = R.Right

        p1.Y = R.Y
        p2.Y = R.Bottom
        p1 = PosToPix(p1, MapSize, ImgRect)
        p2 = PosToPix(p2, MapSize, ImgRect)
        Return Rectangle.FromLTRB(p1.X, p1.Y, p2.X, p2.Y)
    End Function

    ''' <summary>
    ''' Shifts by the map origin, then scales by the ratio of image size to map size. Example: a map
    ''' with Left 100 and Width 200 on an image 400 wide sends X 150 to (50 / 200) × 400 = 100. Only
    ''' the size of ImgRect is used, not its Left or Top.
    ''' </summary>
    Public Function PosToPix(ByVal pos As PointF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As PointF
        Dim x, y As Single
        ' A zero map dimension or a non-finite coordinate returns (1, 1) instead of dividing.
        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.Y) Then Return New PointF(1, 1)

        'Now, compression linear
        x = pos.X - MapSize.Left
        y = pos.Y - MapSize.Top

        x = x / MapSize.Width * ImgRect.Width
        y = y / MapSize.Height * ImgRect.Height

        Return New PointF(x, y)
    End Function

    Public Function PixToPos(ByVal PixelPos As PointF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As PointF
        Dim ImgRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PixToPos(PixelPos, MapSize, ImgRect)
    End Function

    ''' <summary>
    ''' Inverse of PosToPix: scales the pixel by map size over image size, then adds the map origin.
    ''' Continuing the example, 100 / 400 × 200 + 100 = 150.
    ''' </summary>
    Public Function PixToPos(ByVal PixelPos As PointF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As PointF
        Dim x, y As Single

        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.Y) Then Return New PointF(1, 1)

        x = PixelPos.X
        y = PixelPos.Y

        'Scale Factor
        x = x / ImgRect.Width * MapSize.Width
        y = y / ImgRect.Height * MapSize.Height

        x = x + MapSize.Left
        y = y + MapSize.Top

        Return New PointF(x, y)
    End Function

    Public Function RectToPositiveRect(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As RectangleF
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function

    ''' <summary>
    ''' Each coordinate string is parsed by myVal, so unparsable text counts as 0.
    ''' </summary>
    Public Function RectToPositiveRect(ByVal sX1 As String, ByVal sY1 As String, ByVal sX2 As String, ByVal sY2 As String) As RectangleF
        Dim X1 As Single = myVal(sX1)
        Dim Y1 As Single = myVal(sY1)
        Dim X2 As Single = myVal(sX2)
        Dim Y2 As Single = myVal(sY2)
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function

    ''' <summary>
    ''' Normalizes so that Left ≤ Right and Top ≤ Bottom. FromLTRB(10, 0, 2, 5) has width −8, and
    ''' the swap yields X 2 to 10 with width 8.
    ''' </summary>
    Public Function RectToPositiveRect(ByVal R As RectangleF) As RectangleF
        Dim X1, X2, Y1, Y2 As Single
        X1 = R.X
        Y1 = R.Y
        X2 = R.Right
        Y2 = R.Bottom
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return RectangleF.FromLTRB(X1, Y1, X2, Y2)
    End Function

    ''' <summary>
    ''' Same normalization for integer rectangles.
    ''' </summary>
    Public Function RectToPositiveRect(ByVal R As Rectangle) As Rectangle
        Dim X1, X2, Y1, Y2 As Integer
        X1 = R.X
        Y1 = R.Y
        X2 = R.Right
        Y2 = R.Bottom
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return Rectangle.FromLTRB(X1, Y1, X2, Y2)
    End Function

    ''' <summary>
    ''' Grows the rectangle by Width on each horizontal side and by Height on each vertical side,
    ''' whichever way it is oriented. For a negative width, X moves right and the width becomes more
    ''' negative. Example: X 10 with Width −4 spans 6..10, and inflating by 1 gives X 11 with Width
    ''' −6, which spans 5..11.
    ''' </summary>
    Public Function InflateRect(ByVal SrcRect As RectangleF, ByVal Width As Single, ByVal Height As Single) As RectangleF
        If SrcRect.Left < SrcRect.Right Then
            SrcRect.X -= Width
            SrcRect.Width += Width * 2
        Else
            SrcRect.X += Width
            SrcRect.Width -= Width * 2
        End If

        If SrcRect.Top < SrcRect.Bottom Then
            SrcRect.Y -= Height
            SrcRect.Height += Height * 2
        Else
            SrcRect.Y += Height
            SrcRect.Height -= Height * 2
        End If
        Return SrcRect
    End Function

    ''' <summary>
    ''' Both rectangles are normalized first, so rectangles drawn from either corner are compared by
    ''' the area they cover.
    ''' </summary>
    Public Function InsectsWith(ByVal RectangleSrc As Rectangle, ByVal Rectangle2 As Rectangle) As Boolean
        Return RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2))
    End Function

    Public Function InsectsWith(ByVal RectangleSrc As RectangleF, ByVal Rectangle2 As RectangleF) As Boolean
        Return RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2))
    End Function

    ''' <summary>
    ''' Uses the min and max of each edge pair, so orientation does not matter. All four bounds are
    ''' inclusive, unlike Rectangle.Contains, which excludes the right and bottom edges.
    ''' </summary>
    Public Function ContainsPoint(ByVal RectangleSrc As Rectangle, ByVal Pnt As Point) As Boolean
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function

    Public Function ContainsPoint(ByVal RectangleSrc As RectangleF, ByVal Pnt As PointF) As Boolean
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Keeps a running mean: after i values, Avg = Avg·(i − 1)/i + v/i. For 2, 4, 6 this goes 2,
    ''' then 3, then 3·⅔ + 6·⅓ = 4. Each step is computed in Double and stored back to Single.
    ''' Nothing or an empty list gives 0, and any exception is swallowed, returning the mean reached
    ''' so far.
    ''' </summary>
    Public Function Average(ByVal values As Generic.List(Of Single)) As Single
        Dim Avg As Single = 0
        Try
            If values Is Nothing OrElse values.Count = 0 Then
                Return Avg
            ElseIf values.Count = 1 Then
                Return values(0)
            Else
                Avg = values(0)
                For i = 2 To values.Count
                    Avg = Avg * ((CDbl(i) - 1) / CDbl(i)) + values(i - 1) * (1 / CDbl(i))
                Next
            End If
        Catch ex As Exception
        End Try
        Return Avg
    End Function

    ''' <summary>
    ''' Returns the direction from ptFrom to ptTo in radians, derived from asin(dy / length). A
    ''' positive dx gives −π/2..π/2, and otherwise π − asin covers π/2..3π/2. Example: a vector of
    ''' (0, 1) has dx 0, takes the second branch and gives π − π/2 = π/2, while (−1, 0) gives π.
    ''' Identical points return 0.
    ''' </summary>
    Public Function GetAngle(ByVal ptFrom As PointF, ByVal ptTo As PointF) As Double
        Dim m As Double
        ' Subtracting ptFrom as a SizeF moves the vector so that ptFrom becomes the origin.
        ptTo = ptTo - New SizeF(ptFrom)
        m = System.Math.Sqrt((ptTo.X * ptTo.X) + (ptTo.Y * ptTo.Y))
        If m > 0 Then
            If ptTo.X > 0 Then
                Return (System.Math.Asin((ptTo.Y / m)))
            Else
                Return ((System.Math.PI) - System.Math.Asin((ptTo.Y / m)))
            End If
        Else
            Return (0.0)
        End If
    End Function

    ''' <summary>
    ''' Takes degrees and measures from the Y axis: sine supplies X and cosine supplies Y. So 0°
    ''' points along +Y, and 90° with radius 10 from (0, 0) lands at about (10, 0). This is unlike
    ''' GetAngle, which returns radians measured from the X axis.
    ''' </summary>
    Public Function AngleToPoint(ByVal Alpha As Double, ByVal Radius As Single, ByVal ptFrom As PointF) As PointF
        Alpha = Alpha * System.Math.PI / 180 'Grad to RAD
        Dim X As Single = System.Math.Sin(Alpha) * Radius
        Dim Y As Single = System.Math.Cos(Alpha) * Radius
        Dim pt As New PointF(ptFrom.X + X, ptFrom.Y + Y)
        Return pt
    End Function

    ''' <summary>
    ''' Returns the current culture's decimal separator, for example "," under German culture and
    ''' "." under en-US.
    ''' </summary>
    Public Function DecimalPoint() As String
        Return System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function

    ''' <summary>
    ''' Deletes every character outside the digits, '.', ',', '-' and '+'. 'E' is kept only when the
    ''' uppercase text "E+" or "E-" appears. "12,5 kHz" is reduced to "12,5" and parses to 12.5. The
    ''' Double result is narrowed to Single.
    ''' </summary>
    Public Function myVal(ByVal SourceString As String, ByVal RemoveLetters As Boolean) As Single
        Dim ms As String = "0123456789.,-+"
        If SourceString Is Nothing Then Return 0
        If RemoveLetters Then
            If SourceString.Contains("E+") Or SourceString.Contains("E-") Then ms &= "E"
            Dim i As Integer = 0
            ' After a deletion, i is stepped back so that the character that moved into position i
            ' is checked next.
            Do Until i > SourceString.Length - 1
                If Not ms.Contains(SourceString.Substring(i, 1)) Then
                    SourceString = SourceString.Substring(0, i) & SourceString.Substring(i + 1)
                    i = i - 1
                End If
                i = i + 1
            Loop
        End If
        Return myVal(SourceString)
    End Function

    Public Function myVal(ByVal SourceString As String) As Double
        Dim Res As Double
        Try
            If SourceString Is Nothing Then Return 0
            If SourceString.Length = 0 Then Return 0
            SourceString = SourceString.Replace(".", DecimalPoint).Replace(",", DecimalPoint)
            If SourceString = "-" Then SourceString = "0" '08.10.2009
            If SourceString.ToLower.Contains("e") Then
                Try
                    Return Double.Parse(SourceString, System.Globalization.NumberStyles.Float)
                Catch ex As Exception
                    Return Convert.ToDouble(SourceString)
                End Try
            Else
                Res = Convert.ToDouble(SourceString)
            End If
        Catch ex As Exception
            Res = 0
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Compares character codes up to the length of the shorter string, and the first difference
    ''' decides. When one string is a prefix of the other, it returns False in both directions, so
    ''' "ab" and "abc" rank as equal. Uppercase codes sort before lowercase, so "Z" (90) is not
    ''' larger than "a" (97).
    ''' </summary>
    Public Function IsLarger(ByVal V1 As String, ByVal V2 As String) As Boolean
        Dim A1, A2 As Integer
        Dim mi As Integer

        mi = V1.Length
        If V2.Length < mi Then mi = V2.Length

        For i = 1 To mi
            A1 = Asc(Mid(V1, i, 1))
            A2 = Asc(Mid(V2, i, 1))
            If A1 > A2 Then Return True
            If A1 < A2 Then Return False
        Next
        Return False
    End Function

    ''' <summary>
    ''' Exchanges the two arguments through ByRef.
    ''' </summary>
    Public Sub Swap(ByRef V1 As DateTime, ByRef V2 As DateTime)
        Dim B As DateTime = V1
        V1 = V2 : V2 = B
    End Sub

    Public Sub Swap(ByRef V1 As Integer, ByRef V2 As Integer)
        Dim B As Integer = V1
        V1 = V2 : V2 = B
    End Sub
    Public Sub Swap(ByRef V1 As Object, ByRef V2 As Object)
        Dim B As Object = V1
        V1 = V2 : V2 = B
    End Sub
    Public Sub Swap(ByRef V1 As Byte(), ByRef V2 As Byte())
        Dim B As Byte() = V1
        V1 = V2 : V2 = B
    End Sub


    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As Double, Optional ByVal ASC As Boolean = True)
        '<SortKeyArray> enthält Sortierkeys, wird umsortiert
        '<MyArray> wird nach <SortKeyArray> umsortiert
        ReDim Preserve myArray(UBound(SortKeyArray))
        For I = 0 To UBound(SortKeyArray)
            For J = I + 1 To UBound(SortKeyArray)
                If ASC = True Then
                    If (SortKeyArray(I) > SortKeyArray(J)) Then
                        Swap(myArray(I), myArray(J))
                        Swap(SortKeyArray(I), SortKeyArray(J))
                    End If
                Else
                    If (SortKeyArray(I) < SortKeyArray(J)) Then
                        Swap(myArray(I), myArray(J))
                        Swap(SortKeyArray(I), SortKeyArray(J))
                    End If
                End If
            Next J
        Next I
    End Sub

    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As String, Optional ByVal ASC As Boolean = True)
        '<SortKeyArray> enthält Sortierkeys, wird umsortiert
        '<MyArray> wird nach <SortKeyArray> umsortiert
        ReDim Preserve myArray(UBound(SortKeyArray))
        For I = 0 To UBound(SortKeyArray)
            For J = I + 1 To UBound(SortKeyArray)
                If ASC = True Then
                    If IsLarger(SortKeyArray(I), SortKeyArray(J)) Then 'Strings damit vergleichen
                        Swap(myArray(I), myArray(J))
                        Swap(SortKeyArray(I), SortKeyArray(J)) 'Strings vertauschen, wegen Swap()
                    End If
                Else
                    If Not IsLarger(SortKeyArray(I), SortKeyArray(J)) Then 'Strings damit vergleichen
                        Swap(myArray(I), myArray(J))
                        Swap(SortKeyArray(I), SortKeyArray(J)) 'Strings vertauschen, wegen Swap()
                    End If
                End If
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' Same exchange scheme as the other overloads, using DateTime comparison.
    ''' </summary>
    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As DateTime, Optional ByVal ASC As Boolean = True)
        '<SortKeyArray> enthält Sortierkeys, wird umsortiert
        '<MyArray> wird nach <SortKeyArray> umsortiert
        ReDim Preserve myArray(UBound(SortKeyArray))
        For I = 0 To UBound(SortKeyArray)
            For J = I + 1 To UBound(SortKeyArray)
                If ASC = True Then
                    If SortKeyArray(I) > SortKeyArray(J) Then
                        Swap(myArray(I), myArray(J))
                        Swap(SortKeyArray(I), SortKeyArray(J))
                    End If
                Else
                    If SortKeyArray(I) < SortKeyArray(J) Then
                        Swap(myArray(I), myArray(J))
                        Swap(SortKeyArray(I), SortKeyArray(J))
                    End If
                End If
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' CULng throws an OverflowException for a negative size.
    ''' </summary>
    Public Function BytesToKbMbGb(ByVal ByteSize As Int64) As String
        Return BytesToKbMbGb(CULng(ByteSize))
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024, and each step advances the unit. Example:
    ''' 1536 gives 1.5KB, and 2048 gives 2KB. The largest ULong is 16 after six divisions, so the
    ''' index stays within the seven units. Formatting follows the current culture, so German shows
    ''' "1,5KB".
    ''' </summary>
    Public Function BytesToKbMbGb(ByVal ByteSize As ULong) As String
        Dim dSize As Double
        Dim Index As Integer
        Dim arrEN() As String = New String() {"B", "KB", "MB", "GB", "TB", "PB", "EB"}

        Index = 0
        dSize = ByteSize
        Do Until dSize < 1024
            dSize = dSize / 1024
            Index = Index + 1
        Loop

        ' Whole values are printed without a decimal place.
        If System.Math.Truncate(dSize) = dSize Then Return String.Format("{0:0}", dSize) & arrEN(Index)
        Return String.Format("{0:0.0}", dSize) & arrEN(Index)
    End Function

    ''' <summary>
    ''' Zero decimals, with rounding left to the caller.
    ''' </summary>
    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal AllowRound As Boolean) As String
        Return HzToKhzMhz(Hertz, 0, AllowRound)
    End Function
    ''' <summary>
    ''' One decimal, with scaling that may leave a fraction.
    ''' </summary>
    Public Function HzToKhzMhz(ByVal Hertz As Single) As String
        Return HzToKhzMhz(Hertz, 1, True)
    End Function
    ''' <summary>
    ''' Scales in steps of 1000 and picks the unit name by step count. Digits is placed after "0."
    ''' in the format pattern.
    ''' </summary>
    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal Digits As Integer, ByVal AllowRound As Boolean) As String
        Dim Step1 As Integer = 1000
        Dim arrEN() As String = New String() {"Hz", "kHz", "MHz", "GHz", "THz", "PHz", "EHz"}
        Dim Ergebnis As String = ""
        Dim Index As Integer = 0
        Dim V As Single
        ' Infinity and NaN become 0, so the loop ends and 0 is printed in Hz.
        If Single.IsInfinity(Hertz) Then Hertz = 0
        If Single.IsNaN(Hertz) Then Hertz = 0

        V = Hertz
        Do Until V < Step1
            If Not AllowRound AndAlso GetDecimals(V / Step1) > 0 Then Exit Do
            ' The fraction is kept and rounded to Digits below, so 1500 Hz with one digit becomes
            ' 1.5 kHz. With AllowRound False the loop stops before any step that would leave a
            ' fraction, so 1500 stays 1500 Hz. Negative values never enter the loop.
            V = V / Step1
            Index = Index + 1
        Loop
        Try
            ' A fractional Hz value that is not to be rounded is printed by its own ToString, so
            ' 12.34 Hz stays "12.34Hz".
            If Index = 0 And GetDecimals(V) > 0 And Not AllowRound Then
                Ergebnis = (V.ToString & arrEN(Index))
            Else
                Ergebnis = String.Format("{0:0." & Global.User_SQL_converter.TB.[String].modString.StringDub(Digits, "0") & "}" & arrEN(Index), V) 'one Digits after comma
            End If
        Catch ex As Exception
            ' If formatting throws, the raw value is returned with "Hz" appended.
            Ergebnis = Hertz & "Hz"
        End Try

        Return Ergebnis
    End Function

    ''' <summary>
    ''' The fractional part keeps the sign of V, so −2.75 gives −0.75. A magnitude beyond the
    ''' Integer range makes CInt throw an OverflowException.
    ''' </summary>
    Public Function GetDecimals(ByVal V As Single) As Single
        If Single.IsInfinity(V) Then V = 0
        If Single.IsNaN(V) Then V = 0
        Dim iVal As Integer = CInt(System.Math.Truncate(V))
        Return V - iVal
    End Function

    ''' <summary>
    ''' Same as the Single overload, for Double.
    ''' </summary>
    Public Function GetDecimals(ByVal V As Double) As Double
        If Double.IsInfinity(V) Then V = 0
        If Double.IsNaN(V) Then V = 0
        Dim iVal As Integer = CInt(System.Math.Truncate(V))
        Return V - iVal
    End Function

    ''' <summary>
    ''' Scans from the end for the last numeric character. Everything after it is the unit suffix,
    ''' and everything up to it is parsed by myVal. "1.5MHz" splits into 1.5 and "mhz", giving
    ''' 1500000. The suffix must match one of the listed cases exactly, ignoring case, so a single
    ''' "m" means mega. A suffix with a leading space, or any unknown suffix, leaves the number
    ''' unscaled.
    ''' </summary>
    Public Function kHzMhzToHz(ByVal ValueString As String) As Single
        Dim i As Short
        Dim MissingStellen As Single = 0
        Dim T As String = ""

        ' The text is rewritten only when it does not already contain the culture separator.
        If Not ValueString.Contains(DecimalPoint) Then
            ValueString = ValueString.Replace(",", DecimalPoint).Replace(".", DecimalPoint)
        End If

        For i = ValueString.Length To 1 Step -1
            If IsNumeric(Mid(ValueString, i, 1)) Then
                'Trenner gefunden
                T = Mid(ValueString, i + 1)
                MissingStellen = myVal(Left(ValueString, i))
                Exit For
            End If
        Next

        Select Case T.ToLower
            Case ""
                MissingStellen = MissingStellen
            Case "hz"
                MissingStellen = MissingStellen
            Case "k"
                MissingStellen = MissingStellen * 1000
            Case "khz"
                MissingStellen = MissingStellen * 1000
            Case "mhz"
                MissingStellen = MissingStellen * 1000000
            Case "m"
                MissingStellen = MissingStellen * 1000000
            Case "ghz"
                MissingStellen = MissingStellen * 1000000000
            Case "g"
                MissingStellen = MissingStellen * 1000000000
        End Select
        Return MissingStellen
    End Function

    ''' <summary>
    ''' Clamps into Min..Max. When Min is greater than Max, Min wins: (300, 0, 255) gives 255, and
    ''' (5, 10, 3) gives 10. The clamped value lies between two Byte bounds, so the conversion stays
    ''' within Byte range.
    ''' </summary>
    Public Function myTrim(ByVal Val As Integer, ByVal Min As Byte, ByVal Max As Byte) As Byte
        Return Convert.ToByte(System.Math.Max(System.Math.Min(Val, Max), Min))
    End Function

    Public Function myTrim(ByVal Val As Integer, ByVal Min As Integer, ByVal Max As Integer) As Integer
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function

    Public Function myTrim(ByVal Val As Int64, ByVal Min As Int64, ByVal Max As Int64) As Int64
        If Single.IsNaN(Val) Then Val = Min
        If Single.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function

    ''' <summary>
    ''' NaN and infinity both become Min before clamping, so positive infinity in 0..10 gives 0, not
    ''' 10.
    ''' </summary>
    Public Function myTrim(ByVal Val As Single, ByVal Min As Single, ByVal Max As Single) As Single
        If Single.IsNaN(Val) Then Val = Min
        If Single.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function

    ''' <summary>
    ''' Same clamping as the Single overload, for Double.
    ''' </summary>
    Public Function myTrim(ByVal Val As Double, ByVal Min As Double, ByVal Max As Double) As Double
        If Double.IsNaN(Val) Then Val = Min
        If Double.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
End Module
End Namespace
