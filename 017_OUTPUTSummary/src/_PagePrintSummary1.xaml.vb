' A frame shows either the print summary page or the configuration page. Each page is created on
' first use and reused afterwards. Both summary buttons set the page's list mode and then navigate
' to it and start it. Print and save-HTML are enabled only while the frame's content is the
' summary page, and this is rechecked on every navigation. Clear asks for confirmation and then
' raises RequestForClearAll for listeners to handle.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Navigation

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Public Partial Class MainWindow


    ''' <summary>
    ''' Raised only after the user answers Yes to the clear confirmation; this window deletes
    ''' nothing itself.
    ''' </summary>
    Public Event RequestForClearAll()

    ''' <summary>
    ''' Shared so other code can reach the frame's navigation service. It is assigned in the
    ''' constructor and assigned again on Loaded, after the first navigation.
    ''' </summary>
    Public Shared NavService As NavigationService
    Private WithEvents _PagePrintSummary1 As PagePrintSummary1
    ''' <summary>
    ''' Lazy creation keeps a single instance, so navigating back shows the same page with its
    ''' state. That single instance is also what CheckPrinting compares against by reference.
    ''' </summary>
    Private ReadOnly Property PagePrintSummary1 As PagePrintSummary1
        Get
            If _PagePrintSummary1 Is Nothing Then _PagePrintSummary1 = New PagePrintSummary1
            Return _PagePrintSummary1
        End Get
    End Property

    Private _PageConfig As PageConfiguration
    Private ReadOnly Property PageConfig As PageConfiguration
        Get
            If _PageConfig Is Nothing Then _PageConfig = New PageConfiguration
            Return _PageConfig
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        NavService = Frame1.NavigationService
    End Sub

#Region "Buttons"

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Frame1.Navigate(PagePrintSummary1)
        NavService = Frame1.NavigationService
    End Sub

    Private Sub btnConfiguration_Checked(sender As Object, e As RoutedEventArgs) Handles btnConfiguration.Click
        Frame1.Navigate(PageConfig)
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        ' Only Yes raises the event; any other answer leaves the data as it is.
        If System.Windows.MessageBox.Show("Attention!  This operation can not be reverted! Sure to delete all data and results?", "", System.Windows.MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
            RaiseEvent RequestForClearAll()
        Else
            'Do nothing
        End If
    End Sub

    Private Sub Frame1_Navigated(sender As Object, e As NavigationEventArgs) Handles Frame1.Navigated
        CheckPrinting()
    End Sub

    Private Sub Frame1_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles Frame1.Navigating
        CheckPrinting()
    End Sub

    Private Sub CheckPrinting()
        ' Is compares by reference, so only the cached summary instance enables printing and
        ' saving.
        If NavService.Content Is PagePrintSummary1 Then
            btnPrint.IsEnabled = True
            btnSaveHtml.IsEnabled = True
        Else
            btnPrint.IsEnabled = False
            btnSaveHtml.IsEnabled = False
        End If
    End Sub


    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        Dim sUserName As String
        Try
            sUserName = clsOutputSummary._UserInfo.GetName
        Catch ex As Exception
        End Try

        ' BeginInvoke queues the print on the dispatcher, so it runs after this click handler has
        ' returned.
        Me.Dispatcher.BeginInvoke(Sub()
                                      PagePrintSummary1.PrintNow()
                                  End Sub)
    End Sub

    Private Sub btnSaveHtml_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveHtml.Click
        ' "na" remains the name if the user lookup throws; the exception is swallowed so saving
        ' still goes ahead.
        Dim sUserName As String = "na"
        Try
            sUserName = clsOutputSummary._UserInfo.GetName
        Catch ex As Exception
        End Try
        PagePrintSummary1.SaveNow(sUserName)
    End Sub

    Private Sub btnSummary1_Click(sender As Object, e As RoutedEventArgs) Handles btnSummary1.Click
        ' HugeList is the only difference between the two summary buttons: False here, True in
        ' btnSummary2.
        PagePrintSummary1.HugeList = False
        Frame1.Navigate(PagePrintSummary1)
        PagePrintSummary1.Start()
    End Sub

    Private Sub btnSummary2_Click(sender As Object, e As RoutedEventArgs) Handles btnSummary2.Click
        PagePrintSummary1.HugeList = True
        Frame1.Navigate(PagePrintSummary1)
        PagePrintSummary1.Start()
    End Sub

#End Region

#Region "EventPagePrintSummary1"

    Private Sub _PagePrintSummary1_Loaded(sender As Object, e As RoutedEventArgs) Handles _PagePrintSummary1.Loaded

    End Sub

#End Region

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

    End Sub

End Class
