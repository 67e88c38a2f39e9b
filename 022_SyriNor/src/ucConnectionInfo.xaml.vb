' Drives a WPF status panel that shows a device's connection state, waveform, frequency, battery
' history chart, a countdown clock and two short-lived processing messages. Callers on any thread
' push values through the Set methods, which marshal onto the UI thread with
' Dispatcher.BeginInvoke. The Time property feeds the countdown: each new value redraws the six
' LCD digits and may start a half-second timer that keeps counting down between updates. Plain
' properties raise PropertyChanged while the others are dependency properties, and the control is
' its own DataContext so its XAML can bind to both kinds. Mouse handlers raise events for
' connection and remote-terminal requests, and the setup button searches upward from the
' application folder for a configuration program and launches it.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports SyriNor.TB.Imaging.WPF
Imports SyriNor.TB.Math
Imports System.Drawing.Drawing2D
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.ComponentModel
Imports SyriNor.TB

Partial Public Class ucConnectionInfo
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Queued on the dispatcher, so it may be called from any thread and returns before the text
    ''' changes; an enum value with no Case leaves the text empty, and any exception is swallowed.
    ''' </summary>
    Public Sub SetWaveForm(WaveForm As FrequencyInterfaceLibrary.WaveFormEnum)
        Me.Dispatcher.BeginInvoke(Sub()
                                      Try
                                          Dim Value As String = ""
                                          Select Case WaveForm
                                              Case FrequencyInterfaceLibrary.WaveFormEnum.Auto_Detect : Value = "AUTO"
                                              Case FrequencyInterfaceLibrary.WaveFormEnum.Sine : Value = "SINE"
                                              Case FrequencyInterfaceLibrary.WaveFormEnum.Square : Value = "SQR"
                                              Case FrequencyInterfaceLibrary.WaveFormEnum.Rectangle : Value = "RECT"
                                              Case FrequencyInterfaceLibrary.WaveFormEnum.Smart : Value = "SMRT"
                                              Case FrequencyInterfaceLibrary.WaveFormEnum.Off : Value = "OFF"
                                          End Select
                                          Me.txtWaveForm.Text = Value
                                      Catch ex As Exception

                                      End Try
                                  End Sub)
    End Sub
    ''' <summary>
    ''' NaN or anything at or below 0.01 Hz is shown in red, and only a negative value also reveals
    ''' ProtectedGrid1; NaN and values from 0 to 0.01 leave that grid as it was. For example, 50 is
    ''' shown in black as "50 Hz" and hides the grid, while -1 shows "-1 Hz" in red with the grid
    ''' visible.
    ''' </summary>
    Public Sub SetFrequency(value As Double)
        Me.Dispatcher.BeginInvoke(Sub()
                                      Try
                                          If Double.IsNaN(value) OrElse value <= 0.01 Then
                                              Me.txtFrequency.Visibility = Visibility.Visible
                                              Me.txtFrequency.Foreground = Media.Brushes.Red
                                              If value < 0 Then Me.ProtectedGrid1.Visibility = Visibility.Visible
                                          Else
                                              Me.txtFrequency.Visibility = Visibility.Visible
                                              Me.txtFrequency.Foreground = Media.Brushes.Black
                                              Me.ProtectedGrid1.Visibility = Visibility.Hidden
                                          End If
                                          ' The "r" round-trip format with the invariant culture
                                          ' always uses a dot as the decimal separator, and NaN
                                          ' prints as "NaN Hz".
                                          Me.txtFrequency.Text = value.ToString("r", CultureInfo.InvariantCulture) & " Hz"
                                      Catch ex As Exception

                                      End Try
                                  End Sub)
    End Sub
    ''' <summary>
    ''' Draws one bar per sample across a 320x240 bitmap, frames it with axes on a larger bitmap,
    ''' and puts the same image into both image controls; an empty list clears both images.
    ''' </summary>
    Public Sub SetBatteryHistory(valuesPercent As List(Of Single))
        If valuesPercent.Count <= 0 Then
            Me.imgBatteryHistory1.Source = Nothing
            Me.imgBatteryHistory2.Source = Nothing
            Return
        End If
        Dim bmpData As New System.Drawing.Bitmap(320, 240)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmpData)
            g.Clear(System.Drawing.Color.FromArgb(255, 50, 50, 50))
            Dim i = 0
            For Each v In valuesPercent
                Dim b As System.Drawing.Brush
                ' The colour comes from the raw value before the clamp below, with the first
                ' matching Case winning: 30 fails < 16 and < 26 and gets the orange 255,100,0
                ' brush, while anything above 100 falls to Case Else.
                Select Case v
                    Case < 16 : b = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 200, 0, 0))
                    Case < 26 : b = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 255, 0, 0))
                    Case < 36 : b = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 255, 100, 0))
                    Case < 46 : b = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 0, 50, 0))
                    Case < 76 : b = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 50, 100, 0))
                    Case <= 100 : b = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 0, 150, 0))
                    Case Else : b = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 0, 255, 0))
                End Select
                ' Called with bounds 0 and 100 before the value is used for the bar height.
                v = TB.Math.modMath.myTrim(v, 0, 100)
                ' Bar i starts at i/Count of the width and its top sits at (100-v)% of the height.
                ' For four samples with i = 1 and v = 75, x = 80, y = 60 and width = 80; the
                ' height is the full 240, so anything below the bitmap edge is clipped.
                Dim f As New System.Drawing.Rectangle(i / valuesPercent.Count * bmpData.Width, (100 - v) / 100 * bmpData.Height, bmpData.Width / valuesPercent.Count, bmpData.Height)
                g.FillRectangle(b, f)
                ' Each brush is created per sample, so it is disposed here before the next
                ' iteration.
                b.Dispose()
                i += 1
            Next
        End Using
        Dim bmpView As New System.Drawing.Bitmap(340, 260)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmpView)
            g.Clear(System.Drawing.Color.Black)
            ' The white lines form a y-axis at x = 9 and an x-axis at y = 251, each with a short
            ' stroke at its far end as an arrowhead.
            g.DrawLine(System.Drawing.Pens.White, 9, 10, 9, 250)
            g.DrawLine(System.Drawing.Pens.White, 10, 251, 330, 251)
            g.DrawLine(System.Drawing.Pens.White, 9, 10, 7, 15)
            g.DrawLine(System.Drawing.Pens.White, 330, 251, 325, 254)
            ' Source and destination are the same size, so pixels are copied at 1:1 scale shifted
            ' by 10,10; the 240-pixel chart then ends at y = 250, just above the x-axis.
            g.DrawImage(bmpData, New System.Drawing.Rectangle(10, 10, bmpView.Width, bmpView.Height), New System.Drawing.Rectangle(0, 0, bmpView.Width, bmpView.Height), System.Drawing.GraphicsUnit.Pixel)
        End Using
        bmpData.Dispose()
        ' The conversion runs before bmpView is disposed on the next line, and the second image
        ' reuses the resulting source rather than converting again.
        Me.imgBatteryHistory1.Source = BitmapToWpfBitmapSource(bmpView, Me.imgBatteryHistory1)
        bmpView.Dispose()
        Me.imgBatteryHistory2.Source = Me.imgBatteryHistory1.Source
    End Sub


