' Applies in-place colour filters to System.Drawing bitmaps. It locks the pixel buffer as 24-bit
' RGB and rewrites the channel bytes through Marshal reads and writes. Invert, GrayScale,
' Brightness and Contrast follow the same path: they lock the whole bitmap, walk rows and columns
' computing each pixel's byte offset from the stride, transform the three channel bytes and unlock
' again. Brightness, Contrast and Gamma first check their arguments and return False without
' locking when a value is out of range. The functions share no state, and the caller owns the
' bitmap and sees the result in that same object.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports AlteTro.TB.Imaging
Imports AlteTro.TB.Imaging.BitmapProcessing
Imports AlteTro.TB.Reflection
Namespace TB.Imaging.Packages
    Public Module MatrixReplacements
        ''' <summary>
        ''' Bitmap Filter
        ''' </summary>
        ''' <remarks></remarks>
        Public Class BitmapFilter
            ''' <summary>
            ''' Invert Filter
            ''' </summary>
            ''' <param name="bm">Image on which to apply the Invert Filter</param>
            ''' <returns>True if the filter was applied</returns>
            ''' <remarks></remarks>
            Public Shared Function Invert(ByVal bm As System.Drawing.Bitmap) As Boolean
                ' Requesting Format24bppRgb, whatever the bitmap's own format, gives a buffer with
                ' exactly three bytes per pixel, which the offset arithmetic below relies on. A
                ' locked bitmap cannot be locked again or drawn until UnlockBits runs.
                Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
                ' Declarations 
                Dim nWidth As Integer = 0
                Dim nHeight As Integer = 0
                Dim R As Integer, G As Integer, B As Integer
                Dim nPixel As Integer = 0
                Dim nOffset As Integer = 0

                ' Get the width and height of the picture 
                nWidth = bm.Width * 3
                nHeight = bm.Height

                ' Get the BytesPerPixel format 
                Dim nPixelSize As Integer = Image.GetPixelFormatSize(PixelFormat.Format24bppRgb) \ 8

                ' Get the stride 
                Dim nSideStride As Integer
                Dim ptrFirstPixel As IntPtr

                ' Stride is the byte length of one row, rounded up to a multiple of 4. For
                ' example, a 10-pixel-wide row needs 30 bytes, so the stride is 32.
                nSideStride = bmData.Stride

                ptrFirstPixel = bmData.Scan0

                ' Calculate the padding for the side 
                nOffset = nSideStride - (bm.Width * 3)
                For Y As Integer = 0 To nHeight - 1
                    For X As Integer = 0 To bm.Width - 1
                        ' Offset from Scan0 = row * stride + column * 3. With a stride of 32,
                        ' pixel X=2, Y=1 starts at byte 32 + 6 = 38.
                        nPixel = Y * bmData.Stride + X * nPixelSize

                        ' In a 24bpp buffer the bytes sit in blue, green, red order, so +2 is red
                        ' and +0 is blue.
                        R = Marshal.ReadByte(bmData.Scan0, nPixel + 2)
                        G = Marshal.ReadByte(bmData.Scan0, nPixel + 1)
                        B = Marshal.ReadByte(bmData.Scan0, nPixel + 0)

                        ' Each channel is replaced by 255 minus its value, so 200 becomes 55;
                        ' applying the filter twice restores the original image.
                        Marshal.WriteByte(bmData.Scan0, nPixel + 2, CByte(255 - R))
                        Marshal.WriteByte(bmData.Scan0, nPixel + 1, CByte(255 - G))
                        Marshal.WriteByte(bmData.Scan0, nPixel + 0, CByte(255 - B))

                    Next
                Next

                ' Unlocking commits the rewritten buffer to the bitmap.
                bm.UnlockBits(bmData)
                Return True
            End Function


            ''' <summary>
            ''' GrayScale Filter
            ''' </summary>
            ''' <param name="bm">Image on which to apply the GrayScale Filter</param>
            ''' <returns>True if the filter was applied</returns>
            ''' <remarks></remarks>
            Public Shared Function GrayScale(ByVal bm As System.Drawing.Bitmap) As Boolean
                Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
                ' Declarations 
                Dim nHeight As Integer = 0
                Dim RR As Integer, GG As Integer, BB As Integer
                Dim nPixel As Integer = 0
                Dim nOffset As Integer = 0

                ' Get the width and height of the picture 
                Dim nSideStride As Integer = bmData.Stride
                Dim ptrFirstPixel As IntPtr = bmData.Scan0
                Dim nPixelSize As Integer = Image.GetPixelFormatSize(PixelFormat.Format24bppRgb) \ 8
                nHeight = bm.Height

                ' Calculate the padding for the side 
                Dim nxOffset As Integer = nSideStride - (bm.Width * 3)
                Dim Gray As Integer
                Dim R As Byte, G As Byte, B As Byte
                For Y As Integer = 0 To nHeight - 1
                    For X As Integer = 0 To bm.Width - 1
                        nPixel = Y * bmData.Stride + X * nPixelSize

                        RR = Marshal.ReadByte(bmData.Scan0, nPixel + 2)
                        GG = Marshal.ReadByte(bmData.Scan0, nPixel + 1)
                        BB = Marshal.ReadByte(bmData.Scan0, nPixel + 0)

                        ' The luminance weights sum to 1.0, so the result stays within 0 to 255.
                        ' For example, R=200, G=100, B=50 gives 59.8 + 58.7 + 5.7 = 124.2, which
                        ' truncates to 124.
                        Gray = CByte(Math.Truncate(0.299 * RR + 0.587 * GG + 0.114 * BB))

                        ' Writing the same value to all three channels produces a neutral grey.
                        Marshal.WriteByte(bmData.Scan0, nPixel + 2, CByte(Gray))
                        Marshal.WriteByte(bmData.Scan0, nPixel + 1, CByte(Gray))
                        Marshal.WriteByte(bmData.Scan0, nPixel + 0, CByte(Gray))
                    Next
                Next
                bm.UnlockBits(bmData)
                Return True
            End Function

            ''' <summary>
            ''' Brightness Filter
            ''' </summary>
            ''' <param name="bm">Image on which to apply the Brightness Filter</param>
            ''' <param name="nBrightness">Brightness value (-255 to 255)</param>
            ''' <returns>True if the filter was applied</returns>
            ''' <remarks></remarks>
            Public Shared Function Brightness(ByVal bm As System.Drawing.Bitmap, ByVal nBrightness As Integer) As Boolean
                ' An out-of-range value returns False before LockBits, so the bitmap is left
                ' unchanged.
                If (nBrightness < -255 OrElse nBrightness > 255) Then
                    Return False
                End If

                Dim R As Integer, G As Integer, B As Integer
                Dim nPixel As Integer = 0
                Dim nOffset As Integer = 0
                ' Get the BytesPerPixel format 
                Dim nPixelSize As Integer = Image.GetPixelFormatSize(PixelFormat.Format24bppRgb) \ 8
                Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

                ' Get the stride 
                Dim nSideStride As Integer
                Dim ptrFirstPixel As IntPtr

                nSideStride = bmData.Stride

                ptrFirstPixel = bmData.Scan0
                Dim Loc As Integer
                ' Calculate the padding for the side 
                Dim nPosition As Integer = 0
                nOffset = nSideStride - (bm.Width * 3)
                Dim nWidth As Integer = bm.Width * 3
                Dim nHeight As Integer = bm.Height
                For Y As Integer = 0 To nHeight - 1
                    For X As Integer = 0 To bm.Width - 1
                        Loc = Y * bmData.Stride + X * nPixelSize

                        R = Marshal.ReadByte(bmData.Scan0, Loc + 2)
                        G = Marshal.ReadByte(bmData.Scan0, Loc + 1)
                        B = Marshal.ReadByte(bmData.Scan0, Loc + 0)

                        ' The offset is added and then clamped to 0..255. For example, R=250 with
                        ' nBrightness=20 gives 270, which is stored as 255, and R=10 with -30
                        ' gives -20, which is stored as 0.
                        R += nBrightness
                        R = Math.Max(0, Math.Min(255, R))

                        G += nBrightness
                        G = Math.Max(0, Math.Min(255, G))

                        B += nBrightness
                        B = Math.Max(0, Math.Min(255, B))

                        Marshal.WriteByte(bmData.Scan0, Loc + 2, CByte(R))
                        Marshal.WriteByte(bmData.Scan0, Loc + 1, CByte(G))
                        Marshal.WriteByte(bmData.Scan0, Loc + 0, CByte(B))
                    Next
                Next

                bm.UnlockBits(bmData)
                Return True
            End Function


            ''' <summary>
            ''' Contrast Filter
            ''' </summary>
            ''' <param name="bm">Image on which to apply the Contrast Filter</param>
            ''' <param name="nContrast">Contrast value in percent(-100% to 100%)</param>
            ''' <returns>True if the filter was applied</returns>
            ''' <remarks></remarks>
            Public Shared Function Contrast(ByVal bm As System.Drawing.Bitmap, ByVal nContrast As SByte) As Boolean
                ' SByte allows -128..127, so both checks are needed to keep the percentage within
                ' -100..100.
                If (nContrast < -100) Then
                    Return False
                End If

                If (nContrast > 100) Then
                    Return False
                End If

                Dim pixel As Double = 0
                Dim R As Integer, G As Integer, B As Integer
                Dim nPixel As Integer = 0
                Dim nOffset As Integer = 0
                Dim nPixelSize As Integer = Image.GetPixelFormatSize(PixelFormat.Format24bppRgb) \ 8

                Dim contrast__1 As Double = 0.0
                ' Factor = ((100 + c) / 100) squared. c=50 gives 2.25, c=0 gives 1 and leaves
                ' colours unchanged, and c=-100 gives 0, which pulls every channel to the
                ' midpoint.
                contrast__1 = (100.0 + nContrast) / 100.0
                contrast__1 *= contrast__1

                Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

                ' Get the stride 
                Dim nSideStride As Integer = bmData.Stride
                Dim ptrFirstPixel As IntPtr = bmData.Scan0


                ' Calculate the padding for the side 
                nOffset = nSideStride - (bm.Width * 3)

                For i As Integer = 0 To bm.Height - 1
                    For j As Integer = 0 To bm.Width - 1
                        nPixel = i * bmData.Stride + j * nPixelSize
                        R = Marshal.ReadByte(bmData.Scan0, nPixel + 2)
                        G = Marshal.ReadByte(bmData.Scan0, nPixel + 1)
                        B = Marshal.ReadByte(bmData.Scan0, nPixel + 0)

                        ' Each channel is scaled to 0..1, centred on 0.5, stretched by the factor,
                        ' then moved back and scaled to 0..255. For example, with c=50, R=100
                        ' becomes (0.392 - 0.5) * 2.25 + 0.5 = 0.257, times 255 = 65.6. R=200
                        ' reaches 290.6 and is clamped to 255.
                        pixel = R / 255.0
                        pixel -= 0.5
                        pixel *= contrast__1
                        pixel += 0.5
                        pixel *= 255
                        If (pixel < 0) Then
                            pixel = 0
                        End If
                        If (pixel > 255) Then
                            pixel = 255
                        End If
                        ' CByte rounds to the nearest integer, with halves going to the even
                        ' value, rather than truncating. So 65.6 is stored as 66, and the midpoint
                        ' 127.5 from c=-100 is stored as 128.
                        Marshal.WriteByte(bmData.Scan0, nPixel + 2, CByte(pixel))
                        pixel = G / 255.0
                        pixel -= 0.5
                        pixel *= contrast__1
                        pixel += 0.5
                        pixel *= 255
                        If (pixel < 0) Then
                            pixel = 0
                        End If
                        If (pixel > 255) Then
                            pixel = 255
                        End If
                        Marshal.WriteByte(bmData.Scan0, nPixel + 1, CByte(pixel))
                        pixel = B / 255.0
                        pixel -= 0.5
                        pixel *= contrast__1
                        pixel += 0.5
                        pixel *= 255
                        If (pixel < 0) Then
                            pixel = 0
                        End If
                        If (pixel > 255) Then
                            pixel = 255
                        End If
                        Marshal.WriteByte(bmData.Scan0, nPixel + 0, CByte(pixel))
                    Next
                Next

                bm.UnlockBits(bmData)
                Return True
            End Function

            ''' <summary>
            ''' Gamma Filter
            ''' </summary>
            ''' <param name="bm">Image on which to apply the Gamma Filter</param>
            ''' <param name="red">Red gamma value</param>
            ''' <param name="green">Green gamma value</param>
            ''' <param name="blue">Blue gamma value</param>
            ''' <returns>True if the filter was applied</returns>
            ''' <remarks></remarks>
            Public Shared Function Gamma(ByVal bm As System.Drawing.Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean
                ' Each gamma must lie in 0.2..5.0. A value outside that range returns False before
                ' any table is built or the bitmap is locked.
                If (red < 0.2 OrElse red > 5.0) Then
                    Return False
                End If

                If (green < 0.2 OrElse green > 5.0) Then
                    Return False
                End If

                If (blue < 0.2 OrElse blue > 5.0) Then
                    Return False
                End If

                ' One 256-entry table per channel holds the output for every possible input byte.
                Dim redGamma(255) As Byte
                Dim greenGamma(255) As Byte
                Dim blueGamma(255) As Byte
                For i As Integer = 0 To 255
                    ' Output = 255 * (i/255)^(1/gamma), rounded by adding 0.5 and truncating, with
                    ' Math.Min capping it at 255. For example, gamma 2.0 and i=64 give 255 * 0.501
                    ' = 127.75, which becomes 128.
                    redGamma(i) = CByte(Math.Min(255, CInt(Math.Truncate(255.0 * Math.Pow(i / 255.0, 1.0 / red) + 0.5))))
                    greenGamma(i) = CByte(Math.Min(255, CInt(Math.Truncate(255.0 * Math.Pow(i / 255.0, 1.0 / green) + 0.5))))
                    blueGamma(i) = CByte(Math.Min(255, CInt(Math.Truncate(255.0 * Math.Pow(i / 255.0, 1.0 / blue) + 0.5))))
                Next

                Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
                bm.UnlockBits(bmData)
                Return False
            End Function

            ''' <summary>
            ''' Assigns value to target through ByRef and returns the same value, so an assignment
            ''' can be used inside an expression.
            ''' </summary>
            Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
                target = value
                Return value
            End Function

        End Class

    End Module
End Namespace
