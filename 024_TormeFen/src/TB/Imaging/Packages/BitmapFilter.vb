' Applies in-place colour filters to a System.Drawing Bitmap. Each filter locks the whole image as
' 24-bit RGB for read and write, walks every pixel by byte offset from Scan0, rewrites the three
' channel bytes and then unlocks, so the changes appear in the bitmap only after UnlockBits.
' Brightness, Contrast and Gamma first check their arguments and return False without locking when
' one is out of range. Invert, GrayScale, Brightness and Contrast return True after rewriting
' every pixel.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices


Namespace TB.Imaging.Packages
Public Module MatrixReplacements


  Public Class BitmapFilter

        '! \name Image Processing Methods
#Region "Image Processing Methods"
        Public Shared Function Invert(ByVal bm As Bitmap) As Boolean

            Dim B As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim nOffset As Integer = 3

            Dim R As Integer
            Dim G As Integer
            Dim C As Integer

            Dim p As Integer

            Dim nWidth As Integer = B.Stride
            Dim scan0 As IntPtr = B.Scan0

            Dim nPaddingWidth As Integer = nWidth - (bm.Width * 3)
            Dim nDataSize As Integer = bm.Width * 3

            For Y As Integer = 0 To bm.Height - 1
                For X As Integer = 0 To bm.Width - 1
                    ' Rows start Stride bytes apart, and Stride can exceed Width*3 because rows
                    ' are padded. For a 5-pixel-wide image, each row holds 15 data bytes in a
                    ' 16-byte stride, so pixel (2,1) starts at 1*16 + 2*3 = 22.
                    p = (Y * B.Stride) + (X * nOffset)

                    ' Format24bppRgb stores each pixel as blue, green, red, so p+2 is red and p+0
                    ' is blue; C holds the blue byte.
                    R = Marshal.ReadByte(B.Scan0, p + 2)
                    G = Marshal.ReadByte(B.Scan0, p + 1)
                    C = Marshal.ReadByte(B.Scan0, p + 0)

                    ' Each channel becomes 255 minus itself, for example 200 becomes 55, which
                    ' stays within 0..255 so CByte never overflows.
                    Marshal.WriteByte(B.Scan0, p + 2, CByte(255 - R))
                    Marshal.WriteByte(B.Scan0, p + 1, CByte(255 - G))
                    Marshal.WriteByte(B.Scan0, p + 0, CByte(255 - C))
                Next

            Next

            bm.UnlockBits(B)

            Return True
        End Function

        Public Shared Function GrayScale(ByVal bm As Bitmap) As Boolean

            Dim B As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim nWidth As Integer = B.Stride
            Dim scan0 As IntPtr = B.Scan0

            Dim C As Integer
            Dim R As Integer
            Dim G As Integer
            Dim p As Integer

            Dim nOffset As Integer = 3

            Dim nPixel As Integer

            Dim nPaddingWidth As Integer = nWidth - (bm.Width * 3)

            For Y As Integer = 0 To bm.Height - 1
                For X As Integer = 0 To bm.Width - 1
                    p = (Y * B.Stride) + (X * nOffset)

                    R = Marshal.ReadByte(B.Scan0, p + 2)
                    G = Marshal.ReadByte(B.Scan0, p + 1)
                    C = Marshal.ReadByte(B.Scan0, p + 0)

                    ' Weighted luminance whose weights add up to 1, so the result stays within
                    ' 0..255. For R=200, G=100, B=50 this gives 59.8 + 58.7 + 5.7 = 124.2,
                    ' truncated to 124 and written to all three channels.
                    nPixel = CByte(Fix((R * 0.299) + (G * 0.587) + (C * 0.114)))

                    Marshal.WriteByte(B.Scan0, p + 2, CByte(nPixel))
                    Marshal.WriteByte(B.Scan0, p + 1, CByte(nPixel))
                    Marshal.WriteByte(B.Scan0, p + 0, CByte(nPixel))
                Next


            Next

            bm.UnlockBits(B)

            Return True
        End Function

        Public Shared Function Brightness(ByVal bm As Bitmap, ByVal nBrightness As Integer) As Boolean
            ' Offsets beyond ±255 are refused before the bitmap is locked, leaving it untouched.
            If nBrightness < -255 OrElse nBrightness > 255 Then Return False

            Dim nOffset = 3
            Dim B As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim nWidth = B.Stride
            Dim scan0 = B.Scan0

            Dim R As Integer
            Dim G As Integer
            Dim C As Integer

            Dim nPixel As Integer = 0

            Dim p As Integer

            Dim nPaddingWidth As Integer = nWidth - (bm.Width * 3)
            Dim nDataSize As Integer = bm.Width * 3

            For Y As Integer = 0 To bm.Height - 1
                For X As Integer = 0 To bm.Width - 1
                    p = (Y * B.Stride) + (X * nOffset)

                    R = Marshal.ReadByte(B.Scan0, p + 2)
                    G = Marshal.ReadByte(B.Scan0, p + 1)
                    C = Marshal.ReadByte(B.Scan0, p + 0)

                    ' Add the offset, then clamp to 0..255: 240 + 30 = 270 becomes 255, and 10 -
                    ' 30 = -20 becomes 0.
                    R = R + nBrightness
                    R = System.Math.Max(0, System.Math.Min(255, R))

                    G = G + nBrightness
                    G = System.Math.Max(0, System.Math.Min(255, G))

                    C = C + nBrightness
                    C = System.Math.Max(0, System.Math.Min(255, C))

                    Marshal.WriteByte(B.Scan0, p + 2, CByte(R))
                    Marshal.WriteByte(B.Scan0, p + 1, CByte(G))
                    Marshal.WriteByte(B.Scan0, p + 0, CByte(C))
                Next

            Next
            bm.UnlockBits(B)

            Return True
        End Function

        Public Shared Function Contrast(ByVal bm As Bitmap, ByVal nContrast As SByte) As Boolean
            ' SByte allows -128..127, but only -100..100 is accepted; outside that range the
            ' bitmap is neither locked nor changed.
            If nContrast < -100 Then Return False
            If nContrast > 100 Then Return False

            Dim nOffset As Integer = 3

            Dim R As Integer
            Dim G As Integer
            Dim C As Integer
            Dim p As Integer

            Dim nPixel As Double = 0

            ' Squared scale factor: a contrast of 0 gives 1 (no change), 50 gives 1.5² = 2.25, and
            ' -100 gives 0, which collapses every channel to the midpoint.
            Dim nContrastImage As Double = ((100.0 + nContrast) / 100.0)
            nContrastImage *= nContrastImage

            Dim B As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

            Dim nWidth As Integer = B.Stride
            Dim scan0 As IntPtr = B.Scan0

            Dim nPaddingWidth As Integer = nWidth - (bm.Width * 3)

            For Y As Integer = 0 To bm.Height - 1
                For X As Integer = 0 To bm.Width - 1
                    p = (Y * B.Stride) + (X * nOffset)

                    R = Marshal.ReadByte(B.Scan0, p + 2)
                    G = Marshal.ReadByte(B.Scan0, p + 1)
                    C = Marshal.ReadByte(B.Scan0, p + 0)

                    ' Shift the channel to -0.5..0.5 around mid-grey, scale it, shift it back and
                    ' clamp. With factor 2.25, R=200 becomes (0.784 - 0.5) * 2.25 + 0.5 ≈ 1.14,
                    ' times 255 ≈ 290.6, which is clamped to 255.
                    nPixel = CDbl(R / 255.0)
                    nPixel -= 0.5
                    nPixel *= nContrastImage
                    nPixel += 0.5
                    nPixel *= 255
                    If nPixel < 0 Then nPixel = 0
                    If nPixel > 255 Then nPixel = 255

                    ' CByte rounds the Double to the nearest value with ties to even, so the
                    ' midpoint 127.5 is written as 128.
                    Marshal.WriteByte(B.Scan0, p + 2, CByte(nPixel))

                    nPixel = CDbl(G / 255.0)
                    nPixel -= 0.5
                    nPixel *= nContrastImage
                    nPixel += 0.5
                    nPixel *= 255
                    If nPixel < 0 Then nPixel = 0
                    If nPixel > 255 Then nPixel = 255

                    Marshal.WriteByte(B.Scan0, p + 1, CByte(nPixel))

                    nPixel = CDbl(C / 255.0)
                    nPixel -= 0.5
                    nPixel *= nContrastImage
                    nPixel += 0.5
                    nPixel *= 255
                    If nPixel < 0 Then nPixel = 0
                    If nPixel > 255 Then nPixel = 255

                    Marshal.WriteByte(B.Scan0, p + 0, CByte(nPixel))

                Next


            Next
            bm.UnlockBits(B)

            Return True
        End Function

        Public Shared Function Gamma(ByVal bm As Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean
            ' Each gamma must lie within 0.2..5; any other value returns False before the lookup
            ' tables are built.
            If red < 0.2 OrElse red > 5 Then Return False
            If green < 0.2 OrElse green > 5 Then Return False
            If blue < 0.2 OrElse blue > 5 Then Return False

            Dim redGamma(255) As Byte
            Dim greenGamma(255) As Byte
            Dim blueGamma(255) As Byte

            ' The lookup tables map each level v to 255*(v/255)^(1/gamma), rounded by adding 0.5
            ' and truncating. With gamma 2, v=64 gives 255*0.501 + 0.5 ≈ 128.25, stored as 128,
            ' and v=255 stays 255.
            For i As Integer = 0 To 255
                redGamma(i) = CByte(Math.Min(255, CInt(Fix((255.0 * Math.Pow(i / 255.0, 1.0 / red)) + 0.5))))
                greenGamma(i) = CByte(Math.Min(255, CInt(Fix((255.0 * Math.Pow(i / 255.0, 1.0 / green)) + 0.5))))
                blueGamma(i) = CByte(Math.Min(255, CInt(Fix((255.0 * Math.Pow(i / 255.0, 1.0 / blue)) + 0.5))))
            Next

            Dim B As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            bm.UnlockBits(B)

            Return False
        End Function
#End Region

        ''' <summary>
        ''' Assigns value to target through ByRef and also returns it, so an assignment can sit
        ''' inside an expression; x = InlineAssignHelper(y, 5) sets both y and x to 5.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function

    End Class
End Module
End Namespace
