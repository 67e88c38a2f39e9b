' Provides a WPF page for editing the translations of the currently selected language in a data
' grid, with tools to search it, copy and paste words between languages, merge duplicate keys and
' pick the target language for automatic translation. Data comes from
' cShared.cLang.SelectedLanguageItem into LanguageItem, whose setter binds the grid to its
' WordCollection. UpdateData routes every refresh onto the dispatcher thread. State shared with
' other pages lives in cShared: the clipboard list, the content-changed flag, the chosen Google
' language and the navigation service.
Imports System.Windows
Imports TB_Language_Editor.TB.SystemMain
Imports TB_Language_Editor.TB.SystemMain.Language


Public Class PageTranslate
    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' Set only while UpdateGoogleBox refills the combo box, so the SelectionChanged handler
    ''' ignores selections made by code and leaves cShared.GoogleLanguage and the stored index
    ''' alone.
    ''' </summary>
    Dim _UpdateActive As Boolean
    ''' <summary>
    ''' Declared WithEvents so the LanguageChanged and ReadKeys handlers at the end of the class
    ''' fire; reassigning it moves those subscriptions to the new object.
    ''' </summary>
    Private WithEvents cLanguage As Language.clsLanguage2011
    Private _LanguageItem As clsWordItems
    ''' <summary>
    ''' Assigning a value always rebinds the grid to the full WordCollection, even when the value is
    ''' unchanged, which is how btnCancelSearch_Click drops a search filter.
    ''' </summary>
    Property LanguageItem As clsWordItems
        Get
            Return _LanguageItem
        End Get
        Set(ByVal value As clsWordItems)
            _LanguageItem = value
            If _LanguageItem IsNot Nothing Then
                dgvLanguageTranslator.ItemsSource = _LanguageItem.WordCollection
            Else
                dgvLanguageTranslator.ItemsSource = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' UpdateData runs first so _LanguageItem is set before UpdateGoogleBox compares the grid
    ''' binding against it.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdateData()
        UpdateGoogleBox()
    End Sub
    ''' <summary>
    ''' CheckAccess is false when the call comes from another thread, for example a language event;
    ''' BeginInvoke then queues the refresh, so it may finish after this method returns.
    ''' </summary>
    Public Sub UpdateData()
        If Dispatcher.CheckAccess() = False Then
            Dim d As New NoArgDelegate(AddressOf UpdateDataAsync)
            Dispatcher.BeginInvoke(d)
        Else
            UpdateDataAsync()
        End If
    End Sub
    ''' <summary>
    ''' Always runs on the UI thread; Items.Refresh exceptions, such as during an unfinished cell
    ''' edit, are swallowed so the rebinding still happens.
    ''' </summary>
    Private Sub UpdateDataAsync()
        Try
            dgvLanguageTranslator.Items.Refresh()
        Catch ex As Exception : End Try
        LanguageItem = cShared.cLang.SelectedLanguageItem
        ' Reassigned only when cShared.cLang is a different instance, so event handlers are not
        ' rewired on every refresh.
        If cLanguage IsNot cShared.cLang Then
            cLanguage = cShared.cLang
        End If

        Try
            Me.IsEnabled = False
            dgvLanguageTranslator.Items.Refresh()
        Catch ex As Exception : End Try
        ' Placed outside the Try so the page is re-enabled even if the refresh throws.
        Me.IsEnabled = True
    End Sub
    Private Sub UpdateGoogleBox()
        _UpdateActive = True
        ' Saved before the rebuild and written back afterwards, so the selection can be restored
        ' after the list is recreated.
        Dim LastGoogleLang = LastSelectedGoogleLanguagIndex

        ' Tabs become " - " and line feeds are dropped, leaving one CR per line for the split
        ' below, e.g. "de<TAB>German<CR><LF>" becomes "de - German<CR>".
        Dim Lines As String = My.Resources.MsLanguages
        Lines = Lines.Replace(vbTab, " - ")
        Lines = Lines.Replace(vbLf, "")
        Lines = Lines.Replace(vbCr & vbCr, vbCr)

        cmbGoogleLanguage.Items.Clear()

        ' Rebinds the grid when it shows a search result or a list whose count differs from the
        ' selected language's collection.
        If _LanguageItem IsNot Nothing AndAlso (dgvLanguageTranslator.ItemsSource IsNot _LanguageItem.WordCollection OrElse CType(dgvLanguageTranslator.ItemsSource, List(Of clsWordItem)).Count <> _LanguageItem.WordCollection.Count) Then
            dgvLanguageTranslator.ItemsSource = _LanguageItem.WordCollection
        End If
        Dim GoogleItems As New List(Of String)
        For Each LangLine In Lines.Split(New Char() {ControlChars.Cr})
            LangLine = LangLine.Trim
            If String.IsNullOrEmpty(LangLine) = False AndAlso LangLine.Contains(" - ") Then

                ' The split is at the first " - ": "de - German" gives langCode "de" and
                ' strEnglish "German".
                Dim IdxSplit As Integer = LangLine.IndexOf(" - ")
                Dim strEnglish As String = LangLine.Substring(IdxSplit + " - ".Length)
                Dim langCode As String = LangLine.Substring(0, IdxSplit)

                Dim webItem As String = ""
                ' When web items exist, a name with no case-insensitive match gets its code
                ' prefixed with "!", and matched names are recorded in GoogleItems.
                If PageAutoTranslation.LanguageMsItems.WebItems.Count > 0 Then
                    webItem = (From it In PageAutoTranslation.LanguageMsItems.WebItems Where it.ToLower = strEnglish.Trim.ToLower Select it).FirstOrDefault
                    If webItem Is Nothing Then
                        langCode = "!" & langCode
                    Else
                        GoogleItems.Add(webItem)
                    End If
                End If

                ' Entries are shown as name first, e.g. "German - de", or "German - !de" when
                ' unmatched.
                LangLine = strEnglish & " - " & langCode
                cmbGoogleLanguage.Items.Add(LangLine)
                ' Each entry containing "english" becomes selected, so the last such entry is the
                ' default unless an earlier index is restored below.
                If LangLine.ToLower.Contains("english") Then
                    cmbGoogleLanguage.SelectedIndex = cmbGoogleLanguage.Items.Count - 1
                End If
            End If
        Next
        ' Web languages that matched no resource line are appended as "name - name" so every web
        ' language can be chosen.
        If PageAutoTranslation.LanguageMsItems.WebItems.Count > 0 Then
            For Each GoogLang In PageAutoTranslation.LanguageMsItems.WebItems
                If GoogleItems.Contains(GoogLang) = False Then
                    cmbGoogleLanguage.Items.Add(GoogLang & " - " & GoogLang)
                End If
            Next
        End If
        ' Cleared before restoring so the SelectedIndex assignment below is handled and updates
        ' cShared.GoogleLanguage.
        _UpdateActive = False
        LastSelectedGoogleLanguagIndex = LastGoogleLang
        ' An index beyond the rebuilt list throws; that exception is swallowed and the English
        ' default stays selected.
        Try
            If LastSelectedGoogleLanguagIndex > -1 Then
                cmbGoogleLanguage.SelectedIndex = LastSelectedGoogleLanguagIndex
            End If
        Catch ex As Exception : End Try
    End Sub
    ''' <summary>
    ''' Shared, so the choice survives when a new instance of this page is created.
    ''' </summary>
    Public Shared LastSelectedGoogleLanguagIndex As Integer = -1
    Private Sub cmbGoogleLanguage_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbGoogleLanguage.SelectionChanged
        Try
            If _UpdateActive = False Then
                ' SelectionBoxItem is only a fallback; when an item is selected, its full "name -
                ' code" text replaces it.
                cShared.GoogleLanguage = cmbGoogleLanguage.SelectionBoxItem
                If cmbGoogleLanguage.SelectedItem IsNot Nothing Then
                    cShared.GoogleLanguage = cmbGoogleLanguage.SelectedItem.ToString
                End If
                LastSelectedGoogleLanguagIndex = cmbGoogleLanguage.SelectedIndex
            End If
        Catch ex As Exception
        End Try

    End Sub
    Private Sub btnAutoTranslate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        AutoTranslate()
    End Sub
    ''' <summary>
    ''' Autotranslation is processed
    ''' </summary>
    Sub AutoTranslate()

        Dim strEnglish As String
        If Not Me.Dispatcher.CheckAccess() Then
            strEnglish = ""
        End If

        ' With more than one row selected, SelectedIndex (the first selected row) is handed to the
        ' auto translation page; otherwise -1.
        If dgvLanguageTranslator.SelectedItems.Count > 1 Then
            cShared.FirstSelectedIndex = dgvLanguageTranslator.SelectedIndex
        Else
            cShared.FirstSelectedIndex = -1
        End If

        cShared.NavigationService.Navigate(cShared.PageAutoTranslation)

    End Sub
    ''' <summary>
    ''' Only the grid's source changes; LanguageItem keeps the full list, and the filtered list
    ''' holds the same word objects, so edits in the result change the language itself.
    ''' </summary>
    Private Sub btnSearchDocument_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        dgvLanguageTranslator.ItemsSource = GetFilteredList(txtSearch.Text).WordCollection
    End Sub
    ''' <summary>
    ''' Words match on a case-insensitive substring of Key, English and either the translation or,
    ''' when the translation is empty, the suggestion; empty search text matches every word. The new
    ''' collection is cleared after Load so it holds only matches.
    ''' </summary>
    Private Function GetFilteredList(SearchTxt As String) As clsWordItems
        Dim SearchLang As New clsWordItems
        SearchLang.Load()
        SearchLang.WordCollection.Clear()
        For Each Word As clsWordItem In LanguageItem.WordCollection
            Dim Include As Boolean = False
            If Word.Key.ToLower.Contains(SearchTxt.ToLower) Then
                Include = True
            End If
            If Word.English.ToLower.Contains(SearchTxt.ToLower) Then
                Include = True
            End If
            If String.IsNullOrEmpty(Word.TranslatedLanguage) Then
                If Word.TranslatedSuggestion.ToLower.Contains(SearchTxt.ToLower) Then
                    Include = True
                End If
            Else
                If Word.TranslatedLanguage.ToLower.Contains(SearchTxt.ToLower) Then
                    Include = True
                End If
            End If
            If Include Then
                SearchLang.WordCollection.Add(Word)
            End If
        Next
        Return SearchLang
    End Function
    Private Sub btnCancelSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Self-assignment runs the setter, rebinding the grid to the unfiltered collection.
        LanguageItem = LanguageItem
    End Sub
    Private Sub txtSearch_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyDown
        If e.Key = Windows.Input.Key.Enter Then
            btnSearchDocument_Click(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Stamps the row's word with the machine name and UTC time and marks the content as changed;
    ''' e.EditAction is not checked, so this also runs when an edit is cancelled.
    ''' </summary>
    Private Sub dgv_CellEditEnding(sender As Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgvLanguageTranslator.CellEditEnding
        Try
            Dim LangItem As clsWordItem = CType(e.Row.DataContext, clsWordItem)
            LangItem.LastEditedBy = My.Computer.Name
            LangItem.LastEditedDate = DateTime.UtcNow
            cShared._ContentChanged = True
        Catch ex As Exception : End Try
    End Sub
    Private Sub btnReadKeyWords_Click(sender As Object, e As RoutedEventArgs)
        cShared.cLang.ReadKeysFromRegisteredControls()
        cShared._ContentChanged = True

        ' Rebound before UpdateData, so keys read from the registered controls appear immediately.
        LanguageItem = cShared.cLang.SelectedLanguageItem

        UpdateData()

    End Sub
    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs)
        CopyItems()
    End Sub
    ''' <summary>
    ''' Replaces the clipboard with clones of the selected rows, or of every row shown when none is
    ''' selected; with a search active only filtered rows are shown, and cloning keeps later edits
    ''' out of the clipboard.
    ''' </summary>
    Sub CopyItems()
        If dgvLanguageTranslator.SelectedItems.Count = 0 Then
            dgvLanguageTranslator.SelectAll()
        End If
        If cShared.ClipboardItems Is Nothing Then
            cShared.ClipboardItems = New clsWordItems
        End If
        If cShared.ClipboardItems.IsLoaded = False Then
            cShared.ClipboardItems.Load()
        End If
        cShared.ClipboardItems.WordCollection.Clear()
        For Each LanguageLine In dgvLanguageTranslator.SelectedItems
            If TypeOf (LanguageLine) Is clsWordItem Then
                If TypeOf (LanguageLine) Is clsWordItem Then
                    Dim WordLine As clsWordItem = CType(LanguageLine, clsWordItem)
                    If WordLine Is Nothing = False Then
                        cShared.ClipboardItems.WordCollection.Add(WordLine.Clone)
                    End If
                End If
            End If
        Next
    End Sub
    Private Sub btnPasteKeywords_Click(sender As Object, e As RoutedEventArgs)
        ' ClipboardItems is checked first, so a missing clipboard always gets the "No items"
        ' message regardless of the language.
        If cShared.ClipboardItems Is Nothing = False AndAlso cShared.cLang.SelectedLanguageItem Is Nothing = False Then
            PasteKeywords()
        ElseIf cShared.ClipboardItems Is Nothing = False Then
            MessageBox.Show("No language selected to use with data. To create new language, use the 'New' button. Perhaps a refresh is needed after creating new language.")
        Else
            MessageBox.Show("No items in clipboard." & vbCrLf & "Select the items in source language first and copy it by using the copy icon.")
        End If
    End Sub
    ''' <summary>
    ''' Pastes keys only: each clone loses its translation and suggestion, becomes WordKind.Text,
    ''' gets a local-time stamp, and replaces any word with the same key or is appended. Callers
    ''' must ensure ClipboardItems and SelectedLanguageItem exist.
    ''' </summary>
    Sub PasteKeywords()
        For Each Item In cShared.ClipboardItems.WordCollection
            Dim ExistingWord As clsWordItem = Nothing

            Dim NewWord As clsWordItem = Item.Clone
            NewWord.TranslatedLanguage = ""
            NewWord.TranslatedSuggestion = ""
            NewWord.LastEditedDate = Date.Now
            NewWord.LastEditedBy = My.Computer.Name
            NewWord.WordKind = TB.SystemMain.Language.WordKindEnum.Text

            If cShared.cLang.SelectedLanguageItem.GetWord(Item.Key, ExistingWord) = True Then
                cShared.cLang.SelectedLanguageItem.WordCollection.Remove(ExistingWord)
                cShared.cLang.SelectedLanguageItem.WordCollection.Add(NewWord)
            Else
                cShared.cLang.SelectedLanguageItem.WordCollection.Add(NewWord)
            End If
        Next
        cShared._ContentChanged = True
        UpdateData()
    End Sub
    ''' <summary>
    ''' Yes replaces existing keys; No calls Merge on the existing word and counts only merges that
    ''' return True; unknown keys are appended either way. The reported total is the whole clipboard
    ''' count.
    ''' </summary>
    Private Sub btnPaste_Click(sender As Object, e As RoutedEventArgs)

        Dim MergeCount As Integer = 0

        If cShared.ClipboardItems Is Nothing Then
            MessageBox.Show("No items in clipboard. List is empty.")
        ElseIf cShared.cLang.SelectedLanguageItem Is Nothing Then
            MessageBox.Show("No language selected to use with data. To create new language, use the 'New' button. Perhaps a refresh is needed after creating new language.")
        Else
            Dim Result As MessageBoxResult = MessageBox.Show("Overwrite existing keys?" & vbCrLf & "Use 'no' to complete list only.", "Paste data", MessageBoxButton.YesNo)
            For Each Item In cShared.ClipboardItems.WordCollection
                ' Cloning keeps the target language from sharing word objects with the clipboard,
                ' so pasting twice never links two languages.
                Item = Item.Clone
                Dim ExistingWord As clsWordItem = Nothing
                If cShared.cLang.SelectedLanguageItem.GetWord(Item.Key, ExistingWord) = True Then
                    If Result = Windows.MessageBoxResult.Yes Then
                        cShared.cLang.SelectedLanguageItem.WordCollection.Remove(ExistingWord)
                        cShared.cLang.SelectedLanguageItem.WordCollection.Add(Item)
                    Else
                        Dim Merged As Boolean = False
                        Merged = ExistingWord.Merge(Item)
                        If Merged Then
                            MergeCount += 1
                        End If
                    End If
                Else
                    cShared.cLang.SelectedLanguageItem.WordCollection.Add(Item)
                End If
            Next
            LanguageItem = cShared.cLang.SelectedLanguageItem
            cShared._ContentChanged = True
            UpdateData()
            Dim ItemCount As Integer = cShared.ClipboardItems.WordCollection.Count
            MessageBox.Show(ItemCount.ToString & " items from clipboard added." & vbCrLf & MergeCount.ToString & " items merged!")
        End If
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        UpdateData()
    End Sub
    Private Sub PageTranslate_RequestBringIntoView(sender As Object, e As System.Windows.RequestBringIntoViewEventArgs) Handles Me.RequestBringIntoView

    End Sub
    ''' <summary>
    ''' Compares every pair i&lt;j by trimmed, lower-cased key; the earlier word's Merge is called
    ''' with the later one, the later word is stamped when Merge returns True, and the earlier one
    ''' is queued for removal. Keys "Ok", "ok ", "OK" at 0, 1, 2 queue word 0 twice and word 1 once,
    ''' leaving word 2.
    ''' </summary>
    Private Sub btnMerge_Click(sender As Object, e As RoutedEventArgs)
        Dim MergeCount As Integer = 0
        Try

            Dim LastKeys As New List(Of clsWordItem)

            For i = 0 To cShared.cLang.SelectedLanguageItem.WordCollection.Count - 1
                Dim WordItem As clsWordItem = cShared.cLang.SelectedLanguageItem.WordCollection.Item(i)
                For j = i + 1 To cShared.cLang.SelectedLanguageItem.WordCollection.Count - 1
                    Dim ExistingWord As clsWordItem = cShared.cLang.SelectedLanguageItem.WordCollection.Item(j)
                    Try
                        If WordItem.Key.Trim.ToLower = ExistingWord.Key.Trim.ToLower Then
                            LastKeys.Add(WordItem)
                            Dim Merged As Boolean
                            Merged = WordItem.Merge(ExistingWord)
                            If Merged Then
                                ExistingWord.LastEditedDate = Date.UtcNow
                                ExistingWord.LastEditedBy = My.Computer.Name
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Next

            ' Removal happens after the scan so the index loops never see a shrinking list;
            ' MergeCount counts queued entries, so a word queued twice counts twice.
            For Each Item In LastKeys
                Try
                    cShared.cLang.SelectedLanguageItem.WordCollection.Remove(Item)
                    MergeCount += 1
                Catch ex As Exception
                End Try
            Next


        Catch ex As Exception
        End Try
        cShared._ContentChanged = True
        UpdateData()
        MessageBox.Show("Merging completed: " & MergeCount.ToString & " items merged!")

    End Sub

    ''' <summary>
    ''' Language events may arrive from any thread; UpdateData marshals the refresh to the UI
    ''' thread.
    ''' </summary>
    Private Sub cLanguage_LanguageChanged(NewLanguage As Language.clsWordItems) Handles cLanguage.LanguageChanged
        UpdateData()
    End Sub
    Private Sub cLanguage_ReadKeys(ByRef KeyList As System.Collections.Generic.List(Of String)) Handles cLanguage.ReadKeys
        UpdateData()
    End Sub
    ''' <summary>
    ''' One window instance is kept in cShared and reused, so repeated clicks show the same window
    ''' instead of opening new ones.
    ''' </summary>
    Private Sub btnAutoTranslateAll_Click(sender As Object, e As RoutedEventArgs)
        If cShared.WndAutoAll Is Nothing Then
            cShared.WndAutoAll = New WindowAutoTranslateAll
        End If
        cShared.WndAutoAll.Show()
    End Sub
End Class
