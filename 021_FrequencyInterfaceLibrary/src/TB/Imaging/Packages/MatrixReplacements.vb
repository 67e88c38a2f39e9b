' Pixel filters that change a System.Drawing Bitmap in place and return a Boolean. Invert,
' GrayScale, Brightness and Contrast share one pattern. Each locks the whole bitmap as a 24-bit
' read-write buffer and visits every pixel by row and column. It reads the three channel bytes
' through Marshal, writes the new values to the same addresses, and then unlocks the bitmap so the
' buffer is committed to it. Brightness, Contrast and Gamma check their arguments first and return
' False without locking when one is out of range.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace TB.Imaging.Packages
Public Module MatrixReplacements

    ''' <summary>
    ''' Every method is Shared and works only on the bitmap passed in, so filters can be chained on
    ''' one bitmap in any order.
    ''' </summary>
    Public Class BitmapFilter

        '++
        ' Invert Image
        '--
        Public Shared Function Invert(ByVal bm As Bitmap) As Boolean
            ' GDI+ still lies to us - the return format is BGR, NOT RGB.
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim x, y As Integer
            Dim R As Integer
            Dim G As Integer
            Dim B As Integer
            Dim i As Integer

            Dim nOffset As Integer = 3

            Dim stride As Integer = bmData.Stride

            Dim Scan0 As IntPtr = bmData.Scan0

            Dim nPadding As Integer = stride - bm.Width * 3
            Dim nWidth As Integer = bm.Width * 3

            ' x walks rows and y walks columns. Row starts are Stride bytes apart, and Stride can
            ' exceed Width*3 because of row padding. Example: width 10 gives 30 pixel bytes but a
            ' stride of 32, so row 2, column 5 starts at 2*32+5*3 = 79, with red at byte 81.
            For x = 0 To bm.Height - 1
                For y = 0 To bm.Width - 1
                    i = (x * bmData.Stride) + (y * nOffset)

                    R = Marshal.ReadByte(bmData.Scan0, i + 2)
                    G = Marshal.ReadByte(bmData.Scan0, i + 1)
                    B = Marshal.ReadByte(bmData.Scan0, i + 0)

                    ' Each channel becomes its complement, for example 200 becomes 55, so the
                    ' results stay within 0..255.
                    Marshal.WriteByte(bmData.Scan0, i + 2, CByte(255 - R))
                    Marshal.WriteByte(bmData.Scan0, i + 1, CByte(255 - G))
                    Marshal.WriteByte(bmData.Scan0, i + 0, CByte(255 - B))
                Next y
            Next x

            ' UnlockBits writes the edited buffer back into the bitmap, and until it runs the
            ' bitmap stays locked.
            bm.UnlockBits(bmData)

            Return True
        End Function

        '++
        ' Convert image to a grayscale image
        '--
        Public Shared Function GrayScale(ByVal bm As Bitmap) As Boolean
            ' GDI+ still lies to us - the return format is BGR, NOT RGB.
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim stride As Integer = bmData.Stride

            Dim Scan0 As IntPtr = bmData.Scan0

            Dim x, y As Integer
            Dim R As Integer
            Dim G As Integer
            Dim B As Integer
            Dim nPixeloffset As Integer

            Dim nOffset As Integer = 3

            Dim I As Integer
            Dim nPadding As Integer = stride - bm.Width * 3

            For x = 0 To bm.Height - 1
                For y = 0 To bm.Width - 1
                    nPixeloffset = (x * bmData.Stride) + (y * nOffset)

                    ' GDI+ data is reversed
                    R = Marshal.ReadByte(bmData.Scan0, nPixeloffset + 2)
                    G = Marshal.ReadByte(bmData.Scan0, nPixeloffset + 1)
                    B = Marshal.ReadByte(bmData.Scan0, nPixeloffset + 0)

                    ' The weights sum to 1, so the result stays within 0..255, and Fix truncates.
                    ' For example, R 200, G 100, B 50 gives 59.8+58.7+5.7 = 124.2, which becomes
                    ' 124.
                    I = CByte(Fix(0.299 * R + 0.587 * G + 0.114 * B))

                    ' Writing the same value into all three channels makes the pixel a neutral
                    ' gray.
                    Marshal.WriteByte(bmData.Scan0, nPixeloffset + 2, CByte(I))
                    Marshal.WriteByte(bmData.Scan0, nPixeloffset + 1, CByte(I))
                    Marshal.WriteByte(bmData.Scan0, nPixeloffset + 0, CByte(I))
                Next y
            Next x

            bm.UnlockBits(bmData)

            Return True
        End Function

        '++
        'Modify the Brightness of an Image
        '--
        Public Shared Function Brightness(ByVal bm As Bitmap, ByVal nBrightness As Integer) As Boolean
            ' The check runs before LockBits, so an out-of-range value returns False and leaves
            ' the bitmap untouched.
            If nBrightness < -255 OrElse nBrightness > 255 Then Return False

            Dim R As Integer
            Dim G As Integer
            Dim B As Integer
            Dim nPixelOffset As Integer

            Dim nBytes As Integer = 3

            ' GDI+ still lies to us - the return format is BGR, NOT RGB.
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

            Dim stride As Integer = bmData.Stride

            Dim Scan0 As IntPtr = bmData.Scan0

            Dim nVal As Integer = 0

            Dim nOffset As Integer = stride - bm.Width * 3
            Dim nWidth As Integer = bm.Width * 3
            Dim x, y As Integer

            For x = 0 To bm.Height - 1
                For y = 0 To bm.Width - 1
                    nPixelOffset = (x * bmData.Stride) + (y * nBytes)

                    R = Marshal.ReadByte(bmData.Scan0, nPixelOffset + 2)
                    G = Marshal.ReadByte(bmData.Scan0, nPixelOffset + 1)
                    B = Marshal.ReadByte(bmData.Scan0, nPixelOffset + 0)

                    ' Each channel is clamped to 0..255 before CByte, which would otherwise throw
                    ' OverflowException. For example, +50 on 230 gives 280, stored as 255, and -50
                    ' on 30 gives 0.
                    R += nBrightness
                    R = Math.Max(0, Math.Min(255, R))

                    G += nBrightness
                    G = Math.Max(0, Math.Min(255, G))

                    B += nBrightness
                    B = Math.Max(0, Math.Min(255, B))

                    Marshal.WriteByte(bmData.Scan0, nPixelOffset + 2, CByte(R))
                    Marshal.WriteByte(bmData.Scan0, nPixelOffset + 1, CByte(G))
                    Marshal.WriteByte(bmData.Scan0, nPixelOffset + 0, CByte(B))
                Next y
            Next x

            bm.UnlockBits(bmData)

            Return True
        End Function

        '++
        ' Modify the Contrast of an Image
        '--
        Public Shared Function Contrast(ByVal bm As Bitmap, ByVal nContrast As SByte) As Boolean
            ' An SByte can carry -128..127, but only -100..100 is accepted, and the check runs
            ' before any locking.
            If nContrast < -100 Then Return False
            If nContrast > 100 Then Return False

            Dim R As Integer
            Dim G As Integer
            Dim B As Integer
            Dim nPixelOffset As Integer

            Dim nBytes As Integer = 3

            Dim nPixel As Double = 0

            ' The factor is ((100 + nContrast) / 100) squared: 0 gives 1, so nothing changes, 50
            ' gives 2.25, and -100 gives 0.
            Dim nContrastCalc As Double = (100.0R + nContrast) / 100.0R
            nContrastCalc *= nContrastCalc

            ' GDI+ still lies to us - the return format is BGR, NOT RGB.
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

            Dim stride As Integer = bmData.Stride

            Dim scan0 As IntPtr = bmData.Scan0

            Dim nOffset As Integer = stride - bm.Width * 3

            Dim x, y As Integer

            For x = 0 To bm.Height - 1
                For y = 0 To bm.Width - 1
                    nPixelOffset = (x * bmData.Stride) + (y * nBytes)

                    R = Marshal.ReadByte(bmData.Scan0, nPixelOffset + 2)
                    G = Marshal.ReadByte(bmData.Scan0, nPixelOffset + 1)
                    B = Marshal.ReadByte(bmData.Scan0, nPixelOffset + 0)

                    ' Each channel is scaled to 0..1, centred on 0.5, stretched by the factor and
                    ' mapped back to 0..255. With factor 2.25, red 100 gives (0.392 - 0.5) * 2.25
                    ' + 0.5 = 0.257, and 0.257 * 255 = 65.6, which CByte rounds to 66. Red 200
                    ' gives 290.6, which is clamped to 255.
                    nPixel = R / 255.0
                    nPixel -= 0.5
                    nPixel *= nContrastCalc
                    nPixel += 0.5
                    nPixel *= 255
                    ' The clamp keeps CByte from throwing. CByte here rounds rather than
                    ' truncating, so with factor 0 every channel becomes 127.5 and is stored as
                    ' 128.
                    If nPixel < 0 Then nPixel = 0
                    If nPixel > 255 Then nPixel = 255
                    Marshal.WriteByte(bmData.Scan0, nPixelOffset + 2, CByte(nPixel))

                    nPixel = G / 255.0
                    nPixel -= 0.5
                    nPixel *= nContrastCalc
                    nPixel += 0.5
                    nPixel *= 255
                    If nPixel < 0 Then nPixel = 0
                    If nPixel > 255 Then nPixel = 255
                    Marshal.WriteByte(bmData.Scan0, nPixelOffset + 1, CByte(nPixel))

                    nPixel = B / 255.0
                    nPixel -= 0.5
                    nPixel *= nContrastCalc
                    nPixel += 0.5
                    nPixel *= 255
                    If nPixel < 0 Then nPixel = 0
                    If nPixel > 255 Then nPixel = 255
                    Marshal.WriteByte(bmData.Scan0, nPixelOffset + 0, CByte(nPixel))
                Next y
            Next x

            bm.UnlockBits(bmData)

            Return True
        End Function

        '++
        ' Perform Gamma Correction on an Image
        '--
        Public Shared Function Gamma(ByVal bm As Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean
            ' Each channel's gamma must lie within 0.2..5 inclusive.
            If red < 0.2 OrElse red > 5 Then Return False
            If green < 0.2 OrElse green > 5 Then Return False
            If blue < 0.2 OrElse blue > 5 Then Return False

            Dim redGamma(255), greenGamma(255), blueGamma(255) As Byte

            Dim i As Integer
            For i = 0 To 255
                ' Entry i is 255 * (i/255)^(1/gamma), rounded by adding 0.5 before Fix. With gamma
                ' 2, i = 64 gives 127.75 + 0.5 = 128.25, so 128. Entry 0 stays 0 and entry 255
                ' stays 255.
                redGamma(i) = CByte(Math.Min(255, CInt(Fix(255.0 * (i / 255.0) ^ (1.0 / red) + 0.5))))
                greenGamma(i) = CByte(Math.Min(255, CInt(Fix(255.0 * (i / 255.0) ^ (1.0 / green) + 0.5))))
                blueGamma(i) = CByte(Math.Min(255, CInt(Fix(255.0 * (i / 255.0) ^ (1.0 / blue) + 0.5))))
            Next

            ' GDI+ still lies to us - the return format is BGR, NOT RGB.
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

            bm.UnlockBits(bmData)

            Return False

        End Function

        ''' <summary>
        ''' Sets target through the ByRef argument and returns the same value, so an assignment can
        ''' be used inside an expression.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function
    End Class
End Module
End Namespace