#Region "Event"
    ''' <summary>
    ''' Raised when either connection caption is held down for more than three seconds.
    ''' </summary>
    Public Event RequestForShowRemoteTerminal()
    ''' <summary>
    ''' Created lazily by the Time setter; its Tick drives the blinking separator and the
    ''' second-by-second countdown.
    ''' </summary>
    Private WithEvents TmrLcdPt As DispatcherTimer
    Private WithEvents TmrProcessingHide1 As DispatcherTimer
    Private WithEvents TmrProcessingHide2 As DispatcherTimer
#End Region

#Region "Property"
    ''' <summary>
    ''' Refreshed on every Time change; the LCD timer stops once more than 15 seconds pass without
    ''' one.
    ''' </summary>
    Private _LastLcdTime As DateTime = DateTime.Now
    Private _DeviceName As String = ""
    Private _BatteryPercent As Double = 0
    Private _IsOnPowerSupply As Boolean = False
    ''' <summary>
    ''' The value currently shown on the LCD digits, which the timer counts down independently of
    ''' _Time.
    ''' </summary>
    Private _TimeTmp As TimeSpan = TimeSpan.FromSeconds(0)

    Public Event DeviceConnectionRequest(DeviceName As String)
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    ''' <summary>
    ''' PropertyChanged fires only when the value actually changes; BatteryPercent, IsOnPowerSupply
    ''' and Distributor follow the same pattern.
    ''' </summary>
    Public Property DeviceName As String
        Set(value As String)
            If _DeviceName <> value Then
                _DeviceName = value
                RaisePropertyChanged("DeviceName")
            End If
        End Set
        Get
            Return _DeviceName
        End Get
    End Property
    ''' <summary>
    ''' Dependency properties notify bindings through the WPF property system, so their setters need
    ''' no RaisePropertyChanged call.
    ''' </summary>
    Public Shared ReadOnly DeviceSerialProperty As DependencyProperty = DependencyProperty.Register("DeviceSerial", GetType(String), GetType(ucConnectionInfo), New FrameworkPropertyMetadata(""))
    Public Property DeviceSerial As String
        Set(value As String)
            SetValue(DeviceSerialProperty, value)
        End Set
        Get
            Return GetValue(DeviceSerialProperty)
        End Get
    End Property

    Public Property BatteryPercent As Double
        Set(value As Double)
            If _BatteryPercent <> value Then
                _BatteryPercent = value
                RaisePropertyChanged("BatteryPercent")
            End If
        End Set
        Get
            Return _BatteryPercent
        End Get
    End Property
    Public Property IsOnPowerSupply As Boolean
        Set(value As Boolean)
            If _IsOnPowerSupply <> value Then
                _IsOnPowerSupply = value
                RaisePropertyChanged("IsOnPowerSupply")
            End If
        End Set
        Get
            Return _IsOnPowerSupply
        End Get
    End Property

    Public Shared ReadOnly IsConnectedProperty As DependencyProperty = DependencyProperty.Register("IsConnected", GetType(Boolean), GetType(ucConnectionInfo), New FrameworkPropertyMetadata(False))
    Public Property IsConnected As Boolean
        Set(value As Boolean)
            SetValue(IsConnectedProperty, value)
        End Set
        Get
            Return GetValue(IsConnectedProperty)
        End Get
    End Property

    Public Shared ReadOnly IsReadyProperty As DependencyProperty = DependencyProperty.Register("IsReady", GetType(Boolean), GetType(ucConnectionInfo), New FrameworkPropertyMetadata(False))
    Public Property IsReady As Boolean
        Set(value As Boolean)
            SetValue(IsReadyProperty, value)
        End Set
        Get
            Return GetValue(IsReadyProperty)
        End Get
    End Property

    Public Shared ReadOnly IsBusyProperty As DependencyProperty = DependencyProperty.Register("IsBusy", GetType(Boolean), GetType(ucConnectionInfo), New FrameworkPropertyMetadata(False))
    Public Property IsBusy As Boolean
        Set(value As Boolean)
            SetValue(IsBusyProperty, value)
        End Set
        Get
            Return GetValue(IsBusyProperty)
        End Get
    End Property


    Private _Time As TimeSpan = TimeSpan.FromSeconds(0)
    ''' <summary>
    ''' Set after one decreasing Time value, so the LCD timer starts only on the second consecutive
    ''' decrease; any non-decreasing value clears it.
    ''' </summary>
    Private _StartAllowed As Boolean
    Public Property Time As TimeSpan
        Set(value As TimeSpan)
            If _Time <> value Then
                ' True when the new value is smaller than the current one. From 0, setting 10 s
                ' clears _StartAllowed, 9 s sets it, and 8 s then starts the timer.
                Dim IsIncrement As Boolean = value < _Time
                _Time = value
                SetTimeLcd(_Time)
                If TmrLcdPt Is Nothing Then
                    TmrLcdPt = New DispatcherTimer
                    TmrLcdPt.Interval = TimeSpan.FromMilliseconds(500)
                End If
                _LastLcdTime = DateTime.Now
                If IsIncrement Then
                    If _StartAllowed Then TmrLcdPt.Start()
                    _StartAllowed = True
                Else
                    _StartAllowed = False
                End If
                RaisePropertyChanged("Time")
            End If
        End Set
        Get
            Return _Time
        End Get
    End Property

    ''' <summary>
    ''' Formats the time as "hh:mm:ss" and reads single digits at positions 0, 1, 3, 4, 6 and 7;
    ''' 1:02:35 gives 0,1,0,2,3,5. TimeSpan.Hours drops whole days, and a conversion failure is
    ''' swallowed, leaving the previous digits.
    ''' </summary>
    Private Sub SetTimeLcd(ts As TimeSpan)
        _TimeTmp = ts
        Dim tsTxt = String.Format("{0:00}:{1:00}:{2:00}", ts.Hours, ts.Minutes, ts.Seconds)
        Try
            Lcd1.Value = CInt(tsTxt.Substring(0, 1))
            Lcd2.Value = CInt(tsTxt.Substring(1, 1))
            Lcd3.Value = CInt(tsTxt.Substring(3, 1))
            Lcd4.Value = CInt(tsTxt.Substring(4, 1))
            Lcd5.Value = CInt(tsTxt.Substring(6, 1))
            Lcd6.Value = CInt(tsTxt.Substring(7, 1))
            ' The hour digits and their grid are shown only when at least one hour remains.
            If ts.Hours > 0 Then
                Me.Lcd1.Visibility = Windows.Visibility.Visible
                Me.Lcd2.Visibility = Windows.Visibility.Visible
                Me.HourLcdGrid.Visibility = Windows.Visibility.Visible
            Else
                Me.Lcd1.Visibility = Windows.Visibility.Hidden
                Me.Lcd2.Visibility = Windows.Visibility.Hidden
                Me.HourLcdGrid.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private _Distributor As String = ""
    Public Property Distributor As String
        Set(value As String)
            If _Distributor <> value Then
                _Distributor = value
                RaisePropertyChanged("Distributor")
            End If
        End Set
        Get
            Return _Distributor
        End Get
    End Property
