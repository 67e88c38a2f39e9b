Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports System.Windows.Controls

Namespace OUTPUT___MainGUI.Helper
Public NotInheritable Class UIRender
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sizes are cut to whole pixels at 96 DPI, e.g. 200.4 x 100.6 gives 200 x 101.
    ''' </summary>
    Public Shared Function RenderUIElement(target As UIElement, renderSize As Size) As BitmapImage

        Dim startTime As DateTime = DateTime.Now

        ' arrange (needed to render large ui contents) and render the measured size into a bitmap
        Dim bitmap As New RenderTargetBitmap(CInt(renderSize.Width), CInt(renderSize.Height), 96.0, 96.0, PixelFormats.Pbgra32)
        ' Measure and Arrange at renderSize before Render, so an element with no layout yet still
        ' draws at the requested size.
        target.Measure(renderSize)
        target.Arrange(New Rect(renderSize))
        bitmap.Render(target)

        ' encode the render bitmap as png
        Dim encoder = New PngBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(bitmap))

        Dim stream As New MemoryStream()
        encoder.Save(stream)

        ' reset the stream and convert it to image

        stream.Position = 0

        Dim saveFileDialog As New SaveFileDialog
        saveFileDialog.Filter = "Windows Bitmap File (*.bmp)|*.bmp"

        Dim image As New BitmapImage()
        image.BeginInit()
        ' The position was reset to 0 above, so decoding starts at the PNG header.
        image.StreamSource = stream
        image.EndInit()

        Dim endTime As TimeSpan = DateTime.Now - startTime

        Return image

    End Function

    Public Shared Function GetUIElementBitmapSource(target As UIElement, renderSize As Size) As BitmapSource

        ' BitmapImage derives from BitmapSource, so no conversion happens here.
        Return RenderUIElement(target, renderSize)

    End Function
End Class
End Namespace
