' A WPF user-detail control that sets the current detail-page user's photo either from an image
' file or from a webcam frame. Checking the camera box connects and starts the capture object, and
' each ImageChanged frame is flipped, shown and counted. Unchecking after at least one frame arms
' a flag, so the next frame is saved as a temporary JPEG and stored with Database.SetPhotoKey. A
' 100 ms background worker then leads to DisposeAll, a click sound and DataChanged. Unloading, or
' unchecking before any frame has arrived, releases the camera directly.
Imports System.Windows
Imports System.Windows.Controls
Imports MAINInterface.TB.Projects.PluginManager
Imports TormeFen.TB.Imaging.WPF.modImaging
Imports TormeFen.TB.Imaging.modImaging
Imports INPUT___CameraCapture_WPF
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Input
Imports TormeFen.cStatic
Imports System.Windows.Threading
Imports System.ComponentModel

Public Class ucUserDetail2014
    Dim WithEvents cCam As clsCameraCaptureWpf '--- Webcam object
    Dim _TakePhoto As Boolean      'Soll überhaupt ein Foto gemacht werden (Workflow !)
    Dim _TakeNextPhoto As Boolean  'Soll das Foto jetzt gleich aufgenommen und übernommen werden
    Dim _FrameCount As Integer     'Wieviel Frames sind schon vorbei gezogen (Anzeigezähler)
    ''' <summary>
    ''' DoWork only waits; the real teardown happens in RunWorkerCompleted, which runs back on the
    ''' UI thread because the worker is started from a dispatcher callback.
    ''' </summary>
    Dim WithEvents BwStopCam As New BackgroundWorker    'Kamera Stoppen um Eigenleben zu verhindern

    Event DataChanged()
    ''' <summary>
    ''' Shared and created lazily on first use, so the filter is set up once and the same dialog
    ''' serves every instance.
    ''' </summary>
    Public Shared dlg As System.Windows.Forms.OpenFileDialog

    Public Sub New()
        InitializeComponent()
        Me.WebCamGrid.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ucUserDetail_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    Private Sub btnPhoto_Click(sender As Object, e As RoutedEventArgs)
        btnPhotoClick()
    End Sub

    ''' <summary>
    ''' Works on the shared UserItemForDetailPage, not on this control, and raises the photo-changed
    ''' request even when the dialog was cancelled.
    ''' </summary>
    Public Shared Sub btnPhotoClick()
        SavePhoto(UserItemForDetailPage)
        cStatic.LoadEventHelper.OnPhotoChangedRequest()
    End Sub

    Public Shared Sub SavePhoto(Item As UserInfo2014ViewModelItem)
        Try
            If dlg Is Nothing Then
                dlg = New System.Windows.Forms.OpenFileDialog
                dlg.Filter = "Images|*.jpg;*.bmp;*.gif;*.png;*.ico;*.tif;*.jpeg"
                dlg.FilterIndex = 0
                dlg.Multiselect = False
            End If
            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Database.SetPhotoKey(Item, New FileInfo(dlg.FileName))
            End If
        Catch ex As Exception

        End Try
    End Sub


