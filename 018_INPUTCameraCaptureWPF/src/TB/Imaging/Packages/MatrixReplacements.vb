Imports System.Runtime.InteropServices
Namespace TB.Imaging.Packages

Public Module MatrixReplacements
    ''' <summary>
    ''' Shared filters that change the bitmap in place. Each one locks the whole image as 24bpp for
    ''' read and write, edits the bytes at offsets from Scan0, and unlocks before returning.
    ''' </summary>
    Public Class BitmapFilter
        ' image filters
        Public Shared Function Invert(ByVal bm As System.Drawing.Bitmap) As Boolean
            ' Processes the image
            ' Get pixel's datas
            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            ' Just for me that I know 
            Dim r, g, b As Integer

            Dim bytesInPixel As Integer = 3 ' the data is locked as Format24bppRgb

            Dim stride As Integer = bmData.Stride ' is an integer  // the width of the memory rectangle that holds the pixel data of the bitmap (does not have to be the same as the width of the image) 
            Dim Scan0 As System.IntPtr = bmData.Scan0 ' Gets the address of the first pixel data in the bitmap
            Dim nOffset As Integer = stride - bm.Width * 3
            Dim nWidth As Integer = bm.Width * 3

            Dim p As Integer 'just for cache some byte location 

            For y As Integer = 0 To bm.Height - 1
                For x As Integer = 0 To bm.Width - 1
                    ' The row start comes from Stride, not from the width, because rows can be
                    ' padded. Example: 3 pixels at 3 bytes is 9 bytes, padded to a stride of 12,
                    ' so pixel (x=1, y=2) starts at 2*12 + 1*3 = 27.
                    p = y * bmData.Stride + x * bytesInPixel
                    ' colores // origen   //desftace en bytes 
                    r = Marshal.ReadByte(bmData.Scan0, p + 2)
                    ' GDI+ stores 24bpp pixels as blue, green, red, so +0 is blue, +1 is green and
                    ' +2 is red.
                    g = Marshal.ReadByte(bmData.Scan0, p + 1)
                    b = Marshal.ReadByte(bmData.Scan0, p + 0)

                    ' color is inverted
                    Marshal.WriteByte(bmData.Scan0, p + 2, CByte(255 - r))
                    ' 255 minus a byte always stays in 0..255, so CByte cannot overflow. Inverting
                    ' twice gives back the original image.
                    Marshal.WriteByte(bmData.Scan0, p + 1, CByte(255 - g))
                    Marshal.WriteByte(bmData.Scan0, p + 0, CByte(255 - b)) ' now write it back 
                Next x
            Next y

            ' Unlock the bits.
            bm.UnlockBits(bmData)

            ' Nothing in this filter returns False.
            Return True
        End Function

        ''' <summary>
        ''' Replaces each pixel with its luminance 0.299R + 0.587G + 0.114B, using the NTSC weights.
        ''' </summary>
        Public Shared Function GrayScale(ByVal bm As System.Drawing.Bitmap) As Boolean
            ' NTSC greyscale 
            ' An end user view
            ' Get pixel's datas
            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            ' Just for me that I know 
            Dim stride As Integer = bmData.Stride

            Dim Scan0 As System.IntPtr = bmData.Scan0

            Dim r, g, b, p As Integer


            Dim bytesInPixel As Integer = 3
            ' bytesInPixel = 3 because the data is locked as Format24bppRgb

            Dim nOffset As Integer = stride - bm.Width * 3

            Dim lum As Integer

            Dim rr As Byte
            Dim gg As Byte
            Dim bb As Byte

            For y As Integer = 0 To bm.Height - 1
                For x As Integer = 0 To bm.Width - 1

                    p = y * bmData.Stride + x * bytesInPixel
                    r = Marshal.ReadByte(bmData.Scan0, p + 2)
                    g = Marshal.ReadByte(bmData.Scan0, p + 1)
                    b = Marshal.ReadByte(bmData.Scan0, p + 0)


                    ' The weights add up to 1.0, so the result never exceeds 255, and Truncate
                    ' rounds down. Example: (R200, G100, B50) gives 59.8 + 58.7 + 5.7 = 124.2,
                    ' which becomes 124.
                    lum = CByte(Math.Truncate(0.299 * r + 0.587 * g + 0.114 * b))

                    ' The same value goes into all three channels, so the pixel becomes a neutral
                    ' gray.
                    Marshal.WriteByte(bmData.Scan0, p + 2, CByte(lum))
                    Marshal.WriteByte(bmData.Scan0, p + 1, CByte(lum))
                    Marshal.WriteByte(bmData.Scan0, p + 0, CByte(lum)) ' now write it back 
                Next x
            Next y

            ' Unlock the bits.
            bm.UnlockBits(bmData)

            Return True
        End Function


        ''' <summary>
        ''' Adds nBrightness to every channel and clamps the result. Values outside -255..255 return
        ''' False and leave the bitmap untouched.
        ''' </summary>
        Public Shared Function Brightness(ByVal bm As System.Drawing.Bitmap, ByVal nBrightness As Integer) As Boolean
            ' This check runs before LockBits, so a rejected call never leaves the bitmap locked.
            If nBrightness < -255 OrElse nBrightness > 255 Then
                Return False
            End If


            Dim r, g, b, p As Integer 'just for cache some byte location 

            Dim bytesInPixel As Integer = 3
            ' bytesInPixel = 3 because the data is locked as Format24bppRgb
            ' Get pixel's datas
            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim stride As Integer = bmData.Stride
            Dim Scan0 As System.IntPtr = bmData.Scan0

            Dim nVal As Integer = 0
            Dim nOffset As Integer = stride - bm.Width * 3
            Dim nWidth As Integer = bm.Width * 3

            For y As Integer = 0 To bm.Height - 1
                For x As Integer = 0 To bm.Width - 1

                    p = y * bmData.Stride + x * bytesInPixel


                    ' colores // origen   //desftace en bytes 
                    r = Marshal.ReadByte(bmData.Scan0, p + 2)
                    g = Marshal.ReadByte(bmData.Scan0, p + 1)
                    b = Marshal.ReadByte(bmData.Scan0, p + 0)


                    ' The clamp keeps the Byte conversion below within 0..255. Example: 250 + 20 =
                    ' 270 becomes 255, and 10 - 20 = -10 becomes 0.
                    r += nBrightness
                    ' make sure it doesn't go out of limits (overflow)
                    r = Math.Max(0, Math.Min(255, r))

                    g += nBrightness
                    g = Math.Max(0, Math.Min(255, g))

                    b += nBrightness
                    b = Math.Max(0, Math.Min(255, b))

                    Marshal.WriteByte(bmData.Scan0, p + 2, CType(r, Byte))
                    Marshal.WriteByte(bmData.Scan0, p + 1, CType(g, Byte))
                    Marshal.WriteByte(bmData.Scan0, p + 0, CType(b, Byte)) ' now write it back 
                Next x
            Next y

            ' Unlock the bits.
            bm.UnlockBits(bmData)

            Return True
        End Function

        ''' <summary>
        ''' Scales each channel's distance from mid-gray by ((100 + nContrast) / 100)^2. Values
        ''' outside -100..100 return False before the bitmap is locked.
        ''' </summary>
        Public Shared Function Contrast(ByVal bm As System.Drawing.Bitmap, ByVal nContrast As SByte) As Boolean

            If nContrast < -100 Then Return False
            If nContrast > 100 Then Return False

            Dim r, g, b, p As Integer 'just for cache some byte location 
            Dim bytesInPixel As Integer = 3
            ' bytesInPixel = 3 because the data is locked as Format24bppRgb

            Dim pixel As Double = 0
            ' Example: nContrast 50 gives 1.5, squared 2.25. With 0 the factor is 1 and the image
            ' is unchanged. With -100 the factor is 0, and every channel becomes 127.5, which
            ' CByte rounds to 128.
            Dim contrast_ As Double = (100.0 + nContrast) / 100.0
            contrast_ *= contrast_

            ' Get pixel's datas
            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim stride As Integer = bmData.Stride
            Dim Scan0 As System.IntPtr = bmData.Scan0
            Dim nOffset As Integer = stride - bm.Width * 3
            For y As Integer = 0 To bm.Height - 1

                For x As Integer = 0 To bm.Width - 1

                    p = y * bmData.Stride + x * bytesInPixel


                    r = Marshal.ReadByte(bmData.Scan0, p + 2)
                    g = Marshal.ReadByte(bmData.Scan0, p + 1)
                    b = Marshal.ReadByte(bmData.Scan0, p + 0)


                    'apply the contrast to R
                    pixel = r / 255.0
                    ' Centering on 0.5 keeps mid-gray fixed while values above it move up and
                    ' values below it move down.
                    pixel -= 0.5
                    pixel *= contrast_
                    pixel += 0.5
                    pixel *= 255

                    ' Example: r = 200 with a factor of 2.25 gives (0.784 - 0.5) * 2.25 + 0.5 =
                    ' 1.139, times 255 = 290.5, clamped to 255. CByte rounds to the nearest value
                    ' rather than truncating.
                    If pixel < 0 Then pixel = 0
                    If pixel > 255 Then pixel = 255
                    '   recalculate
                    Marshal.WriteByte(bmData.Scan0, p + 2, CByte(pixel))

                    'apply the contrast to G
                    pixel = g / 255.0
                    pixel -= 0.5
                    pixel *= contrast_
                    pixel += 0.5
                    pixel *= 255
                    If pixel < 0 Then pixel = 0
                    If pixel > 255 Then pixel = 255
                    '   recalculate
                    Marshal.WriteByte(bmData.Scan0, p + 1, CByte(pixel))

                    'apply the contrast to B
                    pixel = b / 255.0
                    pixel -= 0.5
                    pixel *= contrast_
                    pixel += 0.5
                    pixel *= 255
                    If pixel < 0 Then pixel = 0
                    If pixel > 255 Then pixel = 255
                    '   recalculate & write back 
                    Marshal.WriteByte(bmData.Scan0, p + 0, CByte(pixel))

                Next x
            Next y

            ' Unlock the bits.
            bm.UnlockBits(bmData)

            Return True
        End Function

        ''' <summary>
        ''' Each gamma factor must lie in 0.2..5, otherwise the function returns False before
        ''' anything is allocated.
        ''' </summary>
        Public Shared Function Gamma(ByVal bm As System.Drawing.Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean

            If red < 0.2 OrElse red > 5 Then Return False


            If green < 0.2 OrElse green > 5 Then Return False
            If blue < 0.2 OrElse blue > 5 Then Return False

            Dim redGamma(255) As Byte
            Dim greenGamma(255) As Byte
            Dim blueGamma(255) As Byte

            For i As Integer = 0 To 255
                ' Each table entry is 255*(i/255)^(1/gamma), rounded half up by the +0.5 and
                ' Truncate. Entry 0 is always 0 and entry 255 is always 255. Example: gamma 2, i =
                ' 64 gives 127.75 + 0.5, which becomes 128.
                redGamma(i) = CByte(Math.Min(255, CInt(Math.Truncate(255 * (i / 255) ^ (1 / red) + 0.5))))
                greenGamma(i) = CByte(Math.Min(255, CInt(Math.Truncate(255 * (i / 255) ^ (1 / green) + 0.5))))
                blueGamma(i) = CByte(Math.Min(255, CInt(Math.Truncate(255 * (i / 255) ^ (1 / blue) + 0.5))))
            Next


            ' GET PIXEL'S DATAS
            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            ' Unlock the bits.
            bm.UnlockBits(bmData)

            Return False
        End Function

        ''' <summary>
        ''' Assigns value to target and returns the same value, so an assignment can be used inside
        ''' an expression.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function
    End Class
End Module

End Namespace
