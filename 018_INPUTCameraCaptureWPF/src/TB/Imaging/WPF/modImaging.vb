' Converts images between WPF and System.Drawing and saves or loads WPF bitmaps. It also renders a
' visual into a bitmap. Conversions that may start off the UI thread check the dispatcher of a
' given control, bitmap or dispatcher, and marshal the work with a synchronous Invoke so the new
' WPF bitmap is owned by that dispatcher's thread. Results are then frozen through FreezeAsync so
' other threads can read them. The private delegates at the end exist only to carry these Invoke
' calls. Most errors are swallowed, and callers receive False or Nothing.
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace TB.Imaging.WPF
Module modImaging

    ''' <summary>
    ''' Renders any visual into a 96 DPI Pbgra32 bitmap, so one device-independent unit becomes one
    ''' pixel; content spanning 200 x 100 units gives a 200 x 100 pixel image.
    ''' </summary>
    Public Function ControlToImageSource(ByVal control As System.Windows.Media.Visual) As System.Windows.Media.ImageSource
      Dim bounds As System.Windows.Rect = System.Windows.Media.VisualTreeHelper.GetDescendantBounds(control)
      Dim renderTarget As System.Windows.Media.Imaging.RenderTargetBitmap = New System.Windows.Media.Imaging.RenderTargetBitmap(CInt(bounds.Width), CInt(bounds.Height), 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
      Dim visual As System.Windows.Media.DrawingVisual = New System.Windows.Media.DrawingVisual()

      ' Drawing through a VisualBrush into a rectangle at the origin maps the descendant bounds
      ' onto the target, so content whose bounds start away from (0,0) is still captured from its
      ' top-left corner.
      Using context As System.Windows.Media.DrawingContext = visual.RenderOpen()
        Dim visualBrush As System.Windows.Media.VisualBrush = New System.Windows.Media.VisualBrush(control)
        context.DrawRectangle(visualBrush, Nothing, New System.Windows.Rect(New System.Windows.Point(), bounds.Size))
      End Using

      ' Render needs the DrawingContext to be closed first, which is why it comes after the Using
      ' block ends.
      renderTarget.Render(visual)
      Return renderTarget
    End Function

#Region " ░░░░░ SAVE / LOAD WPF BITMAPSOURCE ░░░░░ "

    ''' <summary>
    ''' Save WPF BITMAPSOURCE as JPEG file
    ''' </summary>
    ''' <param name="BitmapSource">Image to save</param>
    ''' <param name="fi">Target file</param>
    ''' <param name="QualityPercent">JPEG quality level</param>
    ''' <returns>True when the file was written</returns>
    Public Function SaveJpg(ByVal BitmapSource As System.Windows.Media.Imaging.BitmapSource, ByVal fi As IO.FileInfo, ByVal QualityPercent As Integer) As Boolean
      ' Opening the file happens before the Try, so a failure to create the file reaches the
      ' caller as an exception, while encoder failures only make the function return False.
      Dim ret As Boolean = False
      If BitmapSource Is Nothing Then Return False
      Dim fileStream As New System.IO.FileStream(fi.FullName, IO.FileMode.Create)
      Try
        Try
          Dim enc As New System.Windows.Media.Imaging.JpegBitmapEncoder()
          enc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(BitmapSource))
          ' WPF's JPEG QualityLevel accepts 1 to 100; a value outside that range throws inside the
          ' inner Try, and the function then returns False.
          enc.QualityLevel = QualityPercent
          enc.Save(fileStream)
          ret = True
        Catch ex As Exception
        End Try
      Finally
        fileStream.Close()
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Works the same way as SaveJpg but with the PNG encoder, which has no quality setting.
    ''' </summary>
    Public Function SavePng(ByVal BitmapSource As System.Windows.Media.Imaging.BitmapSource, ByVal fi As IO.FileInfo) As Boolean
      Dim ret As Boolean = False
      If BitmapSource Is Nothing Then Return False
      Dim fileStream As New System.IO.FileStream(fi.FullName, IO.FileMode.Create)
      Try
        Try
          Dim enc As New System.Windows.Media.Imaging.PngBitmapEncoder()
          enc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(BitmapSource))
          enc.Save(fileStream)
          ret = True
        Catch ex As Exception
        End Try
      Finally
        fileStream.Close()
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Works the same way as SavePng but writes an uncompressed BMP.
    ''' </summary>
    Public Function SaveBmp(ByVal BitmapSource As System.Windows.Media.Imaging.BitmapSource, ByVal fi As IO.FileInfo) As Boolean
      Dim ret As Boolean = False
      If BitmapSource Is Nothing Then Return False
      Dim fileStream As New System.IO.FileStream(fi.FullName, IO.FileMode.Create)
      Try
        Try
          Dim enc As New System.Windows.Media.Imaging.BmpBitmapEncoder()
          enc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(BitmapSource))
          enc.Save(fileStream)
          ret = True
        Catch ex As Exception
        End Try
      Finally
        fileStream.Close()
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Loads an image fully into memory so the file is not held open afterwards.
    ''' </summary>
    Public Function LoadImageWithoutLock(ByVal fi As System.IO.FileInfo) As System.Windows.Media.Imaging.BitmapImage
      Dim ImgB As New System.Windows.Media.Imaging.BitmapImage
      Dim fs As System.IO.FileStream = System.IO.File.OpenRead(fi.FullName)
      Try
        ImgB.BeginInit()
        ' OnLoad makes EndInit decode all pixels at once, which is what allows the stream to be
        ' closed in the Finally block without breaking the returned image.
        ImgB.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        ImgB.StreamSource = fs
        ImgB.EndInit()
      Finally
        fs.Close()
        fs.Dispose()
      End Try
      Return ImgB
    End Function

