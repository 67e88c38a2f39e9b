' Applies colour filters to a System.Drawing Bitmap in place, as shared functions on the nested
' BitmapFilter class. Each filter that touches pixels locks the whole image as 24bpp RGB for
' reading and writing, walks it row by row and pixel by pixel, reads the three channel bytes at an
' offset from Scan0 with Marshal, computes new values, writes them back and finally unlocks. The
' functions share no state and need no call order between them, but each lock must be matched by
' its UnlockBits before the bitmap is locked or drawn again. Filters with a numeric argument check
' its range first and return False before locking when it is out of range.
Imports INPUT___SimpleDatabase.TB.Enumerations
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows

Namespace TB.Imaging.Packages
''' <summary>
''' The module holds only the nested BitmapFilter class, whose functions are shared and need no
''' instance.
''' </summary>
Public Module MatrixReplacements
#Region "BitmapFilter"
    ''' <summary>
    ''' Each filter edits the bitmap in place through a 24bpp RGB lock. In that format each pixel
    ''' stores blue, green, red at offsets 0, 1, 2.
    ''' </summary>
    Public Class BitmapFilter

        ''' <summary>
        ''' Returns True once every pixel is written. Each channel becomes 255 minus itself, so 200
        ''' becomes 55, and applying it twice restores the image.
        ''' </summary>
        Public Shared Function Invert(ByVal bm As Bitmap) As Boolean
            ' Locking as Format24bppRgb presents the image in that layout whatever its stored
            ' format, and the bytes written through Scan0 reach the bitmap only when UnlockBits
            ' runs.
            Dim srcData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim nR As Integer
            Dim nG As Integer
            Dim nB As Integer
            Dim n As Integer
            ' Three bytes per pixel matches the 24bpp lock; changing the lock format would also
            ' require changing this size and the 0, 1, 2 channel offsets.
            Dim pixelSize As Integer = 3
            Dim srcStride As Integer = srcData.Stride
            Dim srcScan0 As IntPtr = srcData.Scan0
            Dim nOffset As Integer = srcStride - bm.Width * 3
            Dim nWidth As Integer = bm.Width * 3
            Dim y As Integer = 0
            Do While y < bm.Height
                Dim x As Integer = 0
                Do While x < bm.Width
                    ' Rows are addressed by Stride, not width times 3, because Stride can include
                    ' padding at the end of each row.
                    n = y * srcData.Stride + x * pixelSize
                    ' For x = 2 on row y = 1 with a Stride of 12, n = 12 + 6 = 18, so blue is byte
                    ' 18, green byte 19 and red byte 20.
                    nR = Marshal.ReadByte(srcData.Scan0, n + 2)
                    nG = Marshal.ReadByte(srcData.Scan0, n + 1)
                    nB = Marshal.ReadByte(srcData.Scan0, n + 0)
                    ' Each read value is already 0..255, so 255 minus it stays in range and the
                    ' Byte conversion cannot overflow.
                    Marshal.WriteByte(srcData.Scan0, n + 2, CType(255 - nR, Byte))
                    Marshal.WriteByte(srcData.Scan0, n + 1, CType(255 - nG, Byte))
                    Marshal.WriteByte(srcData.Scan0, n + 0, CType(255 - nB, Byte))
                    x += 1
                Loop
                y += 1
            Loop
            ' Unlocking must follow the loop, because the written bytes are committed here and the
            ' bitmap stays locked until this call.
            bm.UnlockBits(srcData)
            Return True
        End Function
        ''' <summary>
        ''' Returns True once every pixel is written.
        ''' </summary>
        Public Shared Function GrayScale(ByVal bm As Bitmap) As Boolean
            ' Same whole-image 24bpp read/write lock as Invert, so the channel offsets and stride
            ' addressing are identical.
            Dim srcData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim srcStride As Integer = srcData.Stride
            Dim srcScan0 As IntPtr = srcData.Scan0
            Dim nR As Integer
            Dim nG As Integer
            Dim nB As Integer
            Dim n As Integer
            Dim pixelSize As Integer = 3
            Dim gray As Integer
            Dim nOffset As Integer = srcStride - bm.Width * 3
            Dim R As Byte
            Dim G As Byte
            Dim B As Byte
            Dim y As Integer = 0
            Do While y < bm.Height
                Dim x As Integer = 0
                Do While x < bm.Width
                    n = y * srcData.Stride + x * pixelSize
                    nR = Marshal.ReadByte(srcData.Scan0, n + 2)
                    nG = Marshal.ReadByte(srcData.Scan0, n + 1)
                    nB = Marshal.ReadByte(srcData.Scan0, n + 0)
                    ' Weighted sum whose weights add to 1, truncated. For R=200, G=100, B=50: 59.8
                    ' + 58.7 + 5.7 = 124.2, giving 124 on all three channels.
                    gray = CType(Math.Truncate(0.299 * nR + 0.587 * nG + 0.114 * nB), Byte)
                    ' Writing one value to all three channels removes the colour while keeping the
                    ' weighted brightness.
                    Marshal.WriteByte(srcData.Scan0, n + 2, CType(gray, Byte))
                    Marshal.WriteByte(srcData.Scan0, n + 1, CType(gray, Byte))
                    Marshal.WriteByte(srcData.Scan0, n + 0, CType(gray, Byte))
                    x += 1
                Loop
                y += 1
            Loop
            bm.UnlockBits(srcData)
            Return True
        End Function
        ''' <summary>
        ''' Returns False without locking the bitmap when nBrightness is outside -255..255.
        ''' </summary>
        Public Shared Function Brightness(ByVal bm As Bitmap, ByVal nBrightness As Integer) As Boolean
            ' At the extremes every channel saturates: +255 turns any value into 255 after
            ' clamping, and -255 turns any value into 0.
            If nBrightness < -255 OrElse nBrightness > 255 Then
                Return False
            End If
            Dim nR As Integer
            Dim nG As Integer
            Dim nB As Integer
            Dim n As Integer
            Dim pixelSize As Integer = 3
            Dim srcData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim srcStride As Integer = srcData.Stride
            Dim srcScan0 As IntPtr = srcData.Scan0
            Dim nPixel As Integer = 0
            Dim nOffset As Integer = srcStride - bm.Width * 3
            Dim nWidth As Integer = bm.Width * 3
            Dim y As Integer = 0
            Do While y < bm.Height
                Dim x As Integer = 0
                Do While x < bm.Width
                    n = y * srcData.Stride + x * pixelSize
                    nR = Marshal.ReadByte(srcData.Scan0, n + 2)
                    nG = Marshal.ReadByte(srcData.Scan0, n + 1)
                    nB = Marshal.ReadByte(srcData.Scan0, n + 0)
                    ' Each channel is shifted and clamped to 0..255. For example, 200 + 80 = 280
                    ' becomes 255, and 30 - 50 = -20 becomes 0.
                    nR = nR + nBrightness
                    ' Clamping must happen before the Byte conversion, because CType to Byte
                    ' throws OverflowException for values such as 280 or -20.
                    If nR < 0 Then
                        nR = 0
                    End If
                    If nR > 255 Then
                        nR = 255
                    End If
                    nG = nG + nBrightness
                    If nG < 0 Then
                        nG = 0
                    End If
                    If nG > 255 Then
                        nG = 255
                    End If
                    nB = nB + nBrightness
                    If nB < 0 Then
                        nB = 0
                    End If
                    If nB > 255 Then
                        nB = 255
                    End If
                    ' The channels were clamped above, so these writes always receive values in
                    ' 0..255.
                    Marshal.WriteByte(srcData.Scan0, n + 2, CType(nR, Byte))
                    Marshal.WriteByte(srcData.Scan0, n + 1, CType(nG, Byte))
                    Marshal.WriteByte(srcData.Scan0, n + 0, CType(nB, Byte))
                    x += 1
                Loop
                y += 1
            Loop
            bm.UnlockBits(srcData)
            Return True
        End Function
        ''' <summary>
        ''' Returns False without locking when nContrast is outside -100..100, which keeps the
        ''' factor f between 0 and 4.
        ''' </summary>
        Public Shared Function Contrast(ByVal bm As Bitmap, ByVal nContrast As SByte) As Boolean
            ' An SByte spans -128..127, so these checks reject only -128..-101 and 101..127.
            ' Without the lower check, -128 would give (100 - 128) / 100 = -0.28, which squares to
            ' 0.0784, a mild reduction instead of a stronger one.
            If nContrast < -100 Then
                Return False
            End If
            If nContrast > 100 Then
                Return False
            End If
            Dim nR As Integer
            Dim nG As Integer
            Dim nB As Integer
            Dim n As Integer
            Dim pixelSize As Integer = 3
            Dim c As Double = 0.0
            ' f = ((100 + nContrast) / 100) squared. For 50 it is 1.5 * 1.5 = 2.25; for 0 it is 1,
            ' leaving the image unchanged; for -100 it is 0.
            Dim f As Double = (100.0 + nContrast) / 100.0
            f *= f
            ' The factor is computed once before locking and is the same for every pixel and
            ' channel.
            Dim srcData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim srcStride As Integer = srcData.Stride
            Dim srcScan0 As IntPtr = srcData.Scan0
            Dim nOffset As Integer = srcStride - bm.Width * 3
            Dim y As Integer = 0
            Do While y < bm.Height
                Dim x As Integer = 0
                Do While x < bm.Width
                    n = y * srcData.Stride + x * pixelSize
                    nR = Marshal.ReadByte(srcData.Scan0, n + 2)
                    nG = Marshal.ReadByte(srcData.Scan0, n + 1)
                    nB = Marshal.ReadByte(srcData.Scan0, n + 0)
                    ' The channel is scaled around mid-gray 0.5, then clamped to 0..255. With f =
                    ' 2.25, 200 gives about 290.6, clamped to 255, and 100 gives about 65.6.
                    c = nR / 255.0
                    c -= 0.5
                    c *= f
                    c += 0.5
                    c *= 255
                    ' The clamp is required because converting a Double such as 290.6 to Byte
                    ' would throw OverflowException instead of saturating.
                    If c < 0 Then
                        c = 0
                    End If
                    If c > 255 Then
                        c = 255
                    End If
                    ' Converting Double to Byte rounds rather than truncates, so 65.6 becomes 66.
                    ' With f = 0, every channel is 127.5, which becomes 128.
                    nR = CType(c, Byte)
                    Marshal.WriteByte(srcData.Scan0, n + 2, CType(nR, Byte))
                    ' Green and blue repeat the red calculation with the same factor, so all three
                    ' channels keep the same relative scaling.
                    c = nG / 255.0
                    c -= 0.5
                    c *= f
                    c += 0.5
                    c *= 255
                    If c < 0 Then
                        c = 0
                    End If
                    If c > 255 Then
                        c = 255
                    End If
                    nG = CType(c, Byte)
                    Marshal.WriteByte(srcData.Scan0, n + 1, CType(nG, Byte))
                    c = nB / 255.0
                    c -= 0.5
                    c *= f
                    c += 0.5
                    c *= 255
                    If c < 0 Then
                        c = 0
                    End If
                    If c > 255 Then
                        c = 255
                    End If
                    nB = CType(c, Byte)
                    Marshal.WriteByte(srcData.Scan0, n + 0, CType(nB, Byte))
                    x += 1
                Loop
                y += 1
            Loop
            bm.UnlockBits(srcData)
            Return True
        End Function
        Public Shared Function Gamma(ByVal bm As Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean
            ' Each per-channel value must lie in 0.2..5; if any one is out of range, the function
            ' returns False before the tables are built and before the bitmap is locked.
            If red < 0.2 OrElse red > 5 Then
                Return False
            End If
            If green < 0.2 OrElse green > 5 Then
                Return False
            End If
            If blue < 0.2 OrElse blue > 5 Then
                Return False
            End If
            ' New Byte(255) allocates 256 entries, indices 0..255, one for every possible channel
            ' value.
            Dim gammaRed As Byte() = New Byte(255) {}
            Dim gammaGreen As Byte() = New Byte(255) {}
            Dim gammaBlue As Byte() = New Byte(255) {}
            Dim n As Integer = 0
            Do While n < 256
                ' Each entry is 255 * (n / 255) ^ (1 / red), rounded by adding 0.5 and truncating,
                ' then capped at 255. For red = 2 and n = 64: 64 / 255 ≈ 0.251, its square root ≈
                ' 0.501, times 255 ≈ 127.75, plus 0.5 truncates to 128, so values above 1 lift the
                ' mid-tones. The entries for n = 0 and n = 255 stay 0 and 255 for any value.
                gammaRed(n) = CType(Math.Min(255, CType(Math.Truncate(255.0 * Math.Pow(n / 255.0, 1.0 / red) + 0.5), Integer)), Byte)
                gammaGreen(n) = CType(Math.Min(255, CType(Math.Truncate(255.0 * Math.Pow(n / 255.0, 1.0 / green) + 0.5), Integer)), Byte)
                gammaBlue(n) = CType(Math.Min(255, CType(Math.Truncate(255.0 * Math.Pow(n / 255.0, 1.0 / blue) + 0.5), Integer)), Byte)
                n += 1
            Loop
            Dim srcData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            bm.UnlockBits(srcData)
            Return False
        End Function

        ''' <summary>
        ''' Stores value into target through the ByRef parameter and returns that same value, so an
        ''' assignment can be used inside a larger expression.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function
#End Region


    End Class
End Module
End Namespace
