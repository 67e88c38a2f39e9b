' Converts images between GDI+ bitmaps and WPF bitmap sources, renders a WPF visual into a bitmap,
' and saves or loads image files. A conversion that takes a control or dispatcher checks whether
' the caller is on that dispatcher's thread. If not, it reruns the work there through a blocking
' Dispatcher.Invoke. Both Bitmap-to-WPF conversions hand over a copy of their input and pass their
' result through FreezeAsync, so other threads can read it. The save functions and the
' stream-based conversion catch exceptions and report them only as False or Nothing.
Imports System.IO
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports System.Windows.Media

Namespace TB.Imaging.WPF

Public Module modImaging

    Public Declare Function DeleteObject Lib "gdi32.dll" Alias "DeleteObject" (ByVal hObject As System.IntPtr) As Integer

#Region "WPF ImageSourcec from WinForms Control"
    ''' <summary>'*Part of the control must be visible. Especially top-left corner.
    '''</summary>
    '''<remarks> Parent control must be visible.</remarks>
    Public Function ControlToImageSource(control As System.Windows.Media.Visual) As System.Windows.Media.ImageSource
        ' get the position and size of the control
        Dim rect = System.Windows.Media.VisualTreeHelper.GetDescendantBounds(control)

        ' render the desktop
        Dim rtb = New System.Windows.Media.Imaging.RenderTargetBitmap(rect.Width, rect.Height, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)

        ' The bitmap is sized from the control's descendant bounds at 96 DPI, one pixel per
        ' device-independent unit. Painting the control through a VisualBrush into a rectangle at
        ' (0,0) puts it at the bitmap origin, whatever offset its bounds carry.
        Dim dv = New System.Windows.Media.DrawingVisual()

        Using ctx = dv.RenderOpen()
            Dim vb = New System.Windows.Media.VisualBrush(control)
            ctx.DrawRectangle(vb, Nothing, New System.Windows.Rect(New System.Windows.Point(), rect.Size))
        End Using

        rtb.Render(dv)

        Return rtb
    End Function
#End Region

#Region "Save BitmapSource"

    ''' <summary>
    ''' A Nothing source returns False before the file is touched. Otherwise FileMode.Create creates
    ''' or overwrites the file, and the Finally closes it whether or not encoding succeeded.
    ''' QualityLevel accepts 1 to 100; a value outside that range throws, and the function returns
    ''' False.
    ''' </summary>
    Public Function SaveJpg(BitmapSource As BitmapSource, fi As FileInfo, QualityPercent As Integer) As Boolean
        SaveJpg = False
        If BitmapSource Is Nothing Then Exit Function
        Dim fst = New System.IO.FileStream(fi.FullName, IO.FileMode.Create)
        Try
            Dim encoder = New System.Windows.Media.Imaging.JpegBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(BitmapSource))
            encoder.QualityLevel = QualityPercent
            encoder.Save(fst)
            SaveJpg = True
        Catch ex As Exception
        Finally
            fst.Close()
        End Try

    End Function


    ''' <summary>
    ''' Same flow as SaveJpg, with the PNG encoder and no quality setting.
    ''' </summary>
    Public Function SavePng(BitmapSource As BitmapSource, fi As FileInfo) As Boolean
        SavePng = False
        If BitmapSource Is Nothing Then Exit Function
        Dim fst = New System.IO.FileStream(fi.FullName, IO.FileMode.Create)
        Try
            Dim encoder = New System.Windows.Media.Imaging.PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(BitmapSource))
            encoder.Save(fst)
            SavePng = True
        Catch ex As Exception
        Finally
            fst.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same flow as SaveJpg, with the BMP encoder.
    ''' </summary>
    Public Function SaveBmp(BitmapSource As BitmapSource, fi As FileInfo) As Boolean
        SaveBmp = False
        If BitmapSource Is Nothing Then Exit Function
        Dim fst = New System.IO.FileStream(fi.FullName, IO.FileMode.Create)
        Try
            Dim encoder = New System.Windows.Media.Imaging.BmpBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(BitmapSource))
            encoder.Save(fst)
            SaveBmp = True
        Catch ex As Exception
        Finally
            fst.Close()
        End Try

    End Function

    ''' <summary>
    ''' OnLoad caching makes EndInit decode the whole stream at once. The file can therefore be
    ''' closed right away and stays unlocked while the image is in use. A missing file makes
    ''' OpenRead throw before the Try, and that exception reaches the caller.
    ''' </summary>
    Public Function LoadImageWithoutLock(fi As FileInfo) As BitmapImage
        LoadImageWithoutLock = New System.Windows.Media.Imaging.BitmapImage
        Dim fs = System.IO.File.OpenRead(fi.FullName)
        Try
            LoadImageWithoutLock.BeginInit()
            LoadImageWithoutLock.CacheOption = BitmapCacheOption.OnLoad
            LoadImageWithoutLock.StreamSource = fs
            LoadImageWithoutLock.EndInit()
        Finally
            fs.Close()
            fs.Dispose()
        End Try

    End Function
