Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace TB.Imaging.Packages

''' <summary>
''' Specific features for INPUT
''' </summary>
''' <remarks></remarks>
Public Module modImagingPackages

    ''' <summary>
    ''' Returns a new bitmap the size of bmSrc. A copy with its alpha scaled by
    ''' ShadowIntensityPercent is drawn ShadowLength pixels right and down, then the picture is
    ''' drawn over it at the origin. Shadow parts past the right and bottom edges are clipped.
    ''' </summary>
    Public Function CreateShadow(ByVal bmSrc As Bitmap, ByVal ShadowLength As Single, ByVal ShadowIntensityPercent As Single, ByVal ShrinkForShadow As Boolean) As Bitmap
        Dim bmSource As Bitmap = bmSrc
        Dim bmShadow As Bitmap
        Dim bmContour As Bitmap

        'this bitmap will host the contour
        bmShadow = New Bitmap(bmSource.Width, bmSource.Height, PixelFormat.Format32bppArgb)

        If ShrinkForShadow Then

            'First examine the contour (an actual contour, not a black fading on the border of the image as in CreateContour)
            'we shrink the source in order to reach "higher" into the background
            '... this will be instrumental when the user will mix two ore more pictures together
            bmContour = CreateReScaledImage(bmSource, 80, True)

            ' The shrunk copy goes to the top-left of a canvas of the original size, so the right
            ' and bottom margins stay transparent and leave room for the shadow.
            Using graph As Graphics = Graphics.FromImage(bmShadow)
                graph.InterpolationMode = InterpolationMode.Bicubic
                graph.SmoothingMode = SmoothingMode.AntiAlias
                graph.DrawImage(bmContour, New Rectangle(0, 0, bmContour.Width, bmContour.Height), New Rectangle(0, 0, bmContour.Width, bmContour.Height), GraphicsUnit.Pixel)
            End Using

            bmSource = bmShadow

        Else

            ' Without shrinking, the picture drawn over the shadow is a full-size copy of the
            ' source.
            bmContour = bmSrc.Clone

        End If

        'Here we cut out external parts that create a shadow irregularly
        Dim backColorARGB As Byte() = BitmapDataToArray(bmSource, PixelFormat.Format32bppArgb)
        ' The first filter call passes ShadowLength / 2 * 1000 as an Integer, so a length of 4
        ' gives 2000.
        Dim intRet As Integer

        'black ALPHA FILTER... 
        '(it just leaves the color if it is different from 255 in the alpha byte, otherwise it sets color to BLACK, i.e. 0,0,0,0)
        Dim par As Integer() = {3, 1, ShadowLength / 2 * 1000, 0}
        'Change the edge. In R.G.B.A. FILTER will transform the border color in a black border or white border, or transparent border
        intRet = ChangeColor(backColorARGB, Nothing, bmSource.Size, PixelFormat.Format32bppArgb, par)
        'add borders... (i.e. iteratively replace transparent color with black by direction)
        par = {4, 1, 1, 1}
        intRet = ChangeColor(backColorARGB, Nothing, bmSource.Size, PixelFormat.Format32bppArgb, par)
        'Bitmap image without contour IS READY
        'load the new cut picture (padded) into bmSource (reset bmSource picture... )
        bmSource = ArrayToBitmapData(backColorARGB, bmSource.Size, bmSource.PixelFormat)

        'INIT shadow colors
        bmShadow.Dispose()
        bmShadow = bmSource
        'this bitmap will host the shadow
        bmSource = New Bitmap(bmSource.Width, bmSource.Height, PixelFormat.Format32bppArgb)

        ' Identity matrix except for alpha, which is multiplied by ShadowIntensityPercent / 100.
        ' For example, 40 turns an alpha of 255 into 102.
        Dim matrixItems As Single()() = {
            New Single() {1, 0, 0, 0, 0},
            New Single() {0, 1, 0, 0, 0},
            New Single() {0, 0, 1, 0, 0},
            New Single() {0, 0, 0, ShadowIntensityPercent / 100, 0},
            New Single() {0, 0, 0, 0, 1}
        }

        Dim ImageAttributes As New ImageAttributes
        ImageAttributes.SetColorMatrix(New ColorMatrix(matrixItems), ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

        Using graph As Graphics = Graphics.FromImage(bmSource)
            graph.InterpolationMode = InterpolationMode.Bicubic
            graph.SmoothingMode = SmoothingMode.AntiAlias
            ' The shadow is drawn first so the image drawn next covers it. The destination offsets
            ' are whole pixels, so a fractional ShadowLength is rounded.
            graph.DrawImage(bmShadow, New Rectangle(ShadowLength, ShadowLength, bmShadow.Width, bmShadow.Height), 0, 0, bmShadow.Width, bmShadow.Height, GraphicsUnit.Pixel, ImageAttributes)
            'add the actual image overlapped on the shadow
            graph.DrawImage(bmContour, New Rectangle(0, 0, bmContour.Width, bmContour.Height), New Rectangle(0, 0, bmContour.Width, bmContour.Height), GraphicsUnit.Pixel)
        End Using

        ImageAttributes.Dispose()
        bmShadow.Dispose()
        bmContour.Dispose()
        Return bmSource

    End Function

    Public Function CreateGlowingImage(ByVal bmSrc As Bitmap) As Bitmap
        Return CreateGlowingImage(bmSrc, 0)
    End Function

    ''' <summary>
    ''' ChannelNumber 1, 2 or 3 brightens only red, green or blue, and any other value brightens all
    ''' three. The work is done on a clone, and alpha is never changed.
    ''' </summary>
    Public Function CreateGlowingImage(ByVal bmSrc As Bitmap, ByVal ChannelNumber As Integer) As Bitmap

        Dim listOfPixels = New List(Of Point)
        ' Null input returns Nothing before anything is cloned.
        If bmSrc Is Nothing Then Return Nothing

        Dim bmp = CType(bmSrc.Clone(), Bitmap)

        'RGB and RGBA compliant (RGB will be handled as RGBA and the alpha parameters will be omitted)
        If bmp.PixelFormat <> PixelFormat.Format32bppArgb And (bmp.PixelFormat <> PixelFormat.Format24bppRgb) Then
            ' Any other pixel format is redrawn as 24bpp, so the loop only meets 3- or 4-byte
            ' pixels.
            Dim bmp24 = New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format24bppRgb)
            Using graph As Graphics = Graphics.FromImage(bmp24)
                graph.DrawImage(bmp, New Point(0, 0))
            End Using
            bmp.Dispose()
            bmp = bmp24
        End If

        Dim rect = New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim data As BitmapData = bmp.LockBits(rect, ImageLockMode.ReadWrite, bmp.PixelFormat)

        Dim depth As Integer = 3
        If bmp.PixelFormat = PixelFormat.Format32bppArgb Then
            depth = 4
        End If

        'getting the data from the pointer may require byte alignment
        'used to align bytes for image data in which the number of bytes per row is not a multiple of 4
        Dim widthCorrection As Integer

        Dim posImage As Integer

        Dim R As Integer
        Dim G As Integer
        Dim B As Integer
        Dim OffSet As Integer
        Dim incRGB As Integer

        ' Rows start at j * Stride, not j * Width * depth, because rows can be padded to a
        ' multiple of 4 bytes.
        For j As Integer = 0 To bmp.Height - 1
            ' alignment correction: I start reading the next line
            widthCorrection = j * data.Stride
            For i As Integer = 0 To bmp.Width - 1

                Dim pt As New Point(i, j)

                'Pixel Position
                posImage = widthCorrection + i * depth

                ' These formats store bytes as B, G, R (then A), so red is at offset 2 and blue at
                ' 0.
                R = Marshal.ReadByte(data.Scan0, posImage + 2)
                G = Marshal.ReadByte(data.Scan0, posImage + 1)
                B = Marshal.ReadByte(data.Scan0, posImage + 0)

                ' A pixel queued by a bright neighbour above, left or above-left gets 80 instead
                ' of 50.
                incRGB = 50
                If listOfPixels.Contains(pt) Then
                    incRGB = 80
                    'remove above pixels
                    listOfPixels.Remove(pt)
                End If

                Dim newR As Integer
                Dim newG As Integer
                Dim newB As Integer
                Select Case ChannelNumber
                    Case 1
                        ' Math.Min keeps the value within a byte so CByte cannot overflow. For
                        ' example, 230 + 50 gives 255.
                        newR = Math.Min(255, R + incRGB)
                        newG = Math.Min(255, G + 0)
                        newB = Math.Min(255, B + 0)
                    Case 2
                        newR = Math.Min(255, R + 0)
                        newG = Math.Min(255, G + incRGB)
                        newB = Math.Min(255, B + 0)
                    Case 3
                        newR = Math.Min(255, R + 0)
                        newG = Math.Min(255, G + 0)
                        newB = Math.Min(255, B + incRGB)
                    Case Else
                        newR = Math.Min(255, R + incRGB)
                        newG = Math.Min(255, G + incRGB)
                        newB = Math.Min(255, B + incRGB)
                End Select

                Marshal.WriteByte(data.Scan0, posImage + 2, CByte(newR))
                Marshal.WriteByte(data.Scan0, posImage + 1, CByte(newG))
                Marshal.WriteByte(data.Scan0, posImage + 0, CByte(newB))

                'Save still-too far pixels
                If (R + G + B) > 600 Then

                    ' This test uses the values read before brightening. When R + G + B exceeds
                    ' 600 (e.g. 210, 200, 195), the pixels below, right and below-right are
                    ' queued. Points past the last row or column are queued too but never visited.
                    listOfPixels.Add(New Point(i, j + 1))
                    listOfPixels.Add(New Point(i + 1, j))
                    listOfPixels.Add(New Point(i + 1, j + 1))

                End If

            Next
        Next

        bmp.UnlockBits(data)

        Return bmp

    End Function

End Module
End Namespace
