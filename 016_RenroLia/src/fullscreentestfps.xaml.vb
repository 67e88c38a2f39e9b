' Runs a full-screen frame-rate test: the window maximizes and loads a set of bitmaps, then a
' worker thread shows rescaled copies of them for up to eight seconds while counting frames per
' second. Control passes from Start through a 200 ms timer to StartProcedure on the UI thread,
' then to DoTest on the worker, then back through a 500 ms timer to ProcedureFinish, which raises
' Finished. The worker and the UI share the counters, the image list and the _Cancel flag, which
' Escape or closing the window sets.
Imports System.ComponentModel
Imports RenroLia.TB
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Threading
Imports System.Drawing.Imaging
Imports System.Windows.Media.Imaging
Imports System.Drawing

''' <summary>
''' Interaction logic for FullscreenTestFPS.xaml
''' </summary>
Partial Public Class FullscreenTestFPS

    Private LImages As New List(Of Bitmap)

    Private _Cancel As Boolean = False
    Private UpdateLayoutDelegate As New BitmapDelegate(AddressOf DoUpdateLayout)
    Public Event Finished(ByVal FPS As Single)

    Private _FrameCount As Integer
    Private _Fps As Single
    Private _SlowestFps As Single
    Private _IsRunning As Boolean

#Region "this or that start stop"

    Private _RunningPrepared As Boolean
    Private WithEvents TimerStart As DispatcherTimer
    Private WithEvents TimerEnd As DispatcherTimer

#End Region

    ''' <summary>
    ''' the last mesured fps of the test
    ''' </summary>
    Public ReadOnly Property FPS As Single
        Get
            Return _SlowestFps
        End Get
    End Property

    ''' <summary>
    ''' returns if background thread is working
    ''' </summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            ' PartTime is restarted at each scale step, so this forces the test to count as
            ' stopped once a single step has run longer than 60 seconds; _RunningPrepared covers
            ' the gap between Start and the worker launch.
            If Me.PartTime IsNot Nothing Then
                If PartTime.Elapsed.TotalSeconds > 60 Then
                    _Cancel = True
                    _IsRunning = False
                    _RunningPrepared = False
                End If
            End If
            Return _IsRunning Or _RunningPrepared
        End Get
    End Property

    Private Th As Thread
    Private PartTime As Stopwatch

#Region "Start"

    ''' <summary>
    ''' starts the test
    ''' </summary>
    Public Sub Start()

        ' Calls made while a test is prepared or running are ignored, so Window_Loaded and the
        ' start button cannot launch two workers.
        If IsRunning Then Return
        _RunningPrepared = True

        _Cancel = True


        Me.Cursor = System.Windows.Input.Cursors.AppStarting
        Me.WindowStyle = Windows.WindowStyle.None
        Me.WindowState = Windows.WindowState.Maximized

        Me.Show()
        Me.Topmost = True
        Me.Topmost = False

        ' The timer delays loading by 200 ms so the maximized window can render first; its Tick
        ' stops it, so it fires once.
        TimerStart.Start()

    End Sub

#End Region

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        TimerStart = New DispatcherTimer
        TimerStart.Interval = TimeSpan.FromMilliseconds(200)

        TimerEnd = New DispatcherTimer
        TimerEnd.Interval = TimeSpan.FromMilliseconds(500)

        ' Fügen Sie Initialisierungen nach dem Aufruf InitializeComponent() hinzu.

    End Sub

    Private Sub ProcedureFinish()

        Me.WindowState = Windows.WindowState.Normal
        Me.WindowStyle = Windows.WindowStyle.SingleBorderWindow

        Me.Cursor = System.Windows.Input.Cursors.None

        RaiseEvent Finished(_Fps)

    End Sub