#End Region

#Region "SetProcessing"
    ''' <summary>
    ''' Stop followed by Start restarts the five-second countdown, so the message stays visible for
    ''' five seconds after the latest call.
    ''' </summary>
    Public Sub SetProcessing1(Value As String)
        Me.Dispatcher.BeginInvoke(Sub()
                                      Me.TmrProcessingHide1.Stop()
                                      Me.TmrProcessingHide1.Start()
                                      Me.txtProcessing1.Text = Value
                                      Me.ProcessingGrid1.Visibility = Windows.Visibility.Visible
                                  End Sub)
    End Sub
    Public Sub SetProcessing2(Value As String)
        Me.Dispatcher.BeginInvoke(Sub()
                                      Me.TmrProcessingHide2.Stop()
                                      Me.TmrProcessingHide2.Start()
                                      Me.txtProcessing2.Text = Value
                                      Me.ProcessingGrid2.Visibility = Windows.Visibility.Visible
                                  End Sub)
    End Sub
#End Region

    Private Sub ucConnectionInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    ''' <summary>
    ''' Both timers must exist before any SetProcessing call, because those methods stop and start
    ''' them without checking for Nothing.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.ChildConnectionPanel.DataContext = Me
        ' Making the control its own DataContext lets the XAML bind to its properties without
        ' outside setup.
        Me.DataContext = Me

        Me.TimePanel.Visibility = Windows.Visibility.Hidden
        Me.txtTimeCaption.Visibility = Windows.Visibility.Hidden

        TmrProcessingHide1 = New DispatcherTimer
        TmrProcessingHide1.Interval = TimeSpan.FromMilliseconds(5000)
        TmrProcessingHide2 = New DispatcherTimer
        TmrProcessingHide2.Interval = TimeSpan.FromMilliseconds(5000)
        Me.ProcessingGrid1.Visibility = Windows.Visibility.Hidden
        Me.ProcessingGrid2.Visibility = Windows.Visibility.Hidden


    End Sub

    ''' <summary>
    ''' Both images raise DeviceConnectionRequest with Nothing instead of a device name.
    ''' </summary>
    Private Sub Image2_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Image2.MouseLeftButtonDown, Image1.MouseLeftButtonDown
        RaiseEvent DeviceConnectionRequest(Nothing)
    End Sub

    ''' <summary>
    ''' Runs every 500 ms and alternates between hiding and showing LcdPt2; each show step also
    ''' subtracts one second from the displayed time, so the display counts down once per second
    ''' between Time updates.
    ''' </summary>
    Private Sub TmrLcdPt_Tick(sender As Object, e As EventArgs) Handles TmrLcdPt.Tick
        If Me.LcdPt2.Visibility = Windows.Visibility.Visible Then
            Me.LcdPt2.Visibility = Windows.Visibility.Hidden
        Else
            Dim ts = _TimeTmp.Subtract(TimeSpan.FromSeconds(1))
            ' The display stops at zero instead of going negative.
            If ts.TotalSeconds >= 0 Then SetTimeLcd(ts)
            Me.LcdPt2.Visibility = Windows.Visibility.Visible
        End If
        ' Once _StartAllowed is cleared or 15 seconds pass without a Time update, the display
        ' snaps back to the real Time, the timer stops and the clock is hidden; otherwise the
        ' clock stays visible.
        If Not _StartAllowed Or DateTime.Now.Subtract(_LastLcdTime).TotalSeconds > 15 Then
            SetTimeLcd(Me.Time)
            TmrLcdPt.Stop()
            Me.TimePanel.Visibility = Windows.Visibility.Hidden
            Me.txtTimeCaption.Visibility = Windows.Visibility.Hidden
        Else
            Me.TimePanel.Visibility = Windows.Visibility.Visible
            Me.txtTimeCaption.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    Private Sub TmrProcessingHide1_Tick(sender As Object, e As EventArgs) Handles TmrProcessingHide1.Tick
        TmrProcessingHide1.Stop()
        Me.ProcessingGrid1.Visibility = Windows.Visibility.Hidden
    End Sub
    Private Sub TmrProcessingHide2_Tick(sender As Object, e As EventArgs) Handles TmrProcessingHide2.Tick
        TmrProcessingHide2.Stop()
        Me.ProcessingGrid2.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Opens the Windows Device Manager console; a failure to launch is ignored.
    ''' </summary>
    Private Sub btnDevice_Click(sender As Object, e As MouseButtonEventArgs) Handles txtDeviceCaption.MouseLeftButtonDown
        Try
            Process.Start("devmgmt.msc")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Start of the current press on a connection caption; it holds the construction time until the
    ''' first press.
    ''' </summary>
    Private dtTimer As DateTime = DateTime.Now
    Private Sub txtDisconnectedCaption_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtDisconnectedCaption.MouseLeftButtonDown, txtConnectedCaption.MouseLeftButtonDown
        dtTimer = DateTime.Now
    End Sub

    ''' <summary>
    ''' A press held for more than 3000 ms counts as a long press and asks for the remote terminal;
    ''' shorter clicks do nothing.
    ''' </summary>
    Private Sub txtDisconnectedCaption_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles txtDisconnectedCaption.MouseLeftButtonUp, txtConnectedCaption.MouseLeftButtonUp
        Dim SpanDif = DateTime.Now.Subtract(dtTimer)
        If SpanDif.TotalMilliseconds > 3000 Then
            RaiseEvent RequestForShowRemoteTerminal()
        End If
    End Sub

    ''' <summary>
    ''' Disables the button at once, then on the dispatcher looks for the configuration program up
    ''' to ten folders upward. If found, it starts the program elevated through the "runas" verb
    ''' with "/mode=device". Any failure, including a declined elevation prompt, is swallowed.
    ''' </summary>
    Private Sub btnSetup_Click(sender As Object, e As RoutedEventArgs) Handles btnSetup.Click
        btnSetup.IsEnabled = False
        Me.Dispatcher.BeginInvoke(Sub()
                                      Try
                                          Dim LevelBack = 10
                                          Dim fi As FileInfo = Nothing
                                          Dim di As New DirectoryInfo(SystemMain.AppPath)
                                          CallConfigRekursive(di, LevelBack, fi)
                                          If fi IsNot Nothing Then
                                              Dim psi As New ProcessStartInfo(fi.FullName, "/mode=device")
                                              psi.Verb = "runas"
                                              Dim proc = Process.Start(psi)
                                          End If
                                      Catch ex As Exception

                                      End Try
                                      ' A background thread re-enables the button after five
                                      ' seconds whether or not the launch succeeded, which blocks
                                      ' repeated clicks during that time.
                                      Dim th As New System.Threading.Thread(AddressOf EnableSetup)
                                      th.IsBackground = True
                                      th.Start()
                                  End Sub)
    End Sub
    Private Sub EnableSetup()
        System.Threading.Thread.Sleep(5000)
        Me.Dispatcher.BeginInvoke(Sub()
                                      btnSetup.IsEnabled = True
                                  End Sub)
    End Sub

    ''' <summary>
    ''' Checks di first and then each parent folder in turn, decrementing the ByRef LevelBack once
    ''' per folder. It stops when the counter reaches zero or fi has been set, so the nearest folder
    ''' holding the file wins; from a start folder of A\B\bin it checks bin, then B, then A.
    ''' </summary>
    Private Sub CallConfigRekursive(di As DirectoryInfo, ByRef LevelBack As Integer, ByRef fi As FileInfo)
        If LevelBack <= 0 Then Return
        If fi IsNot Nothing Then Return
        Dim filter = "F-SCANT Config.exe"
        Dim l = New List(Of FileInfo)
        l.AddRange(di.GetFiles(filter, SearchOption.TopDirectoryOnly))
        ' The filter contains no wildcard, so at most one file matches per folder.
        If l.Count > 0 Then fi = l(0)
        LevelBack = LevelBack - 1
        CallConfigRekursive(di.Parent, LevelBack, fi)
    End Sub
End Class
