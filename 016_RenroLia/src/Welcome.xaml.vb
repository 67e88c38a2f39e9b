' Shows the installer's welcome page, puts the application name into its texts and switches to the
' uninstall text for uninstall runs. Start replays the blend-in storyboard and writes log lines.
' When the storyboard completes, the page raises Finished if it has loaded; otherwise it replays
' the storyboard until Loaded fires or more than three seconds have passed since construction.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.ComponentModel

Partial Public Class Welcome_page
    Inherits Page
    Implements Install.IPage

    Public Event Finished As Install.IPage.FinishedEventHandler Implements Install.IPage.Finished

    Public Property Index As Integer Implements Install.IPage.Index

    Public Sub Cancel() Implements Install.IPage.Cancel
        Dim sb = DirectCast(LayoutRoot.Resources("storyboardBlendIn"), Storyboard)
        sb.Stop()
    End Sub

    Public Sub Start() Implements Install.IPage.Start
        Dim sb = DirectCast(LayoutRoot.Resources("storyboardBlendIn"), Storyboard)
        sb.Stop()
        sb.Begin()
        Application.Log("Welcome.xaml", "Start")
        Application.Log("Welcome:ComputerName", My.Computer.Name)
    End Sub

    Public ReadOnly Property Successfully As SELREREX.Enumerations.ProcessEnum Implements Install.IPage.Successfully
        Get
            Return SELREREX.Enumerations.ProcessEnum.Successfully
        End Get
    End Property

    ''' <summary>
    ''' Example: a completion within three seconds and before Loaded calls Start again; one after
    ''' three seconds sets the flag and replays once more, so the next completion raises Finished.
    ''' </summary>
    Private Sub storyboardBlendIn_Completed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not _IsLoaded Then
            If DateTime.Now.Subtract(StartDate).TotalSeconds > 3 Then _IsLoaded = True
            Start()
        Else
            RaiseEvent Finished(Me, Successfully)
            Application.Log("Welcome.xaml", "Completed")
        End If
    End Sub

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' The root stays fully transparent until a storyboard runs.
        LayoutRoot.Opacity = 0
        Init()
    End Sub

    ''' <summary>
    ''' Calling this again from Loaded changes nothing already replaced, because the placeholder is
    ''' gone after the first pass.
    ''' </summary>
    Private Sub Init()
        txtTitle.Text = txtTitle.Text.Replace("%ApplicationName%", Application.ApplicationName)
        txtContent1Install.Text = txtContent1Install.Text.Replace("%ApplicationName%", Application.ApplicationName)
        txtContent1Uninstall.Text = txtContent1Uninstall.Text.Replace("%ApplicationName%", Application.ApplicationName)
        ' Only the value 1 switches to the uninstall text; other values keep the visibility set in
        ' XAML.
        If Application.IsUninstaller = 1 Then
            txtContent1Install.Visibility = Windows.Visibility.Collapsed
            txtContent1Uninstall.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private _IsLoaded As Boolean = False
    ''' <summary>
    ''' Taken when the page object is created; it measures the three-second fallback.
    ''' </summary>
    Private StartDate As DateTime = DateTime.Now
    Private Sub Welcome_page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Init()
        ' From here on, the next storyboard completion raises Finished.
        _IsLoaded = True
    End Sub

End Class
