' Hosts a navigation frame that opens on the shared search-start page and offers home and analyze
' buttons. On first load the frame's navigation service is stored in a shared field so other code
' can navigate. Going home repeats GoBack on a 10 ms timer until the back stack is empty or five
' seconds pass.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Navigation
Imports TB.SimpleTransmitterDatabase
Imports TB_Language_Editor.TB.SystemMain.Language

Public Class MainWindow
    Implements INotifyPropertyChanged

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Shared NavigationService As NavigationService

    Private WithEvents TmrBack As System.Windows.Threading.DispatcherTimer
    Private dtGoHomeStart As Date
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Sub GoHome()
        dtGoHomeStart = Date.Now
        If TmrBack Is Nothing Then
            TmrBack = New System.Windows.Threading.DispatcherTimer
            TmrBack.Interval = TimeSpan.FromMilliseconds(10)
        End If
        TmrBack.Start()
    End Sub

    Private Sub Frame1_Navigated(sender As Object, e As NavigationEventArgs) Handles Frame1.Navigated
        Me.btnHome.IsEnabled = Me.Frame1.NavigationService.CanGoBack
    End Sub

    Private Sub btnHome_Click(sender As Object, e As RoutedEventArgs) Handles btnHome.Click
        GoHome()
    End Sub
    Private Sub TmrBack_Tick(sender As Object, e As EventArgs) Handles TmrBack.Tick
        ' Each tick steps back one page. The walk stops at the first page, when CanGoBack turns
        ' false, or after five seconds measured from the last GoHome call, even if pages remain.
        If Date.Now.Subtract(dtGoHomeStart).TotalSeconds <= 5 AndAlso Me.Frame1.CanGoBack Then
            Me.Frame1.GoBack()
        Else
            TmrBack.Stop()
        End If
    End Sub

    Public Sub InitGuiNow()
        Try
            ' Only the first call stores the service and navigates, so later loads don't push the
            ' start page again.
            If MainWindow.NavigationService Is Nothing Then
                MainWindow.NavigationService = Me.Frame1.NavigationService
                MainWindow.NavigationService.Navigate(Application.PageSearchStartInstance)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        InitGuiNow()
        Me.Frame1_Navigated(Nothing, Nothing)
        Try
            clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileAnalyze.Title", Me.btnAnalyze.ToolTip, False)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnAnalyze_Click(sender As Object, e As RoutedEventArgs) Handles btnAnalyze.Click

        NavigationService.Navigate(Application.PageSearchStartInstance)
        clsSimpleDatabase._AnalyzeNow = True
        ' The check is deferred through the dispatcher so it runs after the flag is set and the
        ' navigation request is queued.
        Me.Dispatcher.BeginInvoke(Sub() Application.PageSearchStartInstance.CheckStartAnalyze())
    End Sub
End Class
