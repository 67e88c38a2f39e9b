' Shows live camera frames from a capture object in the window and exposes its two frame rates as
' dependency properties for XAML binding. Loading the window turns the capture object's Connect
' and Run on, and closing turns them off and disposes it. The capture object's change events copy
' each frame rate into the matching dependency property. Each new frame can optionally have its
' bytes reordered and inverted and be flipped vertically. It is then converted to a WPF bitmap for
' the image control, with its size and bit depth shown as text.
Imports System.Windows
Imports System.Windows.Media
Imports INPUT___CameraCapture_WPF.TB.Imaging.WPF.modImaging
Imports INPUT___CameraCapture_WPF.TB.Imaging.modImaging
Imports INPUT___CameraCapture_WPF.TB.Math.modMath

Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Declared WithEvents so the dev_ handlers below receive the capture object's frame rate and
    ''' image events.
    ''' </summary>
    Private WithEvents dev As New clsCameraCaptureWpf

    ''' <summary>
    ''' Registered so bindings in the XAML refresh when the rate changes; the default is 0 until the
    ''' first rate is reported.
    ''' </summary>
    Public Shared ReadOnly FramerateProperty As DependencyProperty =
        DependencyProperty.Register(
           "Framerate",
           GetType(Single),
           GetType(MainWindow),
           New FrameworkPropertyMetadata(0.0F))

    ''' <summary>
    ''' The second rate reported by the capture object, kept apart from Framerate; it also starts at
    ''' 0.
    ''' </summary>
    Public Shared ReadOnly FramerateDirectProperty As DependencyProperty =
        DependencyProperty.Register(
           "FramerateDirect",
           GetType(Single),
           GetType(MainWindow),
           New FrameworkPropertyMetadata(0.0F))

    ''' <summary>
    ''' Bindable image slot with a default of Nothing.
    ''' </summary>
    Public Shared ReadOnly ImageSourceProperty As DependencyProperty =
        DependencyProperty.Register(
           "ImageSource",
           GetType(ImageSource),
           GetType(MainWindow),
           New FrameworkPropertyMetadata(Nothing))

    Public Property Framerate As Single
        Set(value As Single)
            Me.SetValue(FramerateProperty, value)
        End Set
        Get
            Return Me.GetValue(FramerateProperty)
        End Get
    End Property

    Public Property FramerateDirect As Single
        Set(value As Single)
            Me.SetValue(FramerateDirectProperty, value)
        End Set
        Get
            Return Me.GetValue(FramerateDirectProperty)
        End Get
    End Property

    Public Property ImageSource() As ImageSource
        Get
            Return CType(GetValue(ImageSourceProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Run and Connect are cleared before Dispose so that the capture device is stopped and
    ''' released before the window goes away.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing

        dev.Run = False
        dev.Connect = False


        dev.Dispose()


    End Sub

    ''' <summary>
    ''' Setting Connect and Run only schedules the device change in the capture object, so frames
    ''' can start to arrive a short time after the window loads.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        dev.Connect = True
        dev.Run = True


        Me.DataContext = Me ' used for Binding in Xaml

    End Sub


    ''' <summary>
    ''' Reads the value back from dev rather than using the event argument; both are the same
    ''' because the event is raised after the field is stored.
    ''' </summary>
    Private Sub dev_FramerateChanged(sender As Object, Framerate As Single) Handles dev.FramerateChanged
        Me.Framerate = dev.Framerate
    End Sub

    Private Sub dev_FramerateDirectChanged(sender As Object, FramerateDirect As Single) Handles dev.FramerateDirectChanged
        Me.FramerateDirect = dev.FramerateDirect
    End Sub

    Private Sub dev_ImageChanged(sender As Object, II As MAINInterface.TB.Projects.PluginManager.clsImageInfo) Handles dev.ImageChanged

        If dev.ImageInfo IsNot Nothing Then

            Dim bmpDev As System.Drawing.Bitmap = dev.ImageInfo.Image
            ' Keeps the original bitmap so the converted copy can be told apart from it and
            ' disposed later.
            Dim bmpSrc As System.Drawing.Bitmap = bmpDev

            If bmpDev IsNot Nothing Then

                ' Test mode: the raw pixel bytes are reworked and then rebuilt into a new bitmap.
                If chkTest.IsChecked Then


                    Dim bytes() As Byte = BitmapDataToArray(bmpDev)


                    ' Each 3-byte group is reordered by the two Swap calls, and then its first
                    ' byte is inverted, so a value of 20 becomes 235.
                    For n As Integer = 0 To bytes.Length - 1 Step 3
                        Swap(bytes(n), bytes(n + 1))
                        Swap(bytes(n + 1), bytes(n + 2))

                        bytes(n) = 255 - bytes(n)           ' negativ

                    Next


                    bmpDev = ArrayToBitmapData(bytes, bmpDev.Size, bmpDev.PixelFormat)
                    ' Flips the rebuilt bitmap top to bottom.
                    bmpDev.RotateFlip(System.Drawing.RotateFlipType.RotateNoneFlipY)

                End If


                ' ImageInfo is checked again before the bitmap is converted and handed to the
                ' image control at render priority.
                If dev.ImageInfo IsNot Nothing Then

                    img1.Source = BitmapToWpfBitmapSource(bmpDev, Me, System.Windows.Threading.DispatcherPriority.Render)
                End If



                ' BytesPerPixel times 8 gives the bit depth, so 3 bytes per pixel shows as
                ' "(x24)".
                txtImageDetails.Text = bmpDev.Width & " x " & bmpDev.Height & " (x" & dev.ImageInfo.BytesPerPixel * 8 & ")"

                ' Only the bitmap built in test mode is disposed here; the capture object's own
                ' bitmap is left alone.
                If bmpDev IsNot bmpSrc Then bmpDev.Dispose()

            End If
        End If

    End Sub

    Private Sub dev_PropertyChanged(ClassGuid As String) Handles dev.PropertyChanged

    End Sub

End Class
