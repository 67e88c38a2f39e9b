''' <summary>
''' The toolbox imaging (modImaging): memory that a bitmap or
''' ImageMemoryIntPtr uses without copying keeps its pixels after a garbage collection moves or
''' frees managed arrays. The pointers and arrays are kept in fields, not on the stack, since
''' Mono does not move objects the stack still points at.
''' </summary>
Public Class ImagingPinningTests

    Private Info As MAINInterface.TB.Imaging.modImaging.ImageDataInfoStructure
    Private Expected As Byte()
    Private Data As Byte()
    Private Bm As Bitmap

    ''' <summary>Collects, then fills freed and moved-from memory with other arrays.</summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function CollectAndReuseMemory() As List(Of Byte())
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Dim junk As New List(Of Byte())
        For i As Integer = 1 To 300000
            Dim a(47) As Byte
            For j As Integer = 0 To a.Length - 1 : a(j) = 255 : Next
            junk.Add(a)
        Next
        Return junk
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub ConvertBitmapToStructure()
        Dim source As New Bitmap(4, 4, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        For y As Integer = 0 To 3
            For x As Integer = 0 To 3 : source.SetPixel(x, y, Color.FromArgb(10, 20, 30)) : Next
        Next
        Expected = MAINInterface.TB.Imaging.modImaging.BitmapDataToArray(source, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Info = MAINInterface.TB.Imaging.modImaging.Bitmap_To_ImageDataInfoStructure(source)
    End Sub

    <Fact>
    Public Sub ImageDataInfoStructurePointerKeepsThePixelsAfterACollection()
        ConvertBitmapToStructure()
        Dim junk = CollectAndReuseMemory()

        Dim pixels(Info.ImageDataByteLenght - 1) As Byte
        System.Runtime.InteropServices.Marshal.Copy(Info.ImageMemoryIntPtr, pixels, 0, pixels.Length)

        Assert.Equal(Expected, pixels)
        GC.KeepAlive(junk)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub WrapArrayWithoutCopy()
        ' 4 x 4 pixels at 32 bpp: 16 bytes a row, every byte 100.
        Data = New Byte(63) {}
        For j As Integer = 0 To Data.Length - 1 : Data(j) = 100 : Next
        Bm = MAINInterface.TB.Imaging.modImaging.ArrayToBitmapData(Data, New Size(4, 4), System.Drawing.Imaging.PixelFormat.Format32bppArgb, 16, False)
    End Sub

    <Fact>
    Public Sub BitmapOnAnArrayWithoutCopyKeepsItsPixelsAfterACollection()
        WrapArrayWithoutCopy()
        Dim junk = CollectAndReuseMemory()

        Assert.Equal(Color.FromArgb(100, 100, 100, 100).ToArgb, Bm.GetPixel(3, 3).ToArgb)
        GC.KeepAlive(junk)
    End Sub

End Class
