''' <summary>
''' The filters lock the bitmap as 24bpp, so a 32bpp bitmap must be walked 3 bytes a pixel.
''' </summary>
Public Class BitmapFilterTests

    <Fact>
    Public Sub Invert_Of32bppBitmap_InvertsEveryPixel()
        Using bm As New System.Drawing.Bitmap(2, 1, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            bm.SetPixel(0, 0, System.Drawing.Color.FromArgb(10, 20, 30))
            bm.SetPixel(1, 0, System.Drawing.Color.FromArgb(40, 50, 60))
            TB.Imaging.Packages.MatrixReplacements.BitmapFilter.Invert(bm)
            Assert.Equal(System.Drawing.Color.FromArgb(245, 235, 225).ToArgb, bm.GetPixel(0, 0).ToArgb)
            Assert.Equal(System.Drawing.Color.FromArgb(215, 205, 195).ToArgb, bm.GetPixel(1, 0).ToArgb)
        End Using
    End Sub
End Class
