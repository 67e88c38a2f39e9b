Imports System.Drawing.Imaging
Imports MAINInterface.TB.Imaging

''' <summary>
''' The GDI+ helpers of the toolbox (modImaging).
''' </summary>
Public Class ImagingTests

    ' A 400 x 200 box and a square: fit inside gives 200 x 200, fill and crop gives 400 x 400.
    <Fact>
    Public Sub SizeInRectWithRatio_FitsInsideOrWithFitFullFillsTheBox()
        Assert.Equal(New Size(200, 200), modImaging.SizeInRectWithRatio(New Size(400, 200), New Size(100, 100), False))
        Assert.Equal(New Size(400, 400), modImaging.SizeInRectWithRatio(New Size(400, 200), New Size(100, 100), True))
    End Sub

    ' In 32 bpp premultiplied data byte 3 is alpha and byte 0 blue.
    <Fact>
    Public Sub SetAlphaValueToImage_ChangesAlphaNotBlue()
        Dim bm As New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
        bm.SetPixel(0, 0, Color.FromArgb(255, 0, 0, 200))
        modImaging.SetAlphaValueToImage(bm, 128)
        Dim Data As BitmapData = bm.LockBits(New Rectangle(0, 0, 1, 1), ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb)
        Dim Blue As Integer = Runtime.InteropServices.Marshal.ReadByte(Data.Scan0, 0)
        Dim Alpha As Integer = Runtime.InteropServices.Marshal.ReadByte(Data.Scan0, 3)
        bm.UnlockBits(Data)
        Assert.Equal(200, Blue)
        Assert.Equal(128, Alpha)
    End Sub

    ' Threshold (mode 6) on a dark pixel, all channels selected: each colour byte of BGRA data
    ' takes its own channel of the replacement colour, so red stays red.
    <Fact>
    Public Sub ChangeColor_Threshold_WritesEachChannelOfTheReplacementColour()
        Dim Pixel() As Byte = {10, 20, 30, 255}
        modImaging.ChangeColor(Pixel, Nothing, New Size(1, 1), PixelFormat.Format32bppArgb, New Integer() {6, 1, 1, 1, 128, Color.FromArgb(200, 255, 100, 0).ToArgb, Color.White.ToArgb})
        Assert.Equal(New Byte() {0, 100, 255, 200}, Pixel)
    End Sub

    ' Two blur passes in one call give what two calls of one pass give.
    <Fact>
    Public Sub ChangeColor_BlurTwoPasses_EqualsTwoSinglePasses()
        Dim Src(63) As Byte
        For i As Integer = 0 To Src.Length - 1
            Src(i) = CByte((i * 37) Mod 256)
        Next
        Dim Twice() As Byte = CType(Src.Clone(), Byte())
        modImaging.ChangeColor(Twice, Nothing, New Size(4, 4), PixelFormat.Format32bppArgb, New Integer() {3, 0, 200, 1})
        Dim Once() As Byte = CType(Src.Clone(), Byte())
        modImaging.ChangeColor(Once, Nothing, New Size(4, 4), PixelFormat.Format32bppArgb, New Integer() {3, 0, 100, 1})
        modImaging.ChangeColor(Once, Nothing, New Size(4, 4), PixelFormat.Format32bppArgb, New Integer() {3, 0, 100, 1})
        Assert.Equal(Once, Twice)
    End Sub

    ' A 2 x 2 red overlay on a 4 x 4 white background covers the top left 2 x 2 pixels.
    <Fact>
    Public Sub AlphaBlendPicture_SmallerOverlay_IsDrawnUnscaled()
        Dim Back As New Bitmap(4, 4, PixelFormat.Format32bppArgb)
        Using G As Graphics = Graphics.FromImage(Back)
            G.Clear(Color.White)
        End Using
        Dim Over As New Bitmap(2, 2, PixelFormat.Format32bppArgb)
        Using G As Graphics = Graphics.FromImage(Over)
            G.Clear(Color.Red)
        End Using
        Dim Result As Bitmap = modImaging.AlphaBlendPicture(Back, Over, 100)
        Assert.Equal(Color.Red.ToArgb, Result.GetPixel(1, 1).ToArgb)
        Assert.Equal(Color.White.ToArgb, Result.GetPixel(2, 2).ToArgb)
    End Sub

    ' Blue 0 and green 216 put the bytes 00 D8, a lone UTF-16 high surrogate, at the start of the
    ' BMP pixel data, which holds the bottom row first.
    <Fact>
    Public Sub BitmapToString_StringToBitmap_KeepsPixelsThatAreNoValidUtf16()
        Dim bm As New Bitmap(2, 2, PixelFormat.Format24bppRgb)
        For y As Integer = 0 To 1
            For x As Integer = 0 To 1 : bm.SetPixel(x, y, Color.FromArgb(0, 216, 0)) : Next
        Next
        Dim Back As Bitmap = modImaging.StringToBitmap(modImaging.BitmapToString(bm))
        Assert.Equal(Color.FromArgb(0, 216, 0).ToArgb, Back.GetPixel(0, 1).ToArgb)
    End Sub

End Class
