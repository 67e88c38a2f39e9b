' Converts images between GDI+ Bitmap and WPF BitmapSource in both directions, renders visuals
' into bitmaps, saves a BitmapSource as JPEG, PNG or BMP, and loads image files without keeping
' them open. WPF objects belong to the thread of their dispatcher, so the conversion routines take
' a control or dispatcher and, when called from another thread, run the work there through the
' blocking Dispatcher.Invoke. The results are then frozen through FreezeAsync so they can be used
' from any thread. Bitmap to BitmapSource goes through a BMP-encoded MemoryStream that CopyStream
' duplicates and CreateBitmapSourceFromBitmap decodes. The reverse direction maps the pixel
' format, copies pixels straight into locked GDI+ memory and reorders 16-bit channels with
' SwapRedBlue16.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Drawing

Namespace TB.Imaging.WPF
Module modImaging

#Region "Declares"

    ''' <summary>
    ''' Platform call into GDI's DeleteObject, which releases a GDI handle such as an HBITMAP and
    ''' returns nonzero on success.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Public Function DeleteObject(ByVal hObject As IntPtr) As Integer
    End Function

#End Region

#Region "FREE Imaging"
    ''' <summary>
    ''' Signature used to re-run BitmapToWpfBitmapSource2012 on the control's dispatcher thread.
    ''' </summary>
    Private Delegate Function BitmapToWpfBitmapSourceDelegate(ByVal bm As System.Drawing.Bitmap, ByVal Control As DependencyObject,
                                                              ByVal Priority As DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource

    ''' <summary>
    ''' Signature used by FreezeAsync to call itself on the bitmap's owning thread.
    ''' </summary>
    Private Delegate Sub BitmapSourceDelegate(ByVal bmS As System.Windows.Media.Imaging.BitmapSource)

    ''' <summary>
    ''' Signature used to decode the BMP stream on the control's dispatcher thread.
    ''' </summary>
    Private Delegate Function CreateBitmapSourceFromBitmapDelegate(ByVal stream As IO.Stream) As System.Windows.Media.Imaging.BitmapSource

    Public Function ControlToImageSource(ByVal control As System.Windows.Media.Visual) As ImageSource

        ' The bounds cover the visual and all its descendants, so the snapshot includes children
        ' drawn outside the control's own layout box.
        Dim bounds__1 As Rect = VisualTreeHelper.GetDescendantBounds(control)

#Disable Warning BC42016 ' Zužujúce konverzie z typu "Double" na typ "Integer".
#Disable Warning BC42016 ' Zužujúce konverzie z typu "Double" na typ "Integer".
        ' Width and height are doubles narrowed to Integer by VB rounding, and the bitmap is fixed
        ' at 96 DPI, so one device-independent unit becomes one pixel.
        Dim r As New RenderTargetBitmap(bounds__1.Width, bounds__1.Height, 96, 96, PixelFormats.Pbgra32)
#Enable Warning BC42016 ' Zužujúce konverzie z typu "Double" na typ "Integer".
#Enable Warning BC42016 ' Zužujúce konverzie z typu "Double" na typ "Integer".
        Dim dv As New DrawingVisual()
        Using ctx As DrawingContext = dv.RenderOpen()
            ' Painting through a VisualBrush onto a rectangle at the origin maps the visual's
            ' content onto the bitmap starting at (0,0), even when its bounds start elsewhere.
            Dim vb As New VisualBrush(control)
            ctx.DrawRectangle(vb, Nothing, New Rect(New System.Windows.Point(), bounds__1.Size))
        End Using
        r.Render(dv)
        Return r
    End Function


    ''' <summary>
    ''' http://www.codeproject.com//Questions/89806/Saving-image-in-JPEG-in-WPF
    ''' </summary>
    Public Function SaveJpg(ByVal BitmapSource As BitmapSource, ByVal fi As IO.FileInfo, ByVal QualityPercent As Integer) As Boolean

        ' A Nothing source returns False before the file is opened or created.
        Dim RetVal As Boolean = False

        If (BitmapSource Is Nothing) Then
            Return False
        End If

        ' The stream is opened outside the Try, so an error opening the path reaches the caller.
        ' FileMode.Create empties any existing file first, so a failed encode can leave an empty
        ' or partial file behind.
        Dim fs As New IO.FileStream(fi.FullName, IO.FileMode.Create)
        Try

            Dim JpgEnc As New JpegBitmapEncoder
            JpgEnc.Frames.Add(BitmapFrame.Create(BitmapSource))
            ' JpegBitmapEncoder accepts 1 to 100; any other value throws, is swallowed below, and
            ' the function returns False.
            JpgEnc.QualityLevel = QualityPercent
            JpgEnc.Save(fs)

            RetVal = True


        Catch ex As Exception

        Finally
            fs.Close()
        End Try

        Return RetVal

    End Function


    ''' <summary>
    ''' True if all ok.
    ''' </summary>
    Public Function SavePng(ByVal BitmapSource As BitmapSource, ByVal fi As IO.FileInfo) As Boolean

        ' Same flow as SaveJpg, with the PNG encoder and no quality setting.
        Dim bRetVal As Boolean = False
        If (BitmapSource Is Nothing) Then
            Return False
        End If

        Dim fs As New IO.FileStream(fi.FullName, IO.FileMode.Create)
        Try

            Dim JpgPng As New PngBitmapEncoder
            JpgPng.Frames.Add(BitmapFrame.Create(BitmapSource))
            JpgPng.Save(fs)

            bRetVal = True

        Catch ex As Exception
        Finally
            fs.Close()
        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Return true if all ok.
    ''' </summary>
    Public Function SaveBmp(ByVal BitmapSource As BitmapSource, ByVal fi As IO.FileInfo) As Boolean

        ' Same flow as SavePng, writing an uncompressed BMP.
        Dim Result As Boolean = False
        If (BitmapSource Is Nothing) Then
            Return False
        End If

        Dim fs As New IO.FileStream(fi.FullName, IO.FileMode.Create)
        Try

            Dim Enc As New BmpBitmapEncoder
            Enc.Frames.Add(BitmapFrame.Create(BitmapSource))
            Enc.Save(fs)

            Result = True

        Catch ex As Exception
        Finally
            fs.Close()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' http://www.cs.ttu.ee/books/wpf/WPF.Images.ashx
    ''' </summary>
    Public Function LoadImageWithoutLock(ByVal fi As IO.FileInfo) As BitmapImage

        Dim bi As New BitmapImage
        Dim fs As FileStream = File.OpenRead(fi.FullName)

        Try
            bi.BeginInit()
            ' OnLoad makes EndInit decode the whole image into memory, which is why the stream can
            ' be closed straight after and the file is not held open.
            bi.CacheOption = BitmapCacheOption.OnLoad
            bi.StreamSource = fs
            bi.EndInit()
        Finally
            fs.Close()
            fs.Dispose()
        End Try

        Return bi

    End Function

    ''' <summary>
    ''' Convert a GDI+ Bitmap to a WPF BitmapSource. The result can be used in 
    ''' the Icon property of a Window or the Source property of an Image control. 
    ''' Or only save to harddisk.
    ''' 
    ''' Getting The Control to get DispatcherObject. http://www.codeproject.com/Articles/636551/All-you-need-to-know-about-WPF-Dispatcher-and-GUI
    ''' http://stackoverflow.com/questions/22290249/setting-image-source-from-a-non-ui-thread
    ''' From:
    ''' http://stackoverflow.com/questions/94456/load-a-wpf-bitmapimage-from-a-system-drawing-bitmap
    ''' </summary>
    ''' <param name="bmSrc">The bitmap.</param>
    ''' <returns>The equivalent BitmapSource.</returns>
    Public Function BitmapToWpfBitmapSource(ByVal bmSrc As System.Drawing.Bitmap, ByVal Control As FrameworkElement) As System.Windows.Media.Imaging.BitmapSource
        ' Uses Normal dispatcher priority; a FrameworkElement is a DependencyObject, so the
        ' three-argument overload below receives it.
        Return BitmapToWpfBitmapSource(bmSrc, Control, DispatcherPriority.Normal)
    End Function

    ''' <summary>
    ''' Keeps each single character that IsNumeric accepts and parses the result, for example "a1b2"
    ''' gives "12" and so 12. If nothing is kept, or the digits overflow Integer, TryParse fails and
    ''' 0 is returned. The loop counter i is reused as the parse output.
    ''' </summary>
    Private Function MyVal(ByVal S As String) As Integer
        Dim outp As String = ""
        Dim i As Integer
        For i = 0 To S.Length - 1
            If IsNumeric(S.Substring(i, 1)) Then
                outp &= S.Substring(i, 1)
            End If
        Next i

        If Integer.TryParse(outp, i) Then
            Return i
        End If
        Return 0
    End Function

    ''' <examples>
    ''' http://www.netomatix.com/OnlineViewerLive/DNN/Default.aspx?tabid=174
    ''' </examples>
    <Obsolete("*Not obsolet. But check 32Bit BGR convention. I can be wrong. 11.4.2014. Detected for IconGen2 Button generator.")> _
    Public Function BitmapToWpfBitmapSource2012(ByVal bm As System.Drawing.Bitmap, ByVal Control As DependencyObject, ByVal Priority As DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource

        If bm Is Nothing Then
            Return Nothing
        End If

        Dim FlipYAxis As Boolean

        ' When the caller is not on the control's thread, a clone is passed to a synchronous
        ' re-call on that thread; the clone is disposed once Invoke returns.
        If Control IsNot Nothing Then
            If Not Control.Dispatcher.CheckAccess() Then
                Using bmClone As System.Drawing.Bitmap = CType(bm.Clone(), System.Drawing.Bitmap)
                    Return CType(Control.Dispatcher.Invoke(New BitmapToWpfBitmapSourceDelegate(AddressOf BitmapToWpfBitmapSource2012), Priority, bmClone, Control, Priority), System.Windows.Media.Imaging.BitmapSource)
                End Using
            End If
        End If


        Dim bmp As WriteableBitmap = Nothing

        If bm IsNot Nothing Then
            Dim rect As System.Windows.Int32Rect = New System.Windows.Int32Rect(0, 0, bm.Width, bm.Height)

            ' The byte count per pixel selects the WPF format below; any count other than 3 or 4
            ' leaves Writebmp Nothing and the function returns Nothing.
            Dim bytesPerPixel As Integer = BytesInPixelFormat(bm)

            Dim Scan As Integer = GetScanline(bm)

            Dim Writebmp As WriteableBitmap = Nothing


            Select Case bytesPerPixel


                Case 3 'RGB                   


                    If (bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb) Then
                        Writebmp = New WriteableBitmap(rect.Width, rect.Height, 96.0, 96.0, PixelFormats.Bgr24, Nothing)
                    Else
                        Writebmp = New WriteableBitmap(rect.Width, rect.Height, 96.0, 96.0, PixelFormats.Bgr24, Nothing)
                    End If

                Case 4 'With Alpha

                    ' Straight ARGB maps to Bgra32; premultiplied ARGB and every other 4-byte
                    ' format are written as premultiplied Pbgra32.
                    If (bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb) Then
                        Writebmp = New WriteableBitmap(rect.Width, rect.Height, 96.0, 96.0, PixelFormats.Bgra32, Nothing)
                    ElseIf (bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb) Then
                        Writebmp = New WriteableBitmap(rect.Width, rect.Height, 96.0, 96.0, PixelFormats.Pbgra32, Nothing)
                    Else
                        Writebmp = New WriteableBitmap(rect.Width, rect.Height, 96.0, 96.0, PixelFormats.Pbgra32, Nothing)
                    End If

            End Select


            If (Writebmp IsNot Nothing) Then
                Dim bmBytes As Byte() = BitmapDataToArray(bm)

                If (FlipYAxis) Then
                    Array.Reverse(bmBytes)
                End If

                If (bmBytes IsNot Nothing) Then
                    ' Set pixels
                    Writebmp.WritePixels(rect, bmBytes, Writebmp.BackBufferStride, 0)
                End If

                bmp = Writebmp

            End If

        End If

        ' Freezing lets the returned bitmap be used from other threads; a Nothing result passes
        ' through unchanged.
        FreezeAsync(bmp)

        Return bmp

    End Function

    Public Function BitmapToWpfBitmapSource(ByVal bmSrc As System.Drawing.Bitmap, ByVal Control As DependencyObject, ByVal Priority As DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource

        Dim bmS As System.Windows.Media.Imaging.BitmapSource = Nothing

        Try
            If bmSrc Is Nothing Then
                Return Nothing
            End If

            ' Works on a clone so the caller's bitmap is never disposed here; the clone is
            ' disposed right after being encoded as BMP into memory.
            bmSrc = CType(bmSrc.Clone(), System.Drawing.Bitmap)

            Using ms As New MemoryStream()
                Try
                    bmSrc.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
                Finally
                    bmSrc.Dispose()
                End Try
                ' Rewinds so the decoder reads the encoded image from its first byte.
                ms.Seek(0, SeekOrigin.Begin)

                ' Without a control, or when already on its thread, the stream is decoded here;
                ' otherwise a copy is decoded on the control's thread so the WriteableBitmap is
                ' owned by that dispatcher.
                If Control IsNot Nothing AndAlso Not Control.Dispatcher.CheckAccess() Then
                    Dim CreateDelegate As New CreateBitmapSourceFromBitmapDelegate(AddressOf CreateBitmapSourceFromBitmap)
                    Dim msCopy As MemoryStream = Nothing
                    CopyStream(ms, msCopy)
                    Try
                        ' Invoke blocks until the delegate finishes on the dispatcher thread, so
                        ' the copy can be disposed immediately afterwards. Any result that is not
                        ' a BitmapSource, including Nothing, leaves bmS as Nothing.
                        Dim obj As Object = Control.Dispatcher.Invoke(CreateDelegate, Priority, msCopy)
                        msCopy.Dispose()
                        msCopy = Nothing
                        If TypeOf obj Is System.Windows.Media.Imaging.BitmapSource Then
                            bmS = CType(obj, System.Windows.Media.Imaging.BitmapSource)
                        End If
                    Catch ex As Exception
                        bmS = Nothing
                    End Try
                Else
                    bmS = CreateBitmapSourceFromBitmap(ms)
                End If

                FreezeAsync(bmS)
            End Using

        Catch ex As Exception
        End Try

        Return bmS

    End Function

    Private Sub CopyStream(ByVal input As MemoryStream, ByRef output As MemoryStream)
        ' A VB upper bound of 32767 gives a 32768-byte copy buffer.
        Dim buffer(32767) As Byte

        If input Is Nothing Then
            Return
        End If

        ' A Nothing or empty input returns early and leaves output as it was, so a Nothing output
        ' stays Nothing.
        If input.Length <= 0 Then
            Return
        End If

        If output Is Nothing Then
            ' A new output stream is created only when the caller passed Nothing; an existing
            ' stream is written at its current position.
            output = New MemoryStream(CInt(input.Length))
        End If

        ' The whole input is copied from its first byte, whatever its current position.
        If input.Position > 0 Then
            input.Seek(0, SeekOrigin.Begin)
        End If

        Do
            Dim read As Integer = input.Read(buffer, 0, buffer.Length)
            If read <= 0 Then
                Exit Do
            End If
            output.Write(buffer, 0, read)
        Loop

        ' The output is rewound so it can be read directly, as CreateBitmapSourceFromBitmap does.
        output.Seek(0, SeekOrigin.Begin)
    End Sub

    Private Sub FreezeAsync(ByVal bmS As System.Windows.Media.Imaging.BitmapSource)
        If bmS Is Nothing Then
            Return
        End If

        ' Freeze must run on the thread that owns the object, so from any other thread the method
        ' calls itself there through the blocking Invoke. On the owning thread an already frozen
        ' bitmap is left alone.
        If Not bmS.Dispatcher.CheckAccess() Then
            Dim FreezeDelegate As New BitmapSourceDelegate(AddressOf FreezeAsync)
            bmS.Dispatcher.Invoke(FreezeDelegate, bmS)
        ElseIf Not bmS.IsFrozen Then
            bmS.Freeze()
        End If
    End Sub

    Private Function CreateBitmapSourceFromBitmap(ByVal stream As IO.Stream) As System.Windows.Media.Imaging.BitmapSource
        Try
            ' PreservePixelFormat keeps the decoded format, and OnLoad reads all pixels now so the
            ' stream can be disposed after this returns.
            Dim decoder As BitmapDecoder = BitmapDecoder.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
            ' Single throws unless the stream holds exactly one frame; that error, like any decode
            ' error, becomes a Nothing result.
            Dim wb As New WriteableBitmap(decoder.Frames.Single())
            Return wb
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function WpfBitmapSourceToBitmap(ByVal source As BitmapSource, ByVal Control As DependencyObject) As System.Drawing.Bitmap
        ' Uses Normal priority and takes the dispatcher from the control.
        Return WpfBitmapSourceToBitmap(source, Control, System.Windows.Threading.DispatcherPriority.Normal)
    End Function

    Public Function WpfBitmapSourceToBitmap(ByVal source As BitmapSource, ByVal Priority As DispatcherPriority, ByVal Disp As Dispatcher) As System.Drawing.Bitmap

        If source Is Nothing Then
            Return Nothing
        End If

        Dim bm As System.Drawing.Bitmap = Nothing

        ' With no dispatcher, or when already on its thread, the conversion runs on the calling
        ' thread; otherwise it runs on the dispatcher's thread and Invoke blocks until the Bitmap
        ' is returned.
        If Disp IsNot Nothing Then

            If Not Disp.CheckAccess() Then
                bm = CType(Disp.Invoke(New Func(Of BitmapSource, System.Drawing.Bitmap)(AddressOf WpfBitmapSourceToBitmapLocalThread), Priority, source), System.Drawing.Bitmap)
            Else
                bm = WpfBitmapSourceToBitmapLocalThread(source)
            End If


        Else
            bm = WpfBitmapSourceToBitmapLocalThread(source)
        End If

        Return bm

    End Function

    Public Function WpfBitmapSourceToBitmap(ByVal source As BitmapSource, ByVal Control As DependencyObject, ByVal Priority As DispatcherPriority) As System.Drawing.Bitmap
        ' A Nothing control means no dispatcher, so the conversion runs on the calling thread.
        If (Control IsNot Nothing) Then
            Return WpfBitmapSourceToBitmap(source, Priority, Control.Dispatcher)
        End If
        Return WpfBitmapSourceToBitmap(source, Priority, Nothing)
    End Function

    Private Function WpfBitmapSourceToBitmapLocalThread(ByVal source As BitmapSource) As System.Drawing.Bitmap

        Dim pf As System.Drawing.Imaging.PixelFormat

        ' For the Bgr formats, WPF's byte order matches the GDI+ Rgb formats, so those copy
        ' unchanged. Unlisted formats are converted to Bgra32 first.
        Select Case source.Format
            Case PixelFormats.Bgr24
                pf = System.Drawing.Imaging.PixelFormat.Format24bppRgb
            Case PixelFormats.Bgr32
                pf = System.Drawing.Imaging.PixelFormat.Format32bppRgb
            Case PixelFormats.Bgra32
                pf = System.Drawing.Imaging.PixelFormat.Format32bppArgb
            Case PixelFormats.Pbgra32
                pf = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
            Case PixelFormats.Bgr555
                pf = System.Drawing.Imaging.PixelFormat.Format16bppRgb555
            Case PixelFormats.Bgr565
                pf = System.Drawing.Imaging.PixelFormat.Format16bppRgb565
            Case PixelFormats.Rgb48
                pf = System.Drawing.Imaging.PixelFormat.Format48bppRgb
            Case PixelFormats.Rgba64
                pf = System.Drawing.Imaging.PixelFormat.Format64bppArgb
            Case Else
                ' Reassigning source means the later format checks see Bgra32, so the channel swap
                ' is skipped for converted images.
                source = New FormatConvertedBitmap(source, PixelFormats.Bgra32, Nothing, 0)
                pf = System.Drawing.Imaging.PixelFormat.Format32bppArgb
        End Select


        ' The GDI+ bitmap takes the source's pixel size and the mapped format, so both sides use
        ' the same bytes per pixel.
        Dim bm As New System.Drawing.Bitmap(source.PixelWidth, source.PixelHeight, pf)


        ' Lock the bitmap's bits.  
        Dim rect As New System.Drawing.Rectangle(System.Drawing.Point.Empty, bm.Size)
        ' WriteOnly is enough because every pixel is overwritten by CopyPixels.
        Dim bmpData As System.Drawing.Imaging.BitmapData = bm.LockBits(rect, System.Drawing.Imaging.ImageLockMode.WriteOnly, pf)

        ' Get the address of the first line.
        Dim ptr As IntPtr = bmpData.Scan0

        ' copy the Wpf ImageData into our Bitmap
        source.CopyPixels(System.Windows.Int32Rect.Empty, ptr, bmpData.Height * bmpData.Stride, bmpData.Stride)

        ' Rgb48 and Rgba64 store R first; GDI+ stores B first.
        If source.Format = PixelFormats.Rgb48 Then
            ' 6 bytes per pixel for three 16-bit channels, 8 for four.
            SwapRedBlue16(ptr, bmpData.Width, bmpData.Height, bmpData.Stride, 6)
        ElseIf source.Format = PixelFormats.Rgba64 Then
            SwapRedBlue16(ptr, bmpData.Width, bmpData.Height, bmpData.Stride, 8)
        End If

        ' Unlock the bits.
        bm.UnlockBits(bmpData)

        Return bm

    End Function

    ''' <summary>
    ''' Swaps the 16-bit value at byte offsets 0-1 of each pixel with the one at 4-5, so R0 R1 G0 G1
    ''' B0 B1 becomes B0 B1 G0 G1 R0 R1. A fourth 16-bit channel at bytes 6-7 is left in place.
    ''' </summary>
    Private Sub SwapRedBlue16(ByVal ptr As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer, ByVal bytesPerPixel As Integer)
        ' Each row is copied into this managed buffer, changed, and written back, because
        ' unmanaged memory cannot be indexed directly as a Byte array.
        Dim row(stride - 1) As Byte
        For y As Integer = 0 To height - 1
            Dim rowPtr As IntPtr = IntPtr.Add(ptr, y * stride)
            Marshal.Copy(rowPtr, row, 0, stride)
            ' Only the first width pixels are touched; padding bytes at the end of the row are
            ' copied back unchanged.
            For x As Integer = 0 To width - 1
                Dim i As Integer = x * bytesPerPixel
                Dim b0 As Byte = row(i)
                Dim b1 As Byte = row(i + 1)
                row(i) = row(i + 4)
                row(i + 1) = row(i + 5)
                row(i + 4) = b0
                row(i + 5) = b1
            Next x
            Marshal.Copy(row, 0, rowPtr, stride)
        Next y
    End Sub

#End Region

End Module
End Namespace
