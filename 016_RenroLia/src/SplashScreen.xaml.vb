' Shows a borderless-sized splash window for two seconds. The picture comes from
' Images\Splash.bmp, .jpg or .png under the application path, checked in that order, and otherwise
' from a web image URI. A fast timer keeps resizing the window to the picture's actual size and
' centres it on the screen. A second timer closes the window and stops both timers.
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Partial Public Class SplashScreen
    Inherits System.Windows.Window

    Private WithEvents Tmr As New DispatcherTimer
    Private WithEvents TmrIsDownloading As New DispatcherTimer
    Private Sub SplashScreen_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub Init()
        ' A 1 ms interval makes the resize timer fire as often as the dispatcher allows, so the
        ' window follows the image as soon as it has a size.
        TmrIsDownloading.Interval = TimeSpan.FromMilliseconds(1)
        Dim FileInfo As New IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "Images\Splash.bmp")
        If FileInfo.Exists = False Then
            FileInfo = New IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "Images\Splash.jpg")
        End If
        If FileInfo.Exists = False Then
            FileInfo = New IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "Images\Splash.png")
        End If
        ' Only the first existing file is used, so a .bmp wins over a .jpg and a .png.
        If FileInfo.Exists = True Then
            Me.Tmr.Interval = TimeSpan.FromMilliseconds(2000)
            Dim im As New BitmapImage(New Uri(FileInfo.FullName, UriKind.Absolute))
            AddHandler im.DownloadCompleted, AddressOf BitmapImage1_DownloadCompleted

            ' Stretch None keeps the picture at its own pixel size, which the resize timer then
            ' copies to the window.
            Me.img1.Stretch = System.Windows.Media.Stretch.None
            Me.img1.Source = im
            ' A local or a downloaded picture both start the resize timer, so the window
            ' takes the picture's size.
            TmrIsDownloading.Start()
        Else
            Me.Tmr.Interval = TimeSpan.FromMilliseconds(2000)
            Dim im As New BitmapImage(SELREREX.Web.WPF.modWeb.GetNavigationUri("images/SELREREX-Installer.png"))
            AddHandler im.DownloadCompleted, AddressOf BitmapImage1_DownloadCompleted
            Me.img1.Stretch = System.Windows.Media.Stretch.None
            Me.img1.Source = im
            TmrIsDownloading.Start()
        End If
        Tmr.Start()
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' The window starts at 10x10 so nothing large shows before the picture's size is known.
        Me.Width = 10
        Me.Height = 10

        ' Hier werden alle Initialisierungen nach dem Aufruf von InitializeComponent() hinzugefügt.
        Init()
    End Sub

    Private Sub Tmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tmr.Tick
        ' Both timers are stopped here, otherwise the resize timer would keep firing for a closed
        ' window.
        Tmr.Stop()
        TmrIsDownloading.Stop()
        Me.Close()
    End Sub

    Private Sub BitmapImage1_DownloadCompleted(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub TmrIsDownloading_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrIsDownloading.Tick
        If Not Me.img1 Is Nothing Then
            Me.Width = Me.img1.ActualWidth
            Me.Height = Me.img1.ActualHeight
            ' Centring uses the full screen bounds. For example, a 1920 px screen and a 600 px
            ' picture give Left = (1920 - 600) / 2 = 660.
            Me.Left = (My.Computer.Screen.Bounds.Width - Me.Width) / 2
            Me.Top = (My.Computer.Screen.Bounds.Height - Me.Height) / 2
        End If
    End Sub
    Private Delegate Sub NoArgDelegate()
End Class
