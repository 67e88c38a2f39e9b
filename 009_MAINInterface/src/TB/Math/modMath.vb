Namespace TB.Math
Public Module modMath

    Public Class MathTrapezoidClass
        ''' <summary>
        ''' Longbase = listrap
        ''' shortbase = minilistrap
        ''' LeftLeg = fiancarda parte sinistra
        ''' rightleg = fiancarda parte destra
        ''' </summary>
        ''' <remarks></remarks>
        Private m_LongBase As Double
        Private m_ShortBase As Double
        Private m_LeftLeg As Double
        Private m_RightLeg As Double
        ''' <summary>
        ''' The sign of every side is discarded, and all results are recomputed from these four
        ''' values on each call.
        ''' </summary>
        Sub New(Longbase As Double, ShortBase As Double, LeftLeg As Double, RightLeg As Double)
            'Assign values
            m_LongBase = System.Math.Abs(Longbase)
            m_ShortBase = System.Math.Abs(ShortBase)
            m_LeftLeg = System.Math.Abs(LeftLeg)
            m_RightLeg = System.Math.Abs(RightLeg)
        End Sub 'New
        'Get right base of trapezium
        Private Function GetRightSmallBase() As Double
            ' Horizontal offset of the right leg from the end of the long base, found by equating
            ' the two height triangles: x = (d² − c² + (a − b)²) / (2(a − b)), where a and b are
            ' the bases and c and d are the left and right legs. For a=10, b=4, c=5, d=5 this
            ' gives x = 36/12 = 3. Equal bases make the divisor zero, so the result is Infinity or
            ' NaN.
            GetRightSmallBase = ((System.Math.Pow(m_RightLeg, 2) - System.Math.Pow(m_LeftLeg, 2) + _
                        System.Math.Pow(m_LongBase, 2) + System.Math.Pow(m_ShortBase, 2) - 2 * m_ShortBase * _
                        m_LongBase) / (2 * (m_LongBase - m_ShortBase)))
        End Function

        'get trapezium height
        Function GetHeight() As Double
            Dim RightBase As Double = GetRightSmallBase()
            ' Height from the right-leg triangle, h = √(d² − x²). In the example that is √(25 − 9)
            ' = 4. If |x| exceeds the right leg the sides cannot close, and Sqrt returns NaN.
            GetHeight = System.Math.Sqrt(System.Math.Pow(m_RightLeg, 2) - System.Math.Pow(RightBase, 2))
        End Function 'GetHeight

        'Get trapezium square
        Function GetSquare() As Double
            GetSquare = GetHeight() * (m_LongBase + m_ShortBase) / 2
        End Function 'GetSquare

        'Get angle at left base
        Function GetLeftBaseRadianAngle() As Double
            ' Acos of the left offset (a − b − x) over the left leg runs from 0 to π, so an obtuse
            ' left base angle is kept. In the example 3/5 gives 0.93 rad.
            GetLeftBaseRadianAngle = System.Math.Round(LeftBaseAngle(), 2)
        End Function 'GetLeftBaseRadianAngle

        'get angle at right base
        Function GetRightBaseRadianAngle() As Double
            GetRightBaseRadianAngle = System.Math.Round(RightBaseAngle(), 2)
        End Function 'GetRightBaseRadianAngle

        ' The unrounded angles, in radians; the radian and degree forms each round their own result.
        Private Function LeftBaseAngle() As Double
            Return System.Math.Acos((m_LongBase - m_ShortBase - GetRightSmallBase()) / m_LeftLeg)
        End Function

        Private Function RightBaseAngle() As Double
            Dim RightBase As Double = GetRightSmallBase()
            ' Right-leg triangle: the cosine is x/d, so 3/5 gives Acos(0.6) ≈ 0.93. A negative x
            ' gives an obtuse angle, and x = 0 a right angle.
            Dim AngleToChange As Double = RightBase / m_RightLeg
            Return System.Math.Acos(AngleToChange)
        End Function
        'Convert angle to degree at left base
        Function GetLeftBaseDegreeAngle() As Double
            ' Degrees come from the unrounded radians, so 4/5 gives 53.13°.
            Dim AngleDegree As Double = LeftBaseAngle() * 180 / System.Math.PI
            GetLeftBaseDegreeAngle = System.Math.Round(AngleDegree, 2)
        End Function 'GetLeftBaseDegreeAngle

        'Convert angle to degree at right base
        Function GetRightBaseDegreeAngle() As Double
            Dim AngleDegree As Double = RightBaseAngle() * 180 / System.Math.PI
            GetRightBaseDegreeAngle = System.Math.Round(AngleDegree, 2)
        End Function 'GetRightBaseDegreeAngle

    End Class

    ''' <summary>
    ''' 1 --> "00000001"
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToBitString(ByVal value As Byte) As String
        Dim r As String
        'convert decimal to binary
        r = Convert.ToString(value, 2)
        'add leading zeros
        Dim t = "00000000".Substring(r.Length)

        Return t & r
    End Function

    ''' <summary>
    ''' "00000001" --> 1
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BitStringToByte(ByVal value As String) As Byte

        ' Each group of 8 binary characters is parsed, but only the first byte is returned. Any
        ' group that is not base 2 makes Convert.ToByte throw.
        Dim byteArray As Byte() = Enumerable.Range(0, (value.Length / 8)).Select(Function(pos) Convert.ToByte(value.Substring(pos * 8, 8), 2)).ToArray()

        If (byteArray Is Nothing OrElse byteArray.Length = 0) Then
            ' Nothing returned from a Byte function is 0.
            Return Nothing
        End If

        Return byteArray(0)

    End Function
    ''' <summary>
    ''' Converte una stringa composta da numeri esadecimali, in un array di byte. Separatore automatico
    ''' </summary>
    ''' <param name="HexValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HexToByte(ByVal HexValue As String) As Byte()
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""
        ' "-" is tested before ",", so text containing both is split on "-" only. Null or empty
        ' text ends up as an empty array.
        If HexValue.Contains("-") Then Return HexToByte(HexValue, "-")
        If HexValue.Contains(",") Then Return HexToByte(HexValue, ",")
        Return HexToByte(HexValue, "")
    End Function


    Public Function ValueToHex(ByVal value As Long, ByVal Separator As String) As String
        Dim myBytes() As Byte = BitConverter.GetBytes(value)
        ' BitConverter returns bytes in machine order. Reversing them on little-endian hosts puts
        ' the most significant byte first: Integer 258 with "" gives "00000102", and Short −1
        ' gives "FFFF".
        If BitConverter.IsLittleEndian Then
            Array.Reverse(myBytes)
        End If
        Return ByteToHex(myBytes, Separator)
    End Function

    Public Function ValueToHex(ByVal value As UShort, ByVal Separator As String) As String
        Dim myBytes() As Byte = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then
            Array.Reverse(myBytes)
        End If
        Return ByteToHex(myBytes, Separator)
    End Function

    Public Function ValueToHex(ByVal value As Short, ByVal Separator As String) As String
        Dim myBytes() As Byte = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then
            Array.Reverse(myBytes)
        End If
        Return ByteToHex(myBytes, Separator)
    End Function

    Public Function ValueToHex(ByVal value As Integer, ByVal Separator As String) As String
        Dim myBytes() As Byte = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then
            Array.Reverse(myBytes)
        End If
        Return ByteToHex(myBytes, Separator)
    End Function
    ''' <summary>
    ''' Converte una sequenza esadecimale specificata, in un array di byte.
    ''' </summary>
    ''' <param name="HexValue">Stringa in formato Esadecimale da convertire.</param>
    ''' <param name="Separator">Separatore utilizzato per chiudere e aprire i byte.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HexToByte(ByVal HexValue As String, ByVal Separator As String) As Byte()

        Dim RetList As New List(Of Byte)
        Dim tByte As Byte
        Dim tInt As Integer
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""
        ' A single digit gets a leading zero, so "A" gives {10}. Without a separator, any other
        ' odd length throws on the last two-character Substring.
        If HexValue.Length = 1 Then HexValue = "0" & HexValue

        If String.IsNullOrEmpty(Separator) Then
            For TT = 0 To HexValue.Length - 1 Step 2
                tInt = Convert.ToInt32(HexValue.Substring(TT, 2), 16)
                tByte = Convert.ToByte(tInt)
                RetList.Add(tByte)
            Next TT
        Else
            Dim pairs() As String
            ' Only the first character of Separator is used to split.
            pairs = HexValue.Split(CChar(Separator))
            For i As Integer = 0 To pairs.Length - 1
                Dim hodnota = pairs(i)
                tInt = Convert.ToInt32(hodnota, 16)
                ' Convert.ToByte throws OverflowException above 255, so a part such as "1FF"
                ' fails. Unpadded parts such as "0-0-1-2" parse back correctly.
                tByte = Convert.ToByte(tInt)
                RetList.Add(tByte)
            Next
        End If

        Return RetList.ToArray

    End Function

    ''' <summary>
    ''' Converte una specificata matrice di byte, ottenendo una stringa esadecimale. Default separatore=-
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToHex(ByVal data() As Byte) As String
        Return ByteToHex(data, "-")
    End Function

    ''' <summary>
    ''' Converte una specificata matrice di byte, ottenendo una stringa esadecimale.
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="Separator">Separatore utilizzato tra i vari byte. Se Separator=- viene restituito un valore analogo a: 3A-E6-C7-2B-1F-FF</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToHex(ByVal data() As Byte, ByVal separator As String) As String
        Dim RetStr As String
        If data Is Nothing Then Return ""
        RetStr = ""
        For Each tByte In data
            Dim tString As String
            tString = tByte.ToString("X")
            ' Single-digit bytes are zero-padded only when there is no separator. Byte 5 is "05"
            ' without a separator but "5" with "-", so separated output has variable-width parts.
            If String.IsNullOrEmpty(separator) AndAlso tString.Length = 1 Then tString = "0" & tString
            RetStr += tString & separator
        Next
        ' CChar keeps only the first character of the separator, and TrimEnd removes every
        ' trailing copy of it. A multi-character separator therefore leaves its other characters
        ' at the end.
        RetStr = RetStr.TrimEnd(CChar(separator))
        Return RetStr
    End Function

    ''' <summary>
    ''' Converte un valore percentuale restituito come un byte giusto in un valore in una scala compresa tra Min e Max
    ''' </summary>
    ''' <param name="valuePercent">Valore percentuale (0-100%, valore restituito in precedenza dalla funzione ToPercent)</param>
    ''' <param name="Min">Valore minimo della scala</param>
    ''' <param name="Max">Valore massimo della scala</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FromPercent(ByVal valuePercent As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' Inverse of ToPercent, with no clamping, so percentages outside 0–100 extrapolate. Over
        ' 0..200, a value of 12.5 gives 25.
        FromPercent = (((Max - Min) / 100) * valuePercent)
        FromPercent += Min
    End Function

    ''' <summary>
    ''' Calcola una posizione proporzionale compresa tra 0 e 100 in base a un valore (compreso tra Min e Max)
    ''' </summary>
    ''' <param name="value">Valore alla quale tradurre in percentuale</param>
    ''' <param name="Min">Valore minimo della scala corrente</param>
    ''' <param name="Max">Valore massimo della scala corrente</param>
    ''' <returns></returns>
    ''' <remarks>Esempio:Il volume di un componente audio può essere impostato da 0 a 65535 (due byte). Ad esempio, sottoponendo lo stato a 348 otterrò il valore
    '''  di 0.5. Ciò permette di utilizzare senza problemi le funzioni 'FromPercent' e 'PercentToValue'</remarks>
    Public Function ToPercent(ByVal value As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' Max = Min gives ±Infinity, or 0/0 = NaN when value = Min as well; both are mapped to 0.
        Dim RetPercent As Single = (value - Min) / (Max - Min)
        If Single.IsInfinity(RetPercent) OrElse Single.IsNaN(RetPercent) Then RetPercent = 0
        RetPercent *= 100
        Return RetPercent
    End Function

    ''' <summary>
    ''' Interpreta un tipo CHAR o qualunque sia convertibile in un tipo boolean.
    ''' E' Vero se è uno dei seguenti valori: ";yes;on;1;1;y;enabled;ein;true;"
    ''' A differenza della funzione PropertyTypeDescriptor.Converter(GetBoolean).ConvertFromString(MyType), è specificabile un range più ampio,
    ''' Inoltre quest funzione gestisce nativamente donme quali 'Enabled' e Disabled'
    ''' </summary>
    ''' <param name="Src"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BooleanConverter(ByVal Src As Object) As Boolean
        If Src Is Nothing Then Return False
        ' Each entry is wrapped in ';', so only whole tokens match: "yes" is True but "ye" is not.
        ' An empty string gives ";;", which is not in the list, so it is False.
        Const TrueValues As String = ";yes;on;1;1;y;enabled;ein;true;"
        ' The value goes through its type converter first, so Boolean True becomes "True" and
        ' Integer 1 becomes "1". ToLower then makes the match case-insensitive.
        Dim RvString As String = System.ComponentModel.TypeDescriptor.GetConverter(Src.GetType).ConvertToString(Src)
        If TrueValues.Contains(";" & RvString.ToLower & ";") Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Converte un rettangolo rappresentato da pixel, in un rettangolo rappresentato in coordinate geografiche. Ad esempio, dopo aver effettuato uno zoom, sviluppo le funzionalità
    ''' di trascinamento e composizione rettangolare, ma questa avviene in pixel(Viewport i pixel .NET), invece a me interessano le coordinate
    ''' </summary>
    ''' <param name="R">Rettangolo rappresentato da pixel</param>
    ''' <param name="MapSize">Dimensione della realtà geografica</param>
    ''' <param name="ImgSize">Dimensione della finestra che inquadra la realtà geografica (in questo caso Viewport)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PixToPos(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As RectangleF

        Dim Pt1 As New PointF With {.X = R.X, .Y = R.Top}
        Dim Pt2 As New PointF With {.X = R.Right, .Y = R.Bottom}

        Pt1 = modMath.PixToPos(Pt1, MapSize, ImgSize)
        Pt2 = modMath.PixToPos(Pt2, MapSize, ImgSize)

        ' Corners are converted separately and joined with FromLTRB, so an inverted input
        ' rectangle stays inverted.
        Return RectangleF.FromLTRB(Pt1.X, Pt1.Y, Pt2.X, Pt2.Y)

    End Function

    ''' <summary>
    ''' Converte un punto rappresentato da coordinate geografiche, in un punto rappresentato in pixel.
    ''' </summary>
    ''' <param name="pos">Punto rappresentato da coordinate geografiche</param>
    ''' <param name="MapSize">Dimensione della realtà geografica</param>
    ''' <param name="ImgSize">Dimensione della finestra che inquadra la realtà geografica (in questo caso Viewport)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PosToPix(ByVal pos As PointF, ByVal MapSize As RectangleF, ByVal ImgSize As Size) As PointF
        Dim tRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PosToPix(pos, MapSize, tRect)
    End Function

    Public Function PosToPix(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As RectangleF
        Dim tRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PosToPix(R, MapSize, tRect)
    End Function

    ''' <summary>
    ''' Converte un rettangolo rappresentato da coordinate geografiche, in un rettangolo rappresentato in pixel.
    ''' </summary>
    ''' <param name="R">Rettangolo rappresentato da coordinate geografiche</param>
    ''' <param name="MapSize">Dimensione della realtà geografica</param>
    ''' <param name="ImgRect">Dimensione della finestra che inquadra la realtà geografica</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PosToPix(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As RectangleF
        Dim Pt1 As New PointF With {.X = R.X, .Y = R.Top}
        Dim Pt2 As New PointF With {.X = R.Right, .Y = R.Bottom}

        Pt1 = modMath.PosToPix(Pt1, MapSize, ImgRect)
        Pt2 = modMath.PosToPix(Pt2, MapSize, ImgRect)

        ' CInt rounds each corner to the nearest integer with ties to even, so 2.5 becomes 2 and
        ' 3.5 becomes 4. The result is then widened back to RectangleF.
        Return Rectangle.FromLTRB(CInt(Pt1.X), CInt(Pt1.Y), CInt(Pt2.X), CInt(Pt2.Y))
    End Function

    ''' <summary>
    ''' Converte un punto rappresentato da coordinate geografiche, in un punto rappresentato in pixel.
    ''' </summary>
    ''' <param name="pos">Punto rappresentato da coordinate geografiche</param>
    ''' <param name="MapSize">Dimensione della realtà geografica</param>
    ''' <param name="ImgRect">Dimensione della finestra che inquadra la realtà geografica</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PosToPix(ByVal pos As PointF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As PointF
        Dim x As Single, y As Single
        ' A degenerate map or a non-finite coordinate returns the fixed point (1,1) instead of
        ' dividing.
        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.Y) Then Return New PointF(1, 1)
        x = pos.X - MapSize.Left
        y = pos.Y - MapSize.Top
        ' Only the width and height of ImgRect are used, and its X and Y are ignored. With map
        ' Left 100, width 50 and image width 200, X 125 maps to (25/50)·200 = 100.
        x = CSng(x / MapSize.Width * ImgRect.Width)
        y = CSng(y / MapSize.Height * ImgRect.Height)
        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' Converte un punto rappresentato da pixel, in un punto rappresentato in coordinate geografiche.
    ''' </summary>
    ''' <param name="PixelPos">Punto rappresentato da pixel</param>
    ''' <param name="MapSize">Dimensione della realtà geografica</param>
    ''' <param name="ImgSize">Dimensione della finestra che inquadra la realtà geografica (in questo caso Viewport)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PixToPos(ByVal PixelPos As PointF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As PointF
        Dim tRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PixToPos(PixelPos, MapSize, tRect)
    End Function

    ''' <summary>
    ''' Converte un punto rappresentato da pixel, in un punto rappresentato in coordinate geografiche.
    ''' </summary>
    ''' <param name="PixelPos">Punto rappresentato da pixel</param>
    ''' <param name="MapSize">Dimensione della realtà geografica</param>
    ''' <param name="ImgRect">Dimensione della finestra che inquadra la realtà geografica</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PixToPos(ByVal PixelPos As PointF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As PointF
        Dim x As Single, y As Single
        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.Y) Then Return New PointF(1, 1)
        x = PixelPos.X
        y = PixelPos.Y
        ' The inverse of PosToPix: pixel 100 gives 100/200·50 + 100 = 125. Width or height of
        ' ImgRect is not checked for zero, and Single division then gives Infinity or NaN.
        x = CSng(x / ImgRect.Width * MapSize.Width)
        y = CSng(y / ImgRect.Height * MapSize.Height)
        x += MapSize.Left
        y += MapSize.Top
        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' Genera un rettangolo in modo da avere la seguenti condiizoni per la Proprietà 'Right', 'Left', 'Width' e per la proprietà 'Bottom', 'Top', 'Height'
    ''' - Right sempre maggiore o uguale a Left, Bottom maggiore o uguale a Top
    ''' </summary>
    ''' <param name="X1"></param>
    ''' <param name="Y1"></param>
    ''' <param name="X2"></param>
    ''' <param name="Y2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RectToPositiveRect(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As RectangleF
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function

    ''' <summary>
    ''' Genera un rettangolo in modo da avere la seguenti condiizoni per la Proprietà 'Right', 'Left', 'Width' e per la proprietà 'Bottom', 'Top', 'Height'
    ''' - Right sempre maggiore o uguale a Left, Bottom maggiore o uguale a Top
    ''' </summary>
    ''' <param name="sX1"></param>
    ''' <param name="sY1"></param>
    ''' <param name="sX2"></param>
    ''' <param name="sY2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RectToPositiveRect(ByVal sX1 As String, ByVal sY1 As String, ByVal sX2 As String, ByVal sY2 As String) As RectangleF
        Dim X1 = CSng(myVal(sX1))
        Dim X2 = CSng(myVal(sX2))
        Dim Y1 = CSng(myVal(sY1))
        Dim Y2 = CSng(myVal(sY2))
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function

    ''' <summary>
    ''' Genera un rettangolo in modo da avere la seguenti condiizoni per la Proprietà 'Right', 'Left', 'Width' e per la proprietà 'Bottom', 'Top', 'Height'
    ''' - Right sempre maggiore o uguale a Left, Bottom maggiore o uguale a Top
    ''' </summary>
    ''' <param name="R"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RectToPositiveRect(ByVal R As RectangleF) As RectangleF
        Dim X1 = R.X, X2 = R.Right, Y1 = R.Y, Y2 = R.Bottom
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return RectangleF.FromLTRB(X1, Y1, X2, Y2)
    End Function

    ''' <summary>
    ''' Genera un rettangolo in modo da avere la seguenti condiizoni per la Proprietà 'Right', 'Left', 'Width' e per la proprietà 'Bottom', 'Top', 'Height'
    ''' - Right sempre maggiore o uguale a Left, Bottom maggiore o uguale a Top
    ''' </summary>
    ''' <param name="R"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RectToPositiveRect(ByVal R As Rectangle) As Rectangle
        Dim X1 = R.X, X2 = R.Right, Y1 = R.Y, Y2 = R.Bottom
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return Rectangle.FromLTRB(X1, Y1, X2, Y2)
    End Function

    ''' <summary>
    ''' Espande un rettangolo virtualmente espandendolo in tutte le direzioni di una determinata costante.
    ''' Es: Rect = 10, 10, 40, 40 --> InflateRect(Rect, 5,5) restituisce un rettangolo uguale a 5, 5, 45, 45
    ''' </summary>
    ''' <param name="SrcRect">Rettangolo da inflazionare.</param>
    ''' <param name="Width">Numero di pixel di espandimento in ampiezza.</param>
    ''' <param name="Height">Numero di pixel di espandimento in lunghezza.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InflateRect(ByVal SrcRect As RectangleF, ByVal Width As Single, ByVal Height As Single) As RectangleF

        ' For an inverted rectangle (Right ≤ Left), X moves the other way and Width shrinks, so
        ' the outline still grows by Width on each side. X 40 with Width −30 and Width 5 becomes X
        ' 45 with Width −40, spanning 5..45. Zero width also takes this branch and grows
        ' correctly.
        If SrcRect.Left < SrcRect.Right Then 'Ordinary Rectangle
            SrcRect.X -= Width
            SrcRect.Width += Width * 2
        Else
            SrcRect.X += Width
            SrcRect.Width -= Width * 2
        End If

        If SrcRect.Top < SrcRect.Bottom Then 'Ordinary Rectangle
            SrcRect.Y -= Height
            SrcRect.Height += Height * 2
        Else
            SrcRect.Y += Height
            SrcRect.Height -= Height * 2
        End If

        Return SrcRect
    End Function


    ''' <summary>
    ''' Stabilisce se due rettangoli hanno almeno un punto in comune. 
    ''' La Funzione 'RectangleSrc.IntersectsWith(Rectangle2)' non è in grado di gestire rettangoli negativi, quindi utilizzo sempre e comunque modMath.RectToPositiveRect
    ''' </summary>
    ''' <param name="RectangleSrc">Rettangolo sorgente, da verificare.</param>
    ''' <param name="Rectangle2">Rettangolo al quale controllare eventuali punti in comune.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsectsWith(ByVal RectangleSrc As Rectangle, ByVal Rectangle2 As Rectangle) As Boolean
        ' Both rectangles are normalized first. Rectangle.IntersectsWith uses strict comparisons,
        ' so rectangles that only share an edge, or that have zero size, do not intersect.
        Return (RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2)))
    End Function


    ''' <summary>
    ''' Stabilisce se due rettangoli hanno almeno un punto in comune.
    ''' La Funzione 'RectangleSrc.IntersectsWith(Rectangle2)' non è in grado di gestire rettangoli negativi, quindi utilizzo sempre e comunque modMath.RectToPositiveRect
    ''' </summary>
    ''' <param name="RectangleSrc">Rettangolo sorgente, da verificare.</param>
    ''' <param name="Rectangle2">Rettangolo al quale controllare eventuali punti in comune.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsectsWith(ByVal RectangleSrc As RectangleF, ByVal Rectangle2 As RectangleF) As Boolean
        Return (RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2)))
    End Function

    ''' <summary>
    ''' Stabilisce se il rettangolo come soggetto d'indagine regionale contiene (o meno) la Coordinata specificata.
    ''' La Funzione 'RectangleSrc.Contains(Pt)' alle volte non è infallibile, perciò utilizzo la seguente.
    ''' </summary>
    ''' <param name="RectangleSrc">Rettangolo al quale controllare, se contiene un punto compreso definito.</param>
    ''' <param name="Pnt">Coordinate da verificare.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsPoint(ByVal RectangleSrc As Rectangle, ByVal Pnt As Point) As Boolean
        ' Get the ordinary values of the rectangle no matter their order.
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        ' All four edges are inclusive, so a point on the right or bottom edge counts as inside,
        ' unlike Rectangle.Contains. The rectangle may be inverted.
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Stabilisce se il rettangolo come soggetto d'indagine regionale contiene (o meno) la Coordinata specificata.
    ''' La Funzione 'RectangleSrc.Contains(Pt)' alle volte non è infallibile, perciò utilizzo la seguente.
    ''' </summary>
    ''' <param name="RectangleSrc">Rettangolo al quale controllare, se contiene un punto compreso definito.</param>
    ''' <param name="Pnt">Coordinate da verificare.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsPoint(ByVal RectangleSrc As RectangleF, ByVal Pnt As PointF) As Boolean
        ' Get the ordinary values of the rectangle no matter their order.
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Restituisce la media ponderata dei valori specificati all'interno di una lista
    ''' </summary>
    ''' <param name="values">Lista di valori dai quali ricavare la media ponderata.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Average(ByVal values As List(Of Single)) As Single
        Dim HR As Single = 0
        Try
            If values Is Nothing OrElse values.Count = 0 Then Return HR
            If values.Count = 1 Then Return values(0)
            HR = values(0)
            For i As Integer = 2 To values.Count
                ' Running mean: mean_i = mean_(i−1)·(i−1)/i + v_i/i, which equals the plain
                ' arithmetic mean without keeping a sum. For {2, 4, 9}: 2, then 3, then 3·2/3 +
                ' 9/3 = 5.
                HR = CSng(HR * ((i - 1) / i) + values(i - 1) * (1 / i))
            Next
        Catch ex As Exception
        End Try
        ' If an exception occurs, the value computed up to that point is returned.
        Return HR
    End Function

    ''' <summary>
    ''' Restituisce l'angolo relativo (in radianti) tra le due coordinate comprese di X e Y.
    ''' </summary>
    ''' <param name="ptFrom">Punto che costituisce l'origine dell'azione.</param>
    ''' <param name="ptTo">Punto che costituisce il punto di arrivo dell'azione.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAngle(ByVal ptFrom As PointF, ByVal ptTo As PointF) As Double
        Dim d As Double

        ' Creates a Virtual vector of the assigned coords.
        ptTo -= New SizeF(ptFrom)

        ' Apply the Formula: SQR(x^2 + y^2)
        d = System.Math.Sqrt(CDbl(ptTo.X * ptTo.X + ptTo.Y * ptTo.Y))

        If d > 0 Then
            If (ptTo.X > 0) Then
                ' x > 0 gives −π/2..π/2, and otherwise π − Asin gives π/2..3π/2, so results span
                ' −π/2..3π/2. For example (0,1) gives π/2, (−1,0) gives π, and (1,−1) gives −π/4.
                Return System.Math.Asin(ptTo.Y / d)
            Else
                Return System.Math.PI - System.Math.Asin(ptTo.Y / d)
            End If
        End If

        ' Coincident points have no direction and return 0.
        Return 0
    End Function

    ''' <summary>
    ''' Restituisce le coordinate di movimento basate su un angolo e un punto d'origine.
    ''' </summary>
    ''' <param name="Alpha">Angolo dal quale ricavare la coordinata, espresso in gradi</param>
    ''' <param name="Radius">Raggio, ovvero la distanza rispetto al punto di origine, dal quale ricavare le coordinate</param>
    ''' <param name="ptFrom">Punto di origine</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AngleToPoint(ByVal Alpha As Double, ByVal Radius As Single, ByVal ptFrom As PointF) As PointF
        Dim PtF As PointF
        Dim x As Single, y As Single
        Alpha = Alpha * System.Math.PI / 180
        ' Sin drives X and Cos drives Y, so 0° points along +Y and 90° along +X: Alpha 90 with
        ' Radius 10 from (0,0) gives about (10, 0). This is a different convention from GetAngle's
        ' radians.
        x = CSng(System.Math.Sin(Alpha) * Radius)
        y = CSng(System.Math.Cos(Alpha) * Radius)
        PtF = New PointF(ptFrom.X + x, ptFrom.Y + y)
        Return PtF
    End Function

    ''' <summary>
    ''' Restituisce il carattere separatore dei decimali
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DecimalPoint() As String
        ' Follows the current thread culture, so myVal parses differently under different
        ' cultures.
        Return System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function

    ''' <summary>
    ''' Trasforma in un valore valido la stringa passata.
    ''' </summary>
    ''' <param name="SourceString">Stringa originaria da tradurre in valore.</param>
    ''' <param name="RemoveLetters">Se -true- allora rimuove lettere di troppo, prima di procedere con la conversione.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function myVal(ByVal SourceString As String, ByVal RemoveLetters As Boolean) As Single
        Dim S As String = "0123456789.,-+"
        Dim TempString As String, i As Integer
        If SourceString Is Nothing Then Return 0
        If RemoveLetters Then
            ' "E" is kept only when an uppercase exponent marker is present. It is then kept
            ' everywhere in the string, not just in the exponent.
            If SourceString.Contains("E+") Or SourceString.Contains("E-") Then S &= "E"
            i = 0
            Do
                If i > SourceString.Length - 1 Then Exit Do
                TempString = SourceString.Substring(i, 1)
                If Not S.Contains(TempString) Then
                    SourceString = SourceString.Substring(0, i) & SourceString.Substring(i + 1)
                    ' Removing a character shifts the rest left, so the index is stepped back to
                    ' recheck the same position. For example "12kHz" becomes "12".
                    i -= 1
                End If
                i += 1
            Loop
        End If
        Return CSng(myVal(SourceString))
    End Function
    ''' <summary>
    '''  Trasforma in un valore valido la stringa passata.
    ''' </summary>
    ''' <param name="SourceString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function myVal(ByVal SourceString As String) As Double

        Try
            If SourceString Is Nothing Then Return 0
            If SourceString.Length = 0 Then Return 0
            ' Both '.' and ',' become the current culture's decimal mark, so they are treated
            ' alike. A string using both, such as "1,234.5", ends up with two marks, fails to
            ' convert and returns 0.
            SourceString = SourceString.Replace(".", DecimalPoint)
            SourceString = SourceString.Replace(",", DecimalPoint)
            ' A lone minus sign, as typed at the start of a negative number, reads as 0.
            If SourceString = "-" Then SourceString = "0"
            Return Convert.ToDouble(SourceString)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Se la prima stringa compreso il codice ASCII è maggiore della seconda, allora restituisce True.
    ''' </summary>
    ''' <param name="V1"></param>
    ''' <param name="V2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsLarger(ByVal V1 As String, ByVal V2 As String) As Boolean
        Dim i As Integer, Max As Integer
        ' Characters are compared by code over the shorter length. When one string is a prefix
        ' of the other, the longer one is larger, so "ab" vs "a" is True.
        Max = V1.Length
        If V2.Length < Max Then Max = V2.Length
        For i = 1 To Max
            If Asc(Mid(V1, i, 1)) > Asc(Mid(V2, i, 1)) Then Return True
            If Asc(Mid(V1, i, 1)) < Asc(Mid(V2, i, 1)) Then Return False
        Next
        Return V1.Length > V2.Length
    End Function

    ''' <summary>
    ''' Scambia i valori dichiarati
    ''' </summary>
    ''' <param name="V1"></param>
    ''' <param name="V2"></param>
    ''' <remarks></remarks>
    Public Sub Swap(ByRef V1 As Date, ByRef V2 As Date)
        Dim dTemp As Date
        dTemp = V1
        V1 = V2
        V2 = dTemp
    End Sub

    ''' <summary>
    ''' Scambia i valori dichiarati
    ''' </summary>
    ''' <param name="V1"></param>
    ''' <param name="V2"></param>
    ''' <remarks></remarks>
    Public Sub Swap(ByRef V1 As Integer, ByRef V2 As Integer)
        Dim iTemp As Integer
        iTemp = V1
        V1 = V2
        V2 = iTemp
    End Sub

    ''' <summary>
    ''' Scambia i valori dichiarati
    ''' </summary>
    ''' <param name="V1"></param>
    ''' <param name="V2"></param>
    ''' <remarks></remarks>
    Public Sub Swap(ByRef V1 As Object, ByRef V2 As Object)
        Dim OTemp As Object
        OTemp = V1
        V1 = V2
        V2 = OTemp
    End Sub

    ''' <summary>
    ''' Scambia i valori dichiarati
    ''' </summary>
    ''' <param name="V1"></param>
    ''' <param name="V2"></param>
    ''' <remarks></remarks>
    Public Sub Swap(ByRef V1 As Byte(), ByRef V2 As Byte())
        Dim BTemp As Byte()
        BTemp = V1
        V1 = V2
        V2 = BTemp
    End Sub

    ''' <summary>
    ''' Effettua il riordino delle coordinate specificate, partendo dall'ID specificato. Il riordino avviene in modo ASC o DESC，
    ''' questo dipende dal valore specificato in 'ASC'
    ''' </summary>
    ''' <param name="myArray"></param>
    ''' <param name="SortKeyArray">Colonna di riferimento da ordinare.</param>
    ''' <param name="ASC">Dipende dall'ordine, in modo ASC oppure DESC</param>
    ''' <remarks></remarks>
    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As Double, Optional ByVal ASC As Boolean = True)
        Dim i, j As Integer
        ' ReDim Preserve resizes myArray to the key count, truncating it or padding it with zeros.
        ' Arrays are references, so the caller's key array is reordered in place even though it is
        ' passed ByVal.
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i = 0 To UBound(SortKeyArray)
            ' Exchange sort, O(n²): every later element out of order relative to position i is
            ' swapped in, so equal keys can change relative order.
            For j = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If SortKeyArray(i) > SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If SortKeyArray(i) < SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next j
        Next
    End Sub
    ''' <summary>
    ''' Effettua il riordino delle coordinate specificate, partendo dall'ID specificato. Il riordino avviene in modo ASC o DESC，
    ''' questo dipende dal valore specificato in 'ASC'
    ''' </summary>
    ''' <param name="myArray"></param>
    ''' <param name="SortKeyArray">Colonna di riferimento da ordinare.</param>
    ''' <param name="ASC">Dipende dall'ordine, in modo ASC oppure DESC</param>
    ''' <remarks></remarks>
    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As String, Optional ByVal ASC As Boolean = True)
        Dim i, j As Integer
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i = 0 To UBound(SortKeyArray)
            For j = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If IsLarger(SortKeyArray(i), SortKeyArray(j)) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If Not IsLarger(SortKeyArray(i), SortKeyArray(j)) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next j
        Next
    End Sub
    ''' <summary>
    ''' Effettua il riordino delle coordinate specificate, partendo dall'ID specificato. Il riordino avviene in modo ASC o DESC，
    ''' questo dipende dal valore specificato in 'ASC'
    ''' </summary>
    ''' <param name="myArray"></param>
    ''' <param name="SortKeyArray">Colonna di riferimento da ordinare.</param>
    ''' <param name="ASC">Dipende dall'ordine, in modo ASC oppure DESC</param>
    ''' <remarks></remarks>
    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As Date, Optional ByVal ASC As Boolean = True)
        Dim i, j As Integer
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i = 0 To UBound(SortKeyArray)
            For j = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If SortKeyArray(i) > SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If SortKeyArray(i) < SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next j
        Next
    End Sub

    ''' <summary>
    ''' Restituisce una stringa formattata contenente il corrispettivo della grandezza in formato User readable. Cioè da B a GB.
    ''' </summary>
    ''' <param name="ByteSize">Grandezza espressa in Bytes</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BytesToKbMbGb(ByVal ByteSize As Long) As String
        ' CULng throws OverflowException for a negative size.
        Return BytesToKbMbGb(CULng(ByteSize))
    End Function

    ''' <summary>
    ''' Restituisce una stringa formattata contenente il corrispettivo della grandezza in formato User readable. Cioè da B a GB.
    ''' </summary>
    ''' <param name="ByteSize">Grandezza espressa in Bytes</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BytesToKbMbGb(ByVal ByteSize As ULong) As String
        Dim TempD As Double
        Dim i As Integer
        Dim SizeDes() As String = New String() {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        i = 0
        TempD = ByteSize
        ' Binary units: 1536 gives "1.5KB" and 2048 gives "2KB". ULong.MaxValue is below 1024⁷, so
        ' the index never passes "EB".
        While TempD >= 1024
            TempD /= 1024
            i += 1
        End While

        If System.Math.Truncate(TempD) = TempD Then
            Return String.Format("{0:0}", TempD) & SizeDes(i)
        Else
            ' One decimal rounds, so 1048575 bytes shows "1024.0KB". The decimal mark follows the
            ' current culture.
            Return String.Format("{0:0.0}", TempD) & SizeDes(i)
        End If
    End Function

    ''' <summary>
    ''' Restituisce una stringa formattata contenente il corrispettivo della grandezza in formato User readable. Cioè da Hz a GHz.
    ''' </summary>
    ''' <param name="Hertz">Grandzzza espressa in Hertz</param>
    ''' <param name="AllowRound">Se -Falso- restituisce valori decimali anche se è incluso un valore intero superiore alla Grand. 1Khz.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal AllowRound As Boolean) As String
        Return HzToKhzMhz(Hertz, 0, AllowRound)
    End Function

    ''' <summary>
    ''' Restituisce una stringa formattata contenente il corrispettivo della grandezza in formato User readable. Cioè da Hz a GHz.
    ''' </summary>
    ''' <param name="Hertz">Grandzzza espressa in Hertz</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HzToKhzMhz(ByVal Hertz As Single) As String
        Return HzToKhzMhz(Hertz, 1, True)
    End Function

    ''' <summary>
    ''' Restituisce una stringa formattata contenente il corrispettivo della grandezza in formato User readable. Cioè da Hz a GHz.
    ''' </summary>
    ''' <param name="Hertz">Grandzzza espressa in Hertz</param>
    ''' <param name="Digits">Se maggiore di zero, restituisce valori decimali, anche quando è incluso un valore 'intero' maggiore alla grandezza di 1Khz</param>
    ''' <param name="AllowRound">Se -Falso- restituisce valori decimali anche se è incluso un valore intero superiore alla Grand. 1Khz.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal Digits As Integer, ByVal AllowRound As Boolean) As String
        Dim TempD As Single
        Dim i As Integer
        Dim SizeDes() As String = New String() {"Hz", "KHz", "MHz", "GHz", "THz", "PHz", "EHz"}
        Dim HR As String = ""
        i = 0
        TempD = Hertz
        Const vMax As Integer = 1000
        While TempD >= vMax
            ' With AllowRound False, scaling stops before a unit that would have a fractional
            ' part, so 1500 stays "1500Hz".
            If Not AllowRound AndAlso modMath.GetDecimals(TempD / vMax) > 0 Then Exit While
            ' The remainder is kept and rounded to Digits below: with AllowRound True and one
            ' digit, 1500 shows "1.5KHz".
            TempD = TempD / vMax
            i += 1
        End While
        Try
            ' Fractional values below 1 KHz without rounding use ToString to keep full Single
            ' precision.
            If i = 0 And GetDecimals(TempD) > 0 And Not AllowRound Then
                HR = TempD.ToString & SizeDes(i)
            Else
                HR = String.Format("{0:0." & TB.String.modString.StringDub(Digits, "0") & "}" & SizeDes(i), TempD)
            End If
        Catch ex As Exception
            ' Any formatting failure falls back to the raw value with "Hz".
            HR = Hertz & "Hz"
        End Try
        Return HR
    End Function


    ''' <summary>
    ''' Restituisce esclusivamente i decimali di un numero
    ''' </summary>
    ''' <param name="V"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDecimals(ByVal V As Single) As Single
        Dim NonDec As Integer
        If Single.IsInfinity(V) Then V = 0
        If Single.IsNaN(V) Then V = 0
        ' CInt throws OverflowException outside the Integer range. The fraction keeps the sign of
        ' V, so −2.5 gives −0.5. NaN and Infinity give 0.
        NonDec = CInt(System.Math.Truncate(V))
        Return V - NonDec
    End Function
    ''' <summary>
    ''' Restituisce esclusivamente i decimali di un numero
    ''' </summary>
    ''' <param name="V"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDecimals(ByVal V As Double) As Double
        Dim NonDec As Integer
        If Double.IsInfinity(V) Then V = 0
        If Double.IsNaN(V) Then V = 0
        NonDec = CInt(System.Math.Truncate(V))
        Return V - NonDec
    End Function

    ''' <summary>
    ''' Trasforma una stringa in una grandezza frequenziale espressa in hertz.
    ''' </summary>
    ''' <param name="ValueString">Stringa alla quale convertire in valore Hz.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function kHzMhzToHz(ByVal ValueString As String) As Single
        Dim i As Short
        Dim iValue As Single = 0
        Dim MultiplierChar As String = ""

        ' The last digit found marks where the unit starts: "2.4GHz" gives value "2.4" and unit
        ' "ghz". Text with no digit returns 0. The Short counter limits the length to 32767.
        For i = CShort(ValueString.Length) To 1 Step -1
            If IsNumeric(Mid(ValueString, i, 1)) Then
                MultiplierChar = Mid(ValueString, i + 1)
                iValue = CSng(myVal(Left(ValueString, i)))
                Exit For
            End If
        Next i
        Select Case MultiplierChar.Trim.ToLower
            Case "" : iValue = iValue
            Case "hz" : iValue = iValue
            Case "khz" : iValue *= 1000
            Case "mhz" : iValue *= 1000000
            ' Single keeps about 7 significant digits, so 2.4e9 is not exact.
            Case "ghz" : iValue *= 1000000000
            ' An unknown unit leaves the number unscaled.
            Case Else

        End Select
        Return iValue
    End Function


    ''' <summary>
    ''' Esegue il TRIM di un valore fra un valore MIN e un valore MAX specificato
    ''' </summary>
    ''' <param name="Val">Valore da trimmare-</param>
    ''' <param name="Min">Minimo valore ammissibile. Se il parametro 'Val' risulterà minore, restituirà il valore di 'Min'</param>
    ''' <param name="Max">Massimo valore ammissibile. Se il parametro 'Val' risulterà maggiore, restituirà il valore di 'Max'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function myTrim(ByVal Val As Integer, ByVal Min As Byte, ByVal Max As Byte) As Byte
        ' Max is applied after Min, so when Min > Max the result is Min. For example 300 with
        ' 0..255 gives 255.
        Return CByte(System.Math.Max(System.Math.Min(Val, Max), Min))
    End Function
    ''' <summary>
    ''' Esegue il TRIM di un valore fra un valore MIN e un valore MAX specificato
    ''' </summary>
    ''' <param name="Val">Valore da trimmare-</param>
    ''' <param name="Min">Minimo valore ammissibile. Se il parametro 'Val' risulterà minore, restituirà il valore di 'Min'</param>
    ''' <param name="Max">Massimo valore ammissibile. Se il parametro 'Val' risulterà maggiore, restituirà il valore di 'Max'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function myTrim(ByVal Val As Integer, ByVal Min As Integer, ByVal Max As Integer) As Integer
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
    ''' <summary>
    ''' Esegue il TRIM di un valore fra un valore MIN e un valore MAX specificato
    ''' </summary>
    ''' <param name="Val">Valore da trimmare-</param>
    ''' <param name="Min">Minimo valore ammissibile. Se il parametro 'Val' risulterà minore, restituirà il valore di 'Min'</param>
    ''' <param name="Max">Massimo valore ammissibile. Se il parametro 'Val' risulterà maggiore, restituirà il valore di 'Max'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function myTrim(ByVal Val As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' NaN and both infinities become Min, including +Infinity.
        If Single.IsNaN(Val) Then Val = Min
        If Single.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
    ''' <summary>
    ''' Esegue il TRIM di un valore fra un valore MIN e un valore MAX specificato
    ''' </summary>
    ''' <param name="Val">Valore da trimmare-</param>
    ''' <param name="Min">Minimo valore ammissibile. Se il parametro 'Val' risulterà minore, restituirà il valore di 'Min'</param>
    ''' <param name="Max">Massimo valore ammissibile. Se il parametro 'Val' risulterà maggiore, restituirà il valore di 'Max'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function myTrim(ByVal Val As Double, ByVal Min As Double, ByVal Max As Double) As Double
        If Double.IsNaN(Val) Then Val = Min
        If Double.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
    ''' <summary>
    ''' Esegue il TRIM di un valore fra un valore MIN e un valore MAX specificato
    ''' </summary>
    ''' <param name="Val">Valore da trimmare-</param>
    ''' <param name="Min">Minimo valore ammissibile. Se il parametro 'Val' risulterà minore, restituirà il valore di 'Min'</param>
    ''' <param name="Max">Massimo valore ammissibile. Se il parametro 'Val' risulterà maggiore, restituirà il valore di 'Max'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function myTrim(ByVal Val As Long, ByVal Min As Long, ByVal Max As Long) As Long
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function


End Module
End Namespace