#End Region


    ''' <summary>
    ''' Lets FreezeAsync call itself on the bitmap's dispatcher.
    ''' </summary>
    Private Delegate Sub BitmapSourceDelegate(bmS As BitmapSource)




#Region "Bitmap to BitmapSource for WPF, Imaging"
    Private Delegate Function BitmapToWpfBitmapSourceDelegate(bm As System.Drawing.Bitmap, Control As System.Windows.DependencyObject, Priority As System.Windows.Threading.DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource

    ''' <summary>
    ''' Lets CreateBitmapSourceFromBitmap run on the control's thread through Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Function CreateBitmapSourceFromBitmapDelegate(stream As System.IO.Stream) As System.Windows.Media.Imaging.BitmapSource

    ''' <summary>
    ''' Runs the stream-based conversion at Normal dispatcher priority.
    ''' </summary>
    Public Function BitmapToWpfBitmapSource(bmSrc As System.Drawing.Bitmap, Control As System.Windows.FrameworkElement) As System.Windows.Media.Imaging.BitmapSource
        Return BitmapToWpfBitmapSource(bmSrc, Control, System.Windows.Threading.DispatcherPriority.Normal)
    End Function

    Private Function MyVal(S As String) As Integer
        Dim SRet As String = ""
        Dim I As Integer
        For I = 0 To S.Length - 1
            If IsNumeric(S.Substring(I, 1)) Then SRet &= S.Substring(I, 1)
        Next

        If Integer.TryParse(SRet, I) Then Return I
        Return 0
    End Function

    ''' <summary>
    ''' Copies raw pixels into a WriteableBitmap instead of going through a BMP stream. A byte count
    ''' of 3 from BytesInPixelFormat gives Bgr24, and 4 gives Pbgra32, whatever the exact GDI+
    ''' format. Any other count leaves bmw as Nothing, so the result is Nothing.
    ''' </summary>
    <Obsolete("*Not obsolet. But check 32Bit BGR convention. I can be wrong. 11.4.2014. Detected for IconGen2 Button generator.")>
    Public Function BitmapToWpfBitmapSource2012(bm As System.Drawing.Bitmap, Control As System.Windows.DependencyObject,
                                               Priority As System.Windows.Threading.DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource
        If bm Is Nothing Then Return Nothing
        ' Off the control's thread, a clone of the bitmap is passed to this same function through
        ' a blocking Invoke. The work and the returned bitmap then belong to that thread.
        If Control IsNot Nothing AndAlso Not Control.Dispatcher.CheckAccess Then
            Using bmClone As System.Drawing.Bitmap = bm.Clone
                Return Control.Dispatcher.Invoke(New BitmapToWpfBitmapSourceDelegate(AddressOf BitmapToWpfBitmapSource2012), Priority, bmClone, Control, Priority)
            End Using
        End If
        Dim Result As System.Windows.Media.Imaging.WriteableBitmap = Nothing

        If bm IsNot Nothing Then
            Dim Rect = New Windows.Int32Rect(0, 0, bm.Width, bm.Height)
            Dim BytesPerPixel = MAINInterface.TB.Imaging.modImaging.BytesInPixelFormat(bm)
            Dim ScanLine As Integer = MAINInterface.TB.Imaging.modImaging.GetScanline(bm)
            Dim bmw As System.Windows.Media.Imaging.WriteableBitmap = Nothing
            Select Case (BytesPerPixel)
                Case 3
                    If bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb Then
                        bmw = New WriteableBitmap(Rect.Width, Rect.Height, 96, 96, PixelFormats.Bgr24, Nothing)
                    Else
                        bmw = New WriteableBitmap(Rect.Width, Rect.Height, 96, 96, PixelFormats.Bgr24, Nothing)
                    End If
                Case 4
                    If bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb Then
                        bmw = New WriteableBitmap(Rect.Width, Rect.Height, 96, 96, PixelFormats.Pbgra32, Nothing)
                    ElseIf bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb Then
                        bmw = New WriteableBitmap(Rect.Width, Rect.Height, 96, 96, PixelFormats.Pbgra32, Nothing)
                    Else
                        bmw = New WriteableBitmap(Rect.Width, Rect.Height, 96, 96, PixelFormats.Pbgra32, Nothing)
                    End If
            End Select
            If bmw IsNot Nothing Then
                Dim Data() As Byte = MAINInterface.TB.Imaging.modImaging.BitmapDataToArray(bm)
                Dim Is32bpp As Boolean
                If Is32bpp Then Array.Reverse(Data)
                ' WritePixels is given the WriteableBitmap's own back-buffer stride as the source
                ' stride, so the array must be laid out with that row length.
                If Data IsNot Nothing Then bmw.WritePixels(Rect, Data, bmw.BackBufferStride, 0)
                Result = bmw
            End If
        End If
        FreezeAsync(Result)


        Return Result

    End Function

    ''' <summary>
    ''' Works on a clone, so the Using blocks dispose only the copy and never the caller's bitmap.
    ''' The clone is saved as BMP into memory and rewound, then decoded by
    ''' CreateBitmapSourceFromBitmap. When the control belongs to another thread, the decoding runs
    ''' on that thread from a separate copy of the stream. Any exception gives Nothing.
    ''' </summary>
    Public Function BitmapToWpfBitmapSource(bmSrc As System.Drawing.Bitmap, Control As System.Windows.DependencyObject, Priority As System.Windows.Threading.DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource
        Dim Result As System.Windows.Media.Imaging.BitmapSource = Nothing
        Try
            If bmSrc Is Nothing Then Return Nothing
            bmSrc = bmSrc.Clone
            Using bmSrc
            Using stream = New System.IO.MemoryStream()
                ' Save to a memory stream...
                bmSrc.Save(stream,
                System.Drawing.Imaging.ImageFormat.Bmp)
                ' Rewind the stream...
                stream.Seek(0,
                SeekOrigin.Begin)

                ' Tell the WPF image to use this stream...
                If Control IsNot Nothing AndAlso Not Control.Dispatcher.CheckAccess Then
                    Dim D As CreateBitmapSourceFromBitmapDelegate = AddressOf CreateBitmapSourceFromBitmap
                    Dim cloneStream As MemoryStream = Nothing
                    ' CopyStream rewinds the copy, and it is disposed once Invoke returns; the
                    ' returned object is kept only if it is a BitmapSource.
                    CopyStream(stream, cloneStream)
                    Try

                        Dim RetObj = Control.Dispatcher.Invoke(D, Priority, cloneStream)
                        cloneStream.Dispose()
                        cloneStream = Nothing
                        If TypeOf RetObj Is BitmapSource Then
                            Result = RetObj
                        End If

                    Catch ex As Exception
                        Result = Nothing
                    End Try
                Else
                    Result = CreateBitmapSourceFromBitmap(stream)
                End If
                ' Freezing lets threads other than the decoding one read the result.
                FreezeAsync(Result)
            End Using
            End Using
        Catch ex As Exception
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Copies input from its start into output in 32 KB chunks, then rewinds output to position 0,
    ''' ready to read. Input that is Nothing or empty leaves output as passed, so a Nothing output
    ''' stays Nothing. A Nothing output is otherwise created with capacity equal to the input
    ''' length.
    ''' </summary>
    Private Sub CopyStream(input As MemoryStream, ByRef output As MemoryStream)
        Dim buffer(32767) As Byte
        Dim read As Integer

        If input Is Nothing Then Exit Sub
        If input.Length <= 0 Then Exit Sub
        If output Is Nothing Then output = New MemoryStream(input.Length)
        If input.Position > 0 Then input.Seek(0, IO.SeekOrigin.Begin)

        Do
            read = input.Read(buffer, 0, buffer.Length)
            If read <= 0 Then Exit Do
            output.Write(buffer, 0, read)
        Loop
        output.Seek(0, IO.SeekOrigin.Begin)

    End Sub


    ''' <summary>
    ''' Off the bitmap's own thread, the method calls itself through a blocking Dispatcher.Invoke,
    ''' so it returns only after the freeze is done. Nothing is ignored, and an already frozen
    ''' bitmap is left as is.
    ''' </summary>
    Private Sub FreezeAsync(bmS As BitmapSource)
        If bmS Is Nothing Then Exit Sub
        If Not bmS.Dispatcher.CheckAccess Then
            Dim Del As BitmapSourceDelegate = AddressOf FreezeAsync
            bmS.Dispatcher.Invoke(Del, bmS)
        Else
            If Not bmS.IsFrozen Then bmS.Freeze()
        End If
    End Sub

    ''' <summary>
    ''' PreservePixelFormat keeps the format stored in the stream. OnLoad decodes all pixels now, so
    ''' the stream may be disposed once this returns. Single needs exactly one frame; a stream with
    ''' no frame, or one that cannot be decoded, throws inside the Try and gives Nothing.
    ''' </summary>
    Private Function CreateBitmapSourceFromBitmap(stream As System.IO.Stream) As System.Windows.Media.Imaging.BitmapSource
        Try
            Dim BD = System.Windows.Media.Imaging.BitmapDecoder.Create(stream, System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad)
            Return New System.Windows.Media.Imaging.WriteableBitmap(Linq.Enumerable.Single(BD.Frames))
        Catch ex As Exception

        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' ' Copy to a bitmap Manipulate the bitmap
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WpfBitmapSourceToBitmap(source As BitmapSource, Control As System.Windows.DependencyObject) As System.Drawing.Bitmap
        ' Uses Normal dispatcher priority.
        Return WpfBitmapSourceToBitmap(source, Control, System.Windows.Threading.DispatcherPriority.Normal)
    End Function


    ''' <summary>
    ''' ' Copy to a bitmap Manipulate the bitmap
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WpfBitmapSourceToBitmap(source As BitmapSource, Priority As System.Windows.Threading.DispatcherPriority, Disp As System.Windows.Threading.Dispatcher) As System.Drawing.Bitmap
        If source Is Nothing Then Return Nothing
        Dim Result As System.Drawing.Bitmap = Nothing
        ' An unfrozen source can be read only on its dispatcher's thread. With a foreign
        ' dispatcher, the conversion runs there through a blocking Invoke; with none, it runs on
        ' the calling thread.
        If Disp IsNot Nothing AndAlso Not Disp.CheckAccess Then
            Return Disp.Invoke(New Func(Of BitmapSource, System.Drawing.Bitmap)(AddressOf WpfBitmapSourceToBitmapLocalThread), Priority, source)
        End If
        Result = WpfBitmapSourceToBitmapLocalThread(source)
        Return Result

    End Function
    Public Function WpfBitmapSourceToBitmap(source As BitmapSource, Control As System.Windows.DependencyObject, Priority As System.Windows.Threading.DispatcherPriority) As System.Drawing.Bitmap
        ' Passes the control's dispatcher, or Nothing so the conversion runs on the calling
        ' thread.
        If Control IsNot Nothing Then
            Return WpfBitmapSourceToBitmap(source, Priority, Control.Dispatcher)
        Else
            Return WpfBitmapSourceToBitmap(source, Priority, Nothing)
        End If
    End Function


    ''' <summary>
    ''' ' Copy to a bitmap Manipulate the bitmap
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WpfBitmapSourceToBitmapLocalThread(source As BitmapSource) As System.Drawing.Bitmap
        ' Maps each WPF format to the GDI+ format with the same bits per pixel, so pixels can be
        ' copied byte for byte. For example, WPF Bgr24 and GDI+ Format24bppRgb both store blue,
        ' green, red in memory. Formats not listed leave PxFormat at its default value.
        Dim PxFormat As System.Drawing.Imaging.PixelFormat
        Select Case source.Format
            Case Windows.Media.PixelFormats.Bgr24
                PxFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb
            Case Windows.Media.PixelFormats.Bgr32
                PxFormat = System.Drawing.Imaging.PixelFormat.Format32bppRgb
            Case Windows.Media.PixelFormats.Bgra32
                PxFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb
            Case Windows.Media.PixelFormats.Pbgra32
                PxFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
            Case Windows.Media.PixelFormats.Bgr555
                PxFormat = System.Drawing.Imaging.PixelFormat.Format16bppRgb555
            Case Windows.Media.PixelFormats.Bgr565
                PxFormat = System.Drawing.Imaging.PixelFormat.Format16bppRgb565
            Case Windows.Media.PixelFormats.Rgb48
                PxFormat = System.Drawing.Imaging.PixelFormat.Format48bppRgb
            Case Windows.Media.PixelFormats.Rgba64
                PxFormat = System.Drawing.Imaging.PixelFormat.Format64bppArgb
        End Select
        Dim Result As New System.Drawing.Bitmap(source.PixelWidth, source.PixelHeight, PxFormat)
        Dim DataB As System.Drawing.Imaging.BitmapData = Result.LockBits(New System.Drawing.Rectangle(System.Drawing.Point.Empty, Result.Size),
                                                                System.Drawing.Imaging.ImageLockMode.WriteOnly, PxFormat)
        ' Int32Rect.Empty copies the whole source straight into the locked memory of Height times
        ' Stride bytes. Passing the GDI+ stride, which is padded to a multiple of 4, puts each row
        ' where GDI+ expects it. For example, 10 pixels of Bgr24 are 30 bytes within a 32-byte
        ' stride.
        source.CopyPixels(Windows.Int32Rect.Empty, DataB.Scan0, DataB.Height * DataB.Stride, DataB.Stride)
        ' The 48- and 64-bit WPF layouts put red first. The first and third 16-bit channels are
        ' therefore swapped so red and blue land where GDI+ reads them.
        If PxFormat = System.Drawing.Imaging.PixelFormat.Format48bppRgb Then SwapRedBlue16(DataB, 6)
        If PxFormat = System.Drawing.Imaging.PixelFormat.Format64bppArgb Then SwapRedBlue16(DataB, 8)
        ' UnlockBits commits the written pixels to the bitmap and must come before the bitmap is
        ' used.
        Result.UnlockBits(DataB)

        Return Result

    End Function

    ''' <summary>
    ''' Swaps the first and third 16-bit channels of each pixel in place.
    ''' </summary>
    Private Sub SwapRedBlue16(DataB As System.Drawing.Imaging.BitmapData, PixelBytes As Integer)
        ' Works row by row through a managed buffer one stride long. Only Width times PixelBytes
        ' bytes of each row are touched, so row padding stays unchanged.
        Dim Row(DataB.Stride - 1) As Byte
        Dim T As Byte
        For Y As Integer = 0 To DataB.Height - 1
            Dim RowPtr As IntPtr = IntPtr.Add(DataB.Scan0, Y * DataB.Stride)
            System.Runtime.InteropServices.Marshal.Copy(RowPtr, Row, 0, Row.Length)
            For P As Integer = 0 To DataB.Width * PixelBytes - 1 Step PixelBytes
                ' Bytes P and P+1 hold the first 16-bit channel, and P+4 and P+5 hold the third.
                ' With PixelBytes 8, the alpha bytes P+6 and P+7 stay put. For example, channels
                ' (100, 200, 300) become (300, 200, 100).
                T = Row(P) : Row(P) = Row(P + 4) : Row(P + 4) = T
                T = Row(P + 1) : Row(P + 1) = Row(P + 5) : Row(P + 5) = T
            Next
            System.Runtime.InteropServices.Marshal.Copy(Row, 0, RowPtr, Row.Length)
        Next
    End Sub
#End Region

End Module


End Namespace