#Region "Take a Photo"

    Private Sub chkTakeCamPhoto_Checked(sender As Object, e As RoutedEventArgs) Handles chkTakeCamPhoto.Checked
        Try
            _TakeNextPhoto = False
            _FrameCount = 0
            Me.Cursor = Cursors.Wait
            If cCam Is Nothing Then cCam = New clsCameraCaptureWpf
            ' Run and Connect are switched off before reconnecting, so a camera object left over
            ' from an earlier check is restarted from a clean state.
            cCam.Run = False
            cCam.Connect = False
            cCam.Connect = True
            cCam.Run = True
            Me.imgWaitCam.Visibility = Visibility.Visible
            Me.WebCamGrid.Visibility = Visibility.Visible
            _TakePhoto = True
        Catch ex As Exception
            chkTakeCamPhoto.IsChecked = False
            MessageBox.Show(ex.Message)
        End Try
        Me.Cursor = Nothing
    End Sub


    Private Sub chkTakeCamPhoto_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkTakeCamPhoto.Unchecked
        Try
            ' Capture is only armed when the workflow is active and a frame has already arrived;
            ' otherwise there is no image to keep, so the camera is released at once.
            If _TakePhoto And _FrameCount > 0 Then
                _TakeNextPhoto = True
            Else
                DisposeAll()
            End If
        Catch ex As Exception

        End Try
        Me.WebCamGrid.Visibility = Visibility.Collapsed
        Me.imgWaitCam.Visibility = Visibility.Collapsed
    End Sub

    Private Sub PageUserDetails_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        DisposeAll()
    End Sub

    Private Sub BwStopCam_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BwStopCam.RunWorkerCompleted
        Me.chkTakeCamPhoto.IsChecked = False
        DisposeAll()
        My.Computer.Audio.Play(My.Resources.Click, AudioPlayMode.Background)
        RaiseEvent DataChanged()
    End Sub

    Public Sub DisposeAll()
        ' Each teardown step is attempted even if an earlier one throws.
        On Error Resume Next
        Me.chkTakeCamPhoto.IsChecked = False
        If cCam IsNot Nothing Then
            cCam.Connect = False
            cCam.Run = False
            cCam.Dispose()
            cCam = Nothing
        End If
    End Sub

    Private Sub BwStopCam_DoWork(sender As Object, e As DoWorkEventArgs) Handles BwStopCam.DoWork
        System.Threading.Thread.Sleep(100)
    End Sub

    Private Sub cCam_ImageChanged(sender As Object, II As clsImageInfo) Handles cCam.ImageChanged
        ' Frames that arrive during the stop delay are ignored, so no second photo can be stored.
        If BwStopCam.IsBusy Then Exit Sub
        Try
            Dim b As System.Drawing.Bitmap
            ' The frame is cloned under the lock so the bitmap used later no longer depends on the
            ' capture buffer, then mirrored top to bottom.
            II.Lock()
            b = II.Image.Clone
            b.RotateFlip(System.Drawing.RotateFlipType.RotateNoneFlipY)
            II.Unlock()

            Me.imgWebCam.Source = BitmapToWpfBitmapSource2012(b, Me.imgWebCam, DispatcherPriority.ApplicationIdle)
            _FrameCount += 1
            Me.imgWaitCam.Dispatcher.BeginInvoke(Sub()
                                                     Me.imgWaitCam.Visibility = Visibility.Collapsed
                                                     Me.txtFrameCount.Text = "N° " & _FrameCount.ToString("000")
                                                     ' Wraps back to 1 rather than 0, keeping the count
                                                     ' above zero for the check in Unchecked; for example
                                                     ' 7 shows as "N° 007" and 1234 as "N° 1234".
                                                     If _FrameCount > 10000 Then _FrameCount = 1
                                                 End Sub)

            ' The save uses this frame's bitmap b; both flags are cleared first, so later frames
            ' cannot trigger a second save.
            If _TakeNextPhoto = True Then
                Me.imgWebCam.Dispatcher.BeginInvoke(
                    Sub()
                        _TakeNextPhoto = False
                        _TakePhoto = False
                        Dim f As New IO.FileInfo(My.Computer.FileSystem.GetTempFileName & ".jpg")
                        TB.Imaging.modImaging.SaveJpg(f.FullName, b, 100)

                        Database.SetPhotoKey(UserItemForDetailPage, f)

                        ' The IsBusy guard prevents a second start, and the worker's completion
                        ' turns off the camera.
                        If Not BwStopCam.IsBusy Then BwStopCam.RunWorkerAsync()

                        RaiseEvent DataChanged()
                    End Sub)
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region 'Take a Photo

    Private Sub ComboBox_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        RaiseEvent DataChanged()
    End Sub

    Private Sub chkActive_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent DataChanged()
    End Sub

    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim _sender As TextBox = sender
            ' SelectAll is queued so it runs after the current focus handling has finished.
            _sender.Dispatcher.BeginInvoke(Sub() _sender.SelectAll())
        Catch ex As Exception

        End Try
    End Sub
End Class