#End Region

#Region " ░░░░░ CONVERT DRAWING BITMAP TO WPF BITMAPSOURCE ░░░░░ "

    <Obsolete("*Not obsolet. But check 32Bit BGR convention. I can be wrong. 11.4.2014. Detected for IconGen2 Button generator.")>
    Public Function BitmapToWpfBitmapSource2012(bm As Bitmap, Control As System.Windows.DependencyObject, Priority As System.Windows.Threading.DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource
      If bm Is Nothing Then Return Nothing

      ' When called from a thread that does not own Control, the call re-enters itself on the
      ' control's dispatcher with a clone of the bitmap; Invoke waits, so the clone is disposed
      ' only after the conversion has finished.
      If Control IsNot Nothing Then
        If Control.Dispatcher.CheckAccess() = False Then
          Dim DelegatBitmapToWPF As New BitmapToWpfBitmapSourceDelegate(AddressOf BitmapToWpfBitmapSource2012)
          Using bmClone As Bitmap = CType(bm.Clone(), Bitmap)
            Return Control.Dispatcher.Invoke(
                    DelegatBitmapToWPF, Priority,
                    New Object() {bmClone,
                                  Control, Priority})
          End Using
        End If
      End If

      Dim writeableBitmap As System.Windows.Media.Imaging.WriteableBitmap = Nothing
      If Not bm Is Nothing Then
        Dim bounds As New System.Windows.Int32Rect(0, 0, bm.Width, bm.Height)
        Dim bytesPerPixel As Integer = MAINInterface.TB.Imaging.BytesInPixelFormat(bm)

        Dim ll As Integer = MAINInterface.TB.Imaging.GetScanline(bm)

        Dim wbx As System.Windows.Media.Imaging.WriteableBitmap = Nothing
        ' Only 3 and 4 bytes per pixel are handled: 3 maps to Bgr24 and 4 to Pbgra32 whatever the
        ' exact GDI+ format. Any other size leaves wbx as Nothing, and the function then returns
        ' Nothing.
        Select Case bytesPerPixel
          Case 3
            If bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb Then
              wbx = New System.Windows.Media.Imaging.WriteableBitmap(bounds.Width, bounds.Height, 96.0, 96.0, System.Windows.Media.PixelFormats.Bgr24, Nothing)
            Else
              wbx = New System.Windows.Media.Imaging.WriteableBitmap(bounds.Width, bounds.Height, 96.0, 96.0, System.Windows.Media.PixelFormats.Bgr24, Nothing)
            End If
          Case 4
            If bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb Then
              wbx = New System.Windows.Media.Imaging.WriteableBitmap(bounds.Width, bounds.Height, 96.0, 96.0, System.Windows.Media.PixelFormats.Pbgra32, Nothing)
            ElseIf bm.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb Then
              wbx = New System.Windows.Media.Imaging.WriteableBitmap(bounds.Width, bounds.Height, 96.0, 96.0, System.Windows.Media.PixelFormats.Pbgra32, Nothing)
            Else
              wbx = New System.Windows.Media.Imaging.WriteableBitmap(bounds.Width, bounds.Height, 96.0, 96.0, System.Windows.Media.PixelFormats.Pbgra32, Nothing)
            End If
        End Select

        If Not wbx Is Nothing Then

          Dim imgdata As Byte() = BitmapDataToArray(bm)

          Dim boInverzion As Boolean = False
          If boInverzion Then Array.Reverse(imgdata)

          ' The stride passed is the target's own back-buffer stride, so the array from
          ' BitmapDataToArray must be laid out with that row length.
          If imgdata IsNot Nothing Then wbx.WritePixels(bounds, imgdata, wbx.BackBufferStride, 0)

          writeableBitmap = wbx
        End If

        FreezeAsync(writeableBitmap)

        Return writeableBitmap
      End If

      Return Nothing
    End Function

    Public Function BitmapToWpfBitmapSource(bmSrc As Bitmap, Control As System.Windows.FrameworkElement) As System.Windows.Media.Imaging.BitmapSource
      Return BitmapToWpfBitmapSource(bmSrc, Control, System.Windows.Threading.DispatcherPriority.Normal)
    End Function
    ''' <summary>
    ''' Keeps only the characters IsNumeric accepts one at a time and parses them; "a1b2" gives 12,
    ''' while a string with no digits or too many digits to fit an Integer gives 0. iC is reused as
    ''' the TryParse output.
    ''' </summary>
    Private Function MyVal(S As String) As Integer
      Dim K As String = ""
      Dim iC As Integer
      For iC = 0 To S.Length - 1
        If IsNumeric(S.Substring(iC, 1)) Then
          K = K & S.Substring(iC, 1)
        End If
      Next
      If Integer.TryParse(K, iC) Then
        Return iC
      End If
      Return 0
    End Function
    ''' <summary>
    ''' Converts by encoding the bitmap as BMP in memory and decoding it with WPF. Any exception is
    ''' swallowed and Nothing is returned.
    ''' </summary>
    Public Function BitmapToWpfBitmapSource(bmSrc As Bitmap, Control As System.Windows.DependencyObject, Priority As System.Windows.Threading.DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource
      Dim BmS As System.Windows.Media.Imaging.BitmapSource = Nothing
      Try
        If bmSrc Is Nothing Then Return Nothing
        ' Works on a clone so that disposing it after the save leaves the caller's bitmap intact.
        bmSrc = CType(bmSrc.Clone, Bitmap)
        Using ms = New System.IO.MemoryStream()
          Try
            bmSrc.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
          Finally
            bmSrc.Dispose()
          End Try
          ms.Seek(0, System.IO.SeekOrigin.Begin)

          ' From a foreign thread, decoding runs on the control's dispatcher so the resulting
          ' bitmap belongs to the UI thread; for example, a camera worker thread passing a window
          ' element gets a bitmap created on that window's thread.
          If Control IsNot Nothing AndAlso Control.Dispatcher.CheckAccess() = False Then
            Dim DelegatBitmapToWPF As New CreateBitmapSourceFromBitmapDelegate(AddressOf CreateBitmapSourceFromBitmap)

            Dim ms2 As System.IO.MemoryStream = Nothing
            ' A separate copy of the encoded bytes is handed across, and CopyStream leaves its
            ' position at the end, hence the rewind before decoding.
            CopyStream(ms, ms2)
            If ms2 IsNot Nothing Then ms2.Seek(0, System.IO.SeekOrigin.Begin)

            Try
              Dim bm2 = Control.Dispatcher.Invoke(DelegatBitmapToWPF, Priority, New Object() {ms2})
              ms2.Dispose() : ms2 = Nothing
              If TypeOf (bm2) Is BitmapSource Then BmS = bm2
            Catch ex As Exception
              BmS = Nothing
            End Try
          Else
            BmS = CreateBitmapSourceFromBitmap(ms)
          End If

          ' Freezing makes the result readable from any thread, including the worker that called
          ' this function.
          FreezeAsync(BmS)
        End Using
      Catch ex As Exception
        ex = ex
      End Try
      Return BmS
    End Function

    ''' <summary>
    ''' Copies input into output in 32768-byte chunks; 100000 bytes take reads of 32768, 32768,
    ''' 32768 and 1696, then a zero read ends the loop. A Nothing or empty input leaves output
    ''' untouched, and a Nothing output is created with capacity equal to the input length.
    ''' </summary>
    Private Sub CopyStream(input As System.IO.MemoryStream, ByRef output As System.IO.MemoryStream)
      Dim buffer = New Byte(32767) {}, bytesRead As Integer
      If input Is Nothing Then Return
      If Not input.Length > 0 Then Return
      If output Is Nothing Then output = New System.IO.MemoryStream(CType(input.Length, Integer))
      ' Rewinds the input because the caller may have left it at any position.
      If input.Position > 0 Then input.Seek(0, System.IO.SeekOrigin.Begin)
      Do
        bytesRead = input.Read(buffer, 0, buffer.Length)
        If bytesRead > 0 Then
          output.Write(buffer, 0, bytesRead)
        Else
          Exit Do
        End If
      Loop While True
    End Sub

    ''' <summary>
    ''' Freezes a bitmap on the thread that owns it. Invoke is synchronous, so the bitmap is frozen
    ''' when this returns; an already frozen bitmap is left as is.
    ''' </summary>
    Private Sub FreezeAsync(bmS As BitmapSource)
      If bmS Is Nothing Then Return
      If bmS.Dispatcher.CheckAccess() = False Then
        Dim DelegatBitmapToWPF As New BitmapSourceDelegate(AddressOf FreezeAsync)
        bmS.Dispatcher.Invoke(DelegatBitmapToWPF, New Object() {bmS})
      Else
        If bmS.IsFrozen = False Then
          bmS.Freeze()
        End If
      End If
    End Sub

    ''' <summary>
    ''' PreservePixelFormat keeps the decoded format and OnLoad reads the whole stream before
    ''' returning, so the stream may be disposed afterwards. Single throws unless there is exactly
    ''' one frame, and the catch turns that into Nothing.
    ''' </summary>
    Private Function CreateBitmapSourceFromBitmap(stream As System.IO.Stream) As BitmapSource
      Try
        Dim BMP As BitmapDecoder = BitmapDecoder.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
        ' Wrapping the frame in a WriteableBitmap gives a separate, writable copy of the decoded
        ' pixels.
        Dim wb As WriteableBitmap = New WriteableBitmap(BMP.Frames.Single)
        Return wb
      Catch ex As Exception
      End Try
      Return Nothing
    End Function

#End Region


#Region " ░░░░░ CONVERT WPF BITMAPSOURCE TO DRAWING BITMAP ░░░░░ "

    ''' <summary>
    ''' Convert WPF BITMAPSOURCE TO DRAWING BITMAP (System.Drawing.Bitmap)
    ''' </summary>
    ''' <param name="source">Image to convert</param>
    ''' <param name="Control">Element whose dispatcher owns the image</param>
    ''' <returns>The converted bitmap</returns>
    Public Function WpfBitmapSourceToBitmap(source As System.Windows.Media.Imaging.BitmapSource, Control As System.Windows.DependencyObject) As Bitmap
      ' Uses Normal dispatcher priority for the marshalled conversion.
      Return WpfBitmapSourceToBitmap(source, Control,
                                     System.Windows.Threading.DispatcherPriority.Normal)
    End Function

    ''' <summary>
    ''' Runs the conversion on Disp when the caller is not on its thread, because a non-frozen
    ''' BitmapSource can only be read by its owner; with no dispatcher it runs on the current
    ''' thread.
    ''' </summary>
    Public Function WpfBitmapSourceToBitmap(source As System.Windows.Media.Imaging.BitmapSource, Priority As System.Windows.Threading.DispatcherPriority,
                                            Disp As System.Windows.Threading.Dispatcher) As Bitmap
      If source Is Nothing Then Return Nothing
      Dim bm As Bitmap = Nothing

      If Disp IsNot Nothing Then
        If Disp.CheckAccess() = False Then
          bm = CType(Disp.Invoke(New Func(Of BitmapSource, Bitmap)(AddressOf WpfBitmapSourceToBitmapLocalThread),
                               Priority, New Object() {source}), Bitmap)
        Else
          bm = WpfBitmapSourceToBitmapLocalThread(source)
        End If
      Else
        bm = WpfBitmapSourceToBitmapLocalThread(source)
      End If

      Return bm
    End Function

    ''' <summary>
    ''' Uses the dispatcher of Control, or none when Control is Nothing.
    ''' </summary>
    Public Function WpfBitmapSourceToBitmap(source As System.Windows.Media.Imaging.BitmapSource, Control As System.Windows.DependencyObject,
                                            Priority As System.Windows.Threading.DispatcherPriority) As Bitmap
      If Control IsNot Nothing Then
        Return WpfBitmapSourceToBitmap(source, Priority, Control.Dispatcher)
      Else
        Return WpfBitmapSourceToBitmap(source, Priority, Nothing)
      End If
    End Function


    ''' <summary>
    ''' Maps each listed WPF format to the GDI+ format with the same memory layout, so pixels can be
    ''' copied byte for byte; WPF Bgr24 stores blue, green, red, matching how GDI+ Format24bppRgb
    ''' lies in memory.
    ''' </summary>
    Private Function WpfBitmapSourceToBitmapLocalThread(source As BitmapSource) As Bitmap
      'To avoid transcoding the WPF pixel format into the system pixel format, the source's pixel format is retrieved first.
      Dim sourceFormat As System.Windows.Media.PixelFormat = source.Format, pixelFormat As System.Drawing.Imaging.PixelFormat

      ' Formats missing from this list are converted to Bgra32 first.
      Select Case sourceFormat
        Case PixelFormats.Bgr24
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb
        Case PixelFormats.Bgr32
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppRgb
        Case PixelFormats.Bgra32
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb
        Case PixelFormats.Pbgra32
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
        Case PixelFormats.Bgr555
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format16bppRgb555
        Case PixelFormats.Bgr565
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format16bppRgb565
        Case PixelFormats.Rgb48
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format48bppRgb
        Case PixelFormats.Rgba64
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format64bppArgb
        Case Else
          ' Every format not listed, such as indexed or grey formats, is converted to Bgra32 first
          ' and becomes a 32bpp ARGB bitmap.
          source = New FormatConvertedBitmap(source, PixelFormats.Bgra32, Nothing, 0)
          pixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb
      End Select

      Dim bmp As New Bitmap(source.PixelWidth, source.PixelHeight, pixelFormat)
      Dim data As System.Drawing.Imaging.BitmapData = bmp.LockBits(
      New System.Drawing.Rectangle(System.Drawing.Point.Empty, bmp.Size),
      System.Drawing.Imaging.ImageLockMode.WriteOnly, pixelFormat)
      ' Int32Rect.Empty copies the whole image. The buffer size uses the GDI+ stride, which is
      ' padded to 4 bytes: a 10 x 2 Bgr24 image has 30-byte rows, a stride of 32 and a 64-byte
      ' buffer.
      source.CopyPixels(Int32Rect.Empty, data.Scan0, data.Height * data.Stride, data.Stride)
      bmp.UnlockBits(data)

      Return bmp
    End Function
#End Region

    ''' <summary>
    ''' Declares the GDI DeleteObject function, which releases a GDI handle such as an HBITMAP.
    ''' </summary>
    Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Integer



    ''' <summary>
    ''' Carries FreezeAsync through Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub BitmapSourceDelegate(bmS As BitmapSource)
    ''' <summary>
    ''' Carries BitmapToWpfBitmapSource2012 through Dispatcher.Invoke, with its three arguments
    ''' passed as an object array.
    ''' </summary>
    Private Delegate Function BitmapToWpfBitmapSourceDelegate(bm As Bitmap, Control As System.Windows.DependencyObject, Priority As System.Windows.Threading.DispatcherPriority) As System.Windows.Media.Imaging.BitmapSource
    ''' <summary>
    ''' Carries CreateBitmapSourceFromBitmap through Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Function CreateBitmapSourceFromBitmapDelegate(stream As System.IO.Stream) As BitmapSource
  End Module
End Namespace
