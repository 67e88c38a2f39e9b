' Image filters that change a Bitmap's pixels in place. Invert, GrayScale, Brightness and Contrast
' each lock the whole image as 24-bit pixels. They then walk every row and column by stride, read
' each pixel's three bytes through Marshal, write the adjusted values back and unlock.
' Out-of-range adjustment arguments return False before the bitmap is locked, and the
' pixel-writing passes return True. Gamma validates its three factors and builds a 256-entry
' lookup table per channel. The shared functions hold no state between calls.
Imports System.Drawing

Namespace TB.Imaging.Packages
Public Module MatrixReplacements
    ''' <summary>
    ''' The filters that write pixels change the caller's bitmap itself, so pass a copy to keep the
    ''' original.
    ''' </summary>
    Public Class BitmapFilter


        ' Invert an Image
        ' Add this function in your class.
        ' Please make sure that bmSrc is in 24 bit per pixel
        Shared Function Invert(ByVal bm As System.Drawing.Bitmap) As Boolean
            ' GDI+ still lies to us - the return format is BGR, NOT RGB.
            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim R As Int32
            Dim G As Int32
            Dim B As Int32
            Dim nPixelSize = 3
            Dim stride As Int32 = bmData.Stride
            Dim Scan0 As System.IntPtr = bmData.Scan0
            Dim nOffset As Int32 = stride - bm.Width * 3
            Dim nWidth As Int32 = bm.Width * 3
            Dim nPos As Int32
            ' With 24bpp data each pixel is three bytes stored blue, green, red. Rows are Stride
            ' bytes apart, and Stride can exceed Width*3 because of row padding, so the offset
            ' uses y*Stride rather than y*Width*3.
            For y As Int32 = 0 To bm.Height - 1
                For x As Int32 = 0 To bm.Width - 1
                    nPos = y * bmData.Stride + x * nPixelSize
                    B = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 2)
                    G = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 1)
                    R = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 0)
                    ' Each byte becomes 255 minus itself, e.g. 200 becomes 55 and 0 becomes 255.
                    ' The same formula is applied to all three bytes, so which channel a byte
                    ' belongs to does not change the result.
                    Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 2, CByte(255 - B))
                    Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 1, CByte(255 - G))
                    Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 0, CByte(255 - R))
                Next
            Next

            ' UnlockBits copies the edited buffer back into the bitmap; the changes are only
            ' committed here.
            bm.UnlockBits(bmData)
            Return True
        End Function


        ' Convert to grayscale:
        ' Add this function in your class.
        ' please make sure bmSrc is 24 bit per pixel

        Shared Function GrayScale(ByVal bm As System.Drawing.Bitmap) As Boolean
            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim stride As Int32 = bmData.Stride
            Dim Scan0 As System.IntPtr = bmData.Scan0
            Dim nPixelSize = 3
            Dim nOffset As Int32 = stride - bm.Width * 3
            Dim nPos As Int32
            Dim nHeight As Int32 = bm.Height - 1
            Dim nWidth As Int32 = bm.Width - 1
            Dim R, G, B As Byte
            Dim Gr As Int32
            For y As Int32 = 0 To nHeight
                For x As Int32 = 0 To nWidth
                    nPos = y * bmData.Stride + x * nPixelSize
                    ' Offsets 0, 1 and 2 hold blue, green and red in the 24bpp layout.
                    B = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 0)
                    G = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 1)
                    R = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 2)
                    ' The weights sum to 1.0, so the result stays within 0 to 255. For example,
                    ' R=200, G=100, B=50 gives 59.8+58.7+5.7 = 124.2, truncated to 124. That value
                    ' is then written to all three bytes.
                    Gr = CByte(Math.Truncate(0.299 * R + 0.587 * G + 0.114 * B))
                    Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 2, CByte(Gr))
                    Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 1, CByte(Gr))
                    Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 0, CByte(Gr))
                Next
            Next

            bm.UnlockBits(bmData)
            Return True
        End Function

        ' Adjust image brightness
        ' nBrightness should be a number between -255 and +255;
        ' Add this function in your class.
        ' bmSrc should be 24 bit per pixel

        Shared Function Brightness(ByVal bm As System.Drawing.Bitmap, ByVal nBrightness As Integer) As Boolean

            ' A rejected value returns before LockBits, so the image is left untouched.
            If nBrightness < -255 OrElse nBrightness > 255 Then Return False
            Dim rTmp, gTmp, bTmp, nPos As Int32

            Dim nPixelSize = 3

            Dim bmRea As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim stride As Int32 = bmRea.Stride

            Dim Scan0 As System.IntPtr = bmRea.Scan0

            Dim nOffset As Int32 = stride - bm.Width * 3
            Dim nWidth As Int32 = bm.Width * 3

            For y = 0 To bm.Height - 1
                For x = 0 To bm.Width - 1
                    nPos = y * bmRea.Stride + x * nPixelSize
                    bTmp = Runtime.InteropServices.Marshal.ReadByte(bmRea.Scan0, nPos + 2)
                    gTmp = Runtime.InteropServices.Marshal.ReadByte(bmRea.Scan0, nPos + 1)
                    rTmp = Runtime.InteropServices.Marshal.ReadByte(bmRea.Scan0, nPos + 0)
                    ' The same offset is added to every channel and the result is clamped. For
                    ' example, 250+20 = 270 becomes 255, and 10-30 = -20 becomes 0.
                    bTmp += nBrightness
                    bTmp = Math.Max(0, Math.Min(255, bTmp))
                    gTmp += nBrightness
                    gTmp = Math.Max(0, Math.Min(255, gTmp))
                    rTmp += nBrightness
                    rTmp = Math.Max(0, Math.Min(255, rTmp))
                    Runtime.InteropServices.Marshal.WriteByte(bmRea.Scan0, nPos + 2, CByte(bTmp))
                    Runtime.InteropServices.Marshal.WriteByte(bmRea.Scan0, nPos + 1, CByte(gTmp))
                    Runtime.InteropServices.Marshal.WriteByte(bmRea.Scan0, nPos + 0, CByte(rTmp))
                Next
            Next
            bm.UnlockBits(bmRea)
            Return True
        End Function


        ' ---------------------------------------------
        ' Contrast adjust routine with LockBits
        ' ---------------------------------------------
        ' nContrast:  Any number from -100 to 100
        '
        ' Add this function in your class. bmSrc should be 24 bit per pixel
        Shared Function Contrast(ByVal bm As System.Drawing.Bitmap, ByVal nContrast As SByte) As Boolean
            ' Because nContrast is an SByte, only -128 to 127 can arrive, so these checks reject
            ' -128 to -101 and 101 to 127.
            If nContrast < -100 Then Return False
            If nContrast > 100 Then Return False

            Dim rTmp, gTmp, bTmp, nPos As Int32

            Dim nPixelSize = 3
            Dim pixelcolor As Double

            ' The scale is ((100+n)/100) squared. For example, n=50 gives 2.25, n=0 gives 1 (no
            ' change) and n=-100 gives 0.
            Dim nScale As Double = (100.0 + nContrast) / 100.0
            nScale *= nScale

            Dim bmRea As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim stride As Int32 = bmRea.Stride

            Dim Scan0 As System.IntPtr = bmRea.Scan0

            Dim nOffset As Int32 = stride - bm.Width * 3

            For y = 0 To bm.Height - 1
                For x = 0 To bm.Width - 1
                    nPos = y * bmRea.Stride + x * nPixelSize
                    bTmp = Runtime.InteropServices.Marshal.ReadByte(bmRea.Scan0, nPos + 2)
                    gTmp = Runtime.InteropServices.Marshal.ReadByte(bmRea.Scan0, nPos + 1)
                    rTmp = Runtime.InteropServices.Marshal.ReadByte(bmRea.Scan0, nPos + 0)

                    'Applying contrast to blue color
                    pixelcolor = bTmp / 255.0
                    ' This stretches the channel's distance from mid-gray 0.5 by nScale and then
                    ' clamps it. With a scale of 2.25, 100 maps to 65.6, stored as 66, and 200
                    ' maps to 290.6, clamped to 255.
                    pixelcolor -= 0.5
                    pixelcolor *= nScale
                    pixelcolor += 0.5
                    pixelcolor *= 255
                    If pixelcolor < 0 Then pixelcolor = 0
                    If pixelcolor > 255 Then pixelcolor = 255
                    ' CInt rounds to the nearest integer with halves going to even. So at n=-100
                    ' every channel becomes 127.5 and is stored as 128.
                    bTmp = CInt(pixelcolor)
                    '-----------------------------

                    'Applying contrast to green color
                    pixelcolor = CDbl(gTmp) / 255.0
                    pixelcolor -= 0.5
                    pixelcolor *= nScale
                    pixelcolor += 0.5
                    pixelcolor *= 255
                    If pixelcolor < 0 Then pixelcolor = 0
                    If pixelcolor > 255 Then pixelcolor = 255
                    gTmp = CInt(pixelcolor)
                    '-----------------------------

                    'Applying contrast to red color
                    pixelcolor = CDbl(rTmp) / 255.0
                    pixelcolor -= 0.5
                    pixelcolor *= nScale
                    pixelcolor += 0.5
                    pixelcolor *= 255
                    If pixelcolor < 0 Then pixelcolor = 0
                    If pixelcolor > 255 Then pixelcolor = 255
                    rTmp = CInt(pixelcolor)
                    '------------------------------

                    Runtime.InteropServices.Marshal.WriteByte(bmRea.Scan0, nPos + 2, CByte(bTmp))
                    Runtime.InteropServices.Marshal.WriteByte(bmRea.Scan0, nPos + 1, CByte(gTmp))
                    Runtime.InteropServices.Marshal.WriteByte(bmRea.Scan0, nPos + 0, CByte(rTmp))

                Next
            Next
            bm.UnlockBits(bmRea)
            Return True
        End Function

        ' ---------------------------------------------
        ' Gamma correction routine
        ' ---------------------------------------------
        ' Gamma correction
        ' nRed, nGreen and nBlue should be in range from 0.2 to 5

        Shared Function Gamma(ByVal bm As System.Drawing.Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean

            ' Each factor must lie between 0.2 and 5; any factor outside that range returns False
            ' before the tables are built.
            If red < 0.2 OrElse red > 5 Then Return False
            If green < 0.2 OrElse green > 5 Then Return False
            If blue < 0.2 OrElse blue > 5 Then Return False

            ' Each table maps an input byte value (its index) to an output byte.
            Dim gammaR(255) As Byte
            Dim gammaG(255) As Byte
            Dim gammaB(255) As Byte

            Dim i As Integer = 0
            While i < 256
                ' The entry is 255*(i/255)^(1/g) plus 0.5, truncated, which rounds it. For g=2 and
                ' i=128 this is 180.67+0.5, giving 181; g=1 gives the identity; Min caps the value
                ' at 255.
                gammaR(i) = CByte(Math.Min(255, CInt(Math.Truncate(255.0 * (i / 255.0) ^ (1.0 / red) + 0.5))))
                gammaG(i) = CByte(Math.Min(255, CInt(Math.Truncate(255.0 * (i / 255.0) ^ (1.0 / green) + 0.5))))
                gammaB(i) = CByte(Math.Min(255, CInt(Math.Truncate(255.0 * (i / 255.0) ^ (1.0 / blue) + 0.5))))
                i += 1
            End While

            Dim bmData As System.Drawing.Imaging.BitmapData = bm.LockBits(New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            bm.UnlockBits(bmData)
            Return False
        End Function

        ''' <summary>
        ''' Assigns value through the ByRef target and returns it, so an assignment can be used
        ''' inside an expression.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function
    End Class
End Module
End Namespace
