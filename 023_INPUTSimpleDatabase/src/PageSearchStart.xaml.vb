' Shows a page of tiles for choosing a search type. Checking most tiles starts a 500 ms timer, and
' its tick unchecks that tile and navigates to the URI built from the tile's Tag. The full-view
' tile skips the timer and goes straight to the database view in FullList mode. Tile texts come
' from the shared language object on load and on its LanguageChanged and ReadKeys events. Loaded
' unchecks all tiles and, if the analyze flag is set, acts as if the analyze tile was checked.
Option Strict On
Option Explicit On

Imports System.Windows
Imports FrequencyInterfaceLibrary
Imports TB_Language_Editor.TB.SystemMain.Language
Imports System.ComponentModel

Partial Public Class PageSearchStart

    ''' <summary>
    ''' GenerateSearchFrequencies calls Stop then Start, which restarts the 500 ms interval, so
    ''' calls that come close together push the tick back.
    ''' </summary>
    Private WithEvents TmrSearchFrequencies As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Delays navigation by 500 ms after a tile is checked, and it stops itself in Tick so it fires
    ''' once.
    ''' </summary>
    Private WithEvents TmrTileClicked As System.Windows.Threading.DispatcherTimer


    Public Enum SearchModeEnum
        None = 0
        Text = 1
        Frequency = 2
        Tag = 3
        FullList = 4

    End Enum

    ''' <summary>
    ''' These are shared, so they are set here and by PageSearchByText just before navigating.
    ''' </summary>
    Public Shared SearchMode As SearchModeEnum
    Public Shared SearchText As String

    Public Shared SearchDone As Boolean
    ''' <summary>
    ''' Holds the tile checked last, and the tick handler reads it to uncheck the tile and take its
    ''' Tag.
    ''' </summary>
    Private TileTmp As ucTitleCheckBox


    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TmrSearchFrequencies = New System.Windows.Threading.DispatcherTimer
        TmrSearchFrequencies.Interval = TimeSpan.FromMilliseconds(500)

        TmrTileClicked = New System.Windows.Threading.DispatcherTimer
        TmrTileClicked.Interval = TimeSpan.FromMilliseconds(500)

        ' Assigning this WithEvents field attaches the LanguageChanged and ReadKeys handlers to
        ' this object.
        cLanguage = clsSimpleDatabase.LanguageItem

    End Sub

    Private Sub GenerateSearchFrequencies()

        TmrSearchFrequencies.Stop()
        TmrSearchFrequencies.Start()

    End Sub

    ''' <summary>
    ''' Builds entries such as a converted frequency followed by "(MV=07)" when MeasureValuePercent
    ''' is 7, each ended by ";". Items with frequency 0 or not selected are skipped.
    ''' </summary>
    <Obsolete()>
    Private Sub GenerateSearchFrequenciesNow()

        Dim SearchText As New System.Text.StringBuilder


        If clsSimpleDatabase.SearchFrequencyItemsPublic IsNot Nothing Then
            For Each Item As FrequencySet In clsSimpleDatabase.SearchFrequencyItemsPublic
                If Item.Frequency = 0 Then Continue For
                If Not Item.IsSelected Then Continue For
                SearchText.Append(MAINInterface.TB.Math.modMath.HzToKhzMhz(CSng(Item.Frequency), False))
                If Item.MeasureValuePercent > 0 Then
                    SearchText.Append("(MV=" & Item.MeasureValuePercent.ToString("00") & ")")
                End If
                SearchText.Append(";")
            Next
        End If

    End Sub

    Private Sub PageSearchStart_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Languagecheck
        If Not cLanguage Is clsSimpleDatabase.LanguageItem Then
            cLanguage = clsSimpleDatabase.LanguageItem
        End If
        RefreshLanguage(False)

        ' Each child of WrapPanel1 is cast to ucTitleCheckBox. Unchecking clears tiles left
        ' checked from an earlier visit.
        For Each ActTile As INPUT___SimpleDatabase.ucTitleCheckBox In WrapPanel1.Children
            ActTile.IsChecked = False
        Next
        CheckStartAnalyze()
    End Sub

    Sub CheckStartAnalyze()
        ' Checking TileAnalyze in code runs the same delayed navigation without a user click.
        If clsSimpleDatabase._AnalyzeNow = True Then
            ucTitleCheckBox_CheckedChanged(TileAnalyze, True)
        End If
    End Sub

#Region "Language support"
    Private WithEvents cLanguage As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011

    Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged

        RefreshLanguage(False)

    End Sub

    Private Sub cLanguage_ReadKeys(ByRef KeyList As System.Collections.Generic.List(Of String)) Handles cLanguage.ReadKeys

        ' With True, GetWord may generate keys that are missing.
        RefreshLanguage(True)

    End Sub

    Private Sub RefreshLanguage(ByVal AutoGenerateIfNotAvailable As Boolean)


        If cLanguage Is Nothing Then Exit Sub

        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileKeyword.Title", TileKeyword.Title, AutoGenerateIfNotAvailable)
        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileKeyword.Description", TileKeyword.Description, AutoGenerateIfNotAvailable)
        ' Keeps only the text before the first period, so "Find entries. Type words" becomes "Find
        ' entries". Text with no period stays as it is.
        If TileKeyword.Description.Contains(".") Then TileKeyword.Description = TileKeyword.Description.Substring(0, TileKeyword.Description.IndexOf("."))

        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileAnalyze.Title", TileAnalyze.Title, AutoGenerateIfNotAvailable)
        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileAnalyze.Description", TileAnalyze.Description, AutoGenerateIfNotAvailable)
        If TileAnalyze.Description.Contains(".") Then TileAnalyze.Description = TileAnalyze.Description.Substring(0, TileAnalyze.Description.IndexOf("."))

        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileFrequency.Title", TileFrequency.Title, AutoGenerateIfNotAvailable)
        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileFrequency.Description", TileFrequency.Description, AutoGenerateIfNotAvailable)
        If TileFrequency.Description.Contains(".") Then TileFrequency.Description = TileFrequency.Description.Substring(0, TileFrequency.Description.IndexOf("."))

        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileTag.Title", TileTag.Title, AutoGenerateIfNotAvailable)
        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileTag.Description", TileTag.Description, AutoGenerateIfNotAvailable)
        If TileTag.Description.Contains(".") Then TileTag.Description = TileTag.Description.Substring(0, TileTag.Description.IndexOf("."))

        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileFullView.Title", TileFullView.Title, AutoGenerateIfNotAvailable)
        cLanguage.GetWord("SimpleDatabase.PageSearchStart.TileFullView.Description", TileFullView.Description, AutoGenerateIfNotAvailable)
        If TileFullView.Description.Contains(".") Then TileFullView.Description = TileFullView.Description.Substring(0, TileFullView.Description.IndexOf("."))


    End Sub

#End Region

    Private Sub TmrTileClicked_Tick(sender As Object, e As EventArgs) Handles TmrTileClicked.Tick

        ' Stopping first makes the timer fire only once, and unchecking leaves the tile ready for
        ' the next visit.
        TmrTileClicked.Stop()
        TileTmp.IsChecked = False

        SearchDone = False
        MainWindow.NavigationService.Navigate(MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri(TileTmp.Tag.ToString))
    End Sub

    Private Sub ucTitleCheckBox_CheckedChanged(sender As ucTitleCheckBox, NewValue As Boolean, Optional Key As String = "")
        ' Unchecking from Loaded or from the tick ends here, so only a check starts navigation.
        If NewValue = False Then Exit Sub

        'Start the search
        TileTmp = sender
        ' If another tile is checked before the tick, TileTmp is overwritten, so the tick uses the
        ' tile checked last.
        TmrTileClicked.Start()

    End Sub

    Private Sub TileFullView_CheckedChanged(sender As ucTitleCheckBox, NewValue As Boolean, Optional Key As String = "")
        If NewValue = False Then Exit Sub

        'Start the search
        TileTmp = sender

        ' Nothing unchecks this tile here, so it stays checked until Loaded clears it on the next
        ' visit.
        SearchMode = SearchModeEnum.FullList
        SearchText = ""
        SearchDone = False
        MainWindow.NavigationService.Navigate(Application.PageDatabaseViewInstance)

    End Sub

End Class
