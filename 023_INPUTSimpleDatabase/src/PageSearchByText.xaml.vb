' Lets the user enter free text and start a text search by button or Enter. It hands the search to
' the database view through PageSearchStart's shared fields (mode Text, the text, SearchDone
' cleared) and then navigates to the shared view page. On load it fills the title and description
' from the language object.
Imports System.Windows
Imports System.Windows.Input

Partial Public Class PageSearchByText

    Public Shared SearchString As String

    ''' <summary>
    ''' Start the search
    ''' </summary>
    Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click

        SearchString = txtSearchText.Text

        ' The database view page gets these three shared values as its search request, and
        ' SearchDone is set back to False on every start.
        PageSearchStart.SearchMode = PageSearchStart.SearchModeEnum.Text
        PageSearchStart.SearchText = txtSearchText.Text
        PageSearchStart.SearchDone = False

        MainWindow.NavigationService.Navigate(Application.PageDatabaseViewInstance)

    End Sub

    Private Sub txtSearchText_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchText.KeyDown

        If e.Key <> Key.Return Then Exit Sub

        ' Enter reuses the click handler with Nothing arguments, which it never reads, so a
        ' disabled button blocks Enter as well.
        If btnStart.IsEnabled Then btnStart_Click(Nothing, Nothing)

    End Sub

    Private Sub txtSearchText_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtSearchText.GotFocus

        txtSearchText.SelectAll()

    End Sub

    Private Sub PageSearchByText_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' A missing language object is created only when a debugger is attached, so in normal runs
        ' the GetWord calls below need LanguageItem to be set already.
        If System.Diagnostics.Debugger.IsAttached Then
            If clsSimpleDatabase.LanguageItem Is Nothing Then clsSimpleDatabase.LanguageItem = New TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
        End If

        clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileKeyword.Title", txtTitle.Text)
        clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileKeyword.Description", txtDescription.Text)

    End Sub

End Class