#Region "procedure"

    Private Sub StartProcedure()

        _Cancel = False

        txtFPS.Text = "loading images..."

        Me.Cursor = System.Windows.Input.Cursors.Wait

        'load images
        Dim fi As New IO.DirectoryInfo(SystemMain.modSystem.AppPath() & "images\anim")
        If (fi.Exists) Then

            For Each f As IO.FileInfo In fi.GetFiles("*.jpg")

                Dim bm As Drawing.Bitmap = TB.Imaging.modImaging.LoadBitmapWithoutLock(f.FullName, True)
                If bm IsNot Nothing Then
                    LImages.Add(bm)
                End If

            Next

        End If

        ' When fewer than 25 pictures loaded, 26 random solid-colour 1920x1080 bitmaps (0 To 25
        ' inclusive) are appended to whatever did load.
        If LImages.Count < 25 Then

            For i = 0 To 25

                Dim bm As New Bitmap(1920, 1080)
                Using gfx As Drawing.Graphics = Drawing.Graphics.FromImage(bm)
                    gfx.Clear(Color.FromArgb(255, CByte(Rnd() * 255), CByte(Rnd() * 255), CByte(Rnd() * 255)))
                End Using

                LImages.Add(bm)

            Next

        End If

        System.GC.Collect()

        txtFPS.Text = "creating thread..."
        Dim thst As New ThreadStart(AddressOf DoTest)
        Th = New Thread(thst)
        Th.Name = "FPS Counter"
        Th.Priority = ThreadPriority.BelowNormal

        _IsRunning = True
        ' Both flags change before the thread starts, so IsRunning stays true without a gap.
        _RunningPrepared = False

        Show()
        Th.Start()

    End Sub

    Private Sub BeginStoryboardEnd()
        TimerEnd.Start()
    End Sub

    Private Sub DoTest()

        Dim LStart As Date = Date.Now
        Dim i As Integer
        Dim dir As Boolean = True
        _FrameCount = 0

        Dim scale As Single = 10.0

        PartTime = New Stopwatch

        Dim localStart As Date = Date.Now

        PartTime.Start()
        _SlowestFps = -1
        Do
            If _Cancel Then Exit Do
            If Date.Now.Subtract(LStart).TotalMilliseconds >= 8000 Then Exit Do

            ' i walks up to the last image and back down; with 3 images the order is 0, 1, 2, 1,
            ' 0, 1 and so on.
            If i >= LImages.Count - 1 Then dir = False
            If i <= 0 Then dir = True

            ' Because scale is clamped here on every pass, the values used run 10, 35, 60, 85 and
            ' then stay at 100.
            scale = Math.Min(scale, 100)

            Dim bm As Bitmap = TB.Imaging.modImaging.CreateReScaledImage(LImages(i), scale)

            ' Blocks until the UI thread has shown the frame, so the count measures frames
            ' actually displayed.
            DoUpdateLayout(bm)

            _FrameCount += 1

            If dir Then i += 1 Else i -= 1

            Thread.Sleep(1)

            ' Frames per elapsed millisecond times 1000; for example 30 frames in 1500 ms gives
            ' 20.
            _Fps = _FrameCount / Date.Now.Subtract(localStart).TotalMilliseconds * 1000

            ' After each stretch of more than 1.5 s with a measurable rate, that rate is kept as
            ' FPS, scale grows by 25 and counting restarts for the next step.
            If PartTime.ElapsedMilliseconds > 1500 And _Fps > 0.3 Then
                If Not bm.Width < 1 Then _SlowestFps = _Fps
                PartTime.Restart()
                scale += 25
                _FrameCount = 0
                localStart = Date.Now
                If scale > 200 Then scale = 200
            End If

        Loop

        _IsRunning = False

        ' TimerEnd belongs to the UI dispatcher, so its start is posted there instead of being
        ' made from the worker.
        Dim del As New NoArgDelegate(AddressOf BeginStoryboardEnd)
        Me.Dispatcher.BeginInvoke(del)

    End Sub

    Private Delegate Sub NoArgDelegate()

    Private Sub DoUpdateLayout(ByVal bm As Bitmap)

        If Not Me.Dispatcher.CheckAccess Then

            Dim del As New BitmapDelegate(AddressOf DoUpdateLayout)
            ' Invoke is synchronous at Loaded priority, so the worker waits for this call to run
            ' on the UI thread before it draws the next frame.
            Me.Dispatcher.Invoke(del, System.Windows.Threading.DispatcherPriority.Loaded, bm)
            Return

        End If

        ' The GDI+ bitmap is written as BMP into memory and read back by a WPF BitmapImage so it
        ' can serve as the image source.
        Dim ms As New IO.MemoryStream
        bm.Save(ms, ImageFormat.Bmp)
        ms.Position = 0

        Dim bmi As New BitmapImage
        bmi.BeginInit()
        bmi.StreamSource = ms
        bmi.EndInit()

        ms.Seek(0, IO.SeekOrigin.Begin)

        Me.img1.Source = bmi
        txtFrameCount.Text = _FrameCount.ToString("000")
        txtFPS.Text = _Fps.ToString("0.000")
        ' The value in brackets is the rate stored at the last completed scale step; -1 means no
        ' step has completed yet.
        If FPS > -1 Then txtFPS.Text &= " (" & FPS.ToString("0.0") & ")"
        txtResolution.Text = bm.Size.ToString

    End Sub

#End Region

    Private Delegate Sub BitmapDelegate(ByVal bm As Bitmap)

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Not IsRunning Then Start()

    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Start()

    End Sub

    Private Sub TimerStart_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerStart.Tick

        TimerStart.Stop()
        StartProcedure()

    End Sub

    Private Sub TimerEnd_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerEnd.Tick

        TimerEnd.Stop()
        ProcedureFinish()

    End Sub

    Private Sub FullscreenTestFPS_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        _Cancel = True

    End Sub

    Private Sub Window_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)

        ' The worker checks the flag at the top of each pass, so the loop ends after the current
        ' frame.
        If e.Key = System.Windows.Input.Key.Escape Then _Cancel = True

    End Sub

End Class
