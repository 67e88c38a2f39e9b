' Main editor window that lets the user pick a language file from a combo box, loads it, and shows
' translation pages in ContentFrame. A selection made in the combo box or by window events flows
' into SetSelectedLanguage, which loads the item, records it in cShared.cLang.SelectedLanguageItem
' and navigates to the shared translate page. Combo box refreshes are debounced through a 250 ms
' DispatcherTimer and reconcile the list against cShared.cLang.GetAvailableLanguages. State is
' shared through cShared, so cShared.cLang must exist before most handlers run; Window_Loaded and
' ContentFrame_Navigated create it on demand.
Imports System.Windows
Imports System.Windows.Controls
Imports TB_Language_Editor.TB.SystemMain.modSystem
Imports TB_Language_Editor.TB.String.modString
Imports TB_Language_Editor.TB.SystemMain
Public Class MainWindow
    Private LastRefresh As DateTime = Nothing
    Private RunTime As DateTime = DateTime.Now
    Private fMessageBox As New frmMessageBox
    ''' <summary>
    ''' Stays True until Window_Loaded finishes, so SetSelectedLanguage skips the tooltip update
    ''' during start-up.
    ''' </summary>
    Private _IsLoading As Boolean = True
    ''' <summary>
    ''' Public switch read by SetSelectedLanguage; when False the open-folder tooltip is never
    ''' refreshed.
    ''' </summary>
    Public AllowSaveIni As Boolean = True
    ''' <summary>
    ''' Created in New; UpdateLanguageCombobox restarts it to debounce combo box refreshes.
    ''' </summary>
    Private WithEvents TmrUpdateComboBox As Windows.Threading.DispatcherTimer

    Private Sub btnSaveFile_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If cShared.cLang.SelectedLanguageItem Is Nothing Then
            MessageBox.Show("no language selected to save")
            Exit Sub
        End If
        ' Both the language file and its resx form are written, and the shared change flag is
        ' cleared only after both calls return, so a save that throws leaves the close prompt
        ' active.
        cShared.cLang.SelectedLanguageItem.Save()
        cShared.cLang.SelectedLanguageItem.SaveResx()
        cShared._ContentChanged = False
    End Sub

    Private Sub btnNewLanguage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        CreateNewLanguage()
    End Sub

    Public Sub CreateNewLanguage()
        ' PageNewLanguage is the lazily created shared instance, so repeated clicks return to the
        ' same page with its previous state.
        cShared.NavigationService.Navigate(cShared.PageNewLanguage)
    End Sub

    Private Sub MainWindow_Closing(Sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If cShared._ContentChanged = True Then
            ' Any answer other than Yes, including Cancel or dismissing the dialog, cancels the
            ' close.
            If MessageBox.Show("Some unsaved data has changed. Would you really like to quit without saving?" & vbNewLine & "Click [NO] to went back to the form and save data", "Exit application", MessageBoxButton.YesNoCancel) <> MessageBoxResult.Yes Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' When hosted as an instance the window is hidden instead of closed, keeping it and
        ' cShared.cLang alive for a later Show; only a real close disposes and clears the language
        ' object.
        If cShared.AsInstance = True Then
            e.Cancel = True
            Me.Hide()
        Else
            If Not cShared.cLang Is Nothing Then
                cShared.cLang.Dispose()
                cShared.cLang = Nothing
            End If
        End If

    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' Also reached from Window_IsVisibleChanged with a Nothing event argument, so this method
        ' must not read e.
        _IsLoading = True
        ' Pages navigate through this shared service, which Window_IsVisibleChanged compares
        ' against ContentFrame to detect a stale binding.
        cShared.NavigationService = Me.ContentFrame.NavigationService
        cShared._ContentChanged = False

        If cShared.cLang Is Nothing Then
            InitializeLanguage()
        End If
        ' Lets this WPF window receive keyboard input when it is opened from a Windows Forms
        ' message loop.
        Forms.Integration.ElementHost.EnableModelessKeyboardInterop(Me)

        ' The combo box refresh is only queued here and runs 250 ms later on the timer, while
        ' SetSelectedLanguage runs immediately.
        If Not cShared.cLang.SelectedLanguageItem Is Nothing Then
            UpdateLanguageCombobox()
            SetSelectedLanguage(cShared.cLang.SelectedLanguageItem)
        End If
        _IsLoading = False

    End Sub

    ''' <summary>
    ''' Creates the shared language object if absent and, when no folder is set, defaults its
    ''' database folder to a "language editor\" subfolder of the DocumentPath() result.
    ''' </summary>
    Private Sub InitializeLanguage()
        If cShared.cLang Is Nothing Then
            cShared.cLang = New TB.SystemMain.Language.clsLanguage2011
        End If
        If String.IsNullOrEmpty(cShared.cLang.DataBaseFolder) Then
            cShared.cLang.DataBaseFolder = DocumentPath() & "language editor\"
        End If

    End Sub

    ''' <summary>
    ''' Disables the window during the switch and at the end restores the caller's previous
    ''' IsEnabled value, not simply True.
    ''' </summary>
    Private Sub SetSelectedLanguage(item As TB.SystemMain.Language.clsWordItems)
        Dim IsEnabled As Boolean = Me.IsEnabled
        Me.IsEnabled = False
        ' Items are loaded lazily on first selection; later selections reuse the loaded content.
        If item.IsLoaded = False Then
            item.Load()
        End If
        If Not cShared.cLang Is Nothing Then
            cShared.cLang.SelectedLanguageItem = item
        End If


        Try
            ' Exceptions from the combo box are ignored so the tooltip update and page navigation
            ' below still happen.
            Me.cmbLanguages.SelectedItem = item
        Catch ex As Exception

        End Try

        Try
            ' The tooltip is refreshed only after loading, while the window is visible and not
            ' minimized; it shows the database folder and SaveLanguageIni on two lines.
            If AllowSaveIni = True AndAlso _IsLoading = False AndAlso Me.Visibility = Windows.Visibility.Visible _
              And (Me.WindowState = WindowState.Normal Or Me.WindowState = WindowState.Maximized) Then

                Dim s As String = cShared.cLang.DataBaseFolder & vbNewLine & cShared.cLang.SaveLanguageIni
                ToolTipService.SetToolTip(btnOpenFolder, s)
            End If
        Catch ex As Exception
            Dim add As String = ""
            ' The inner exception message, when present, is appended to give the user more detail.
            If ex IsNot Nothing AndAlso ex.InnerException IsNot Nothing Then
                add = ex.InnerException.Message
            End If
            fMessageBox.ShowMessage("Error in Language Editor:MainWindow:SetSelectedLanguage: " & ex.Message & vbNewLine & vbNewLine & add)
        End Try


        Try
            ' PageTranslate is a shared single instance, so navigating always returns to the same
            ' page object.
            Dim oPage As Object = cShared.PageTranslate
            cShared.NavigationService.Navigate(oPage)
        Catch ex As Exception

        End Try

        Me.IsEnabled = IsEnabled
    End Sub

    Private Sub cmbLanguages_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The original source is cast to a ComboBox; a failed cast or a failing
        ' SetSelectedLanguage is silently ignored.
        If e.OriginalSource Is Nothing Then Exit Sub

        Try
            Dim cb As Controls.ComboBox = CType(e.OriginalSource, Controls.ComboBox)
            If Not cb.SelectedItem Is Nothing Then
                Dim Item As TB.SystemMain.Language.clsWordItems = cb.SelectedItem
                SetSelectedLanguage(Item)
            End If
        Catch ex As Exception

        End Try


    End Sub

    Private Sub btnOpenFolder_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Not cShared.cLang.SelectedLanguageItem Is Nothing Then
            ' With a selected item, Explorer opens its folder with the file highlighted via
            ' /select; otherwise it opens the database folder. Paths are quoted so spaces survive.
            System.Diagnostics.Process.Start("explorer.exe", "/select,""" & cShared.cLang.SelectedLanguageItem.File.FullName & """")
        Else
            System.Diagnostics.Process.Start("explorer.exe", """" & cShared.cLang.DataBaseFolder & """")
        End If

    End Sub

    Private Sub ContentFrame_Navigated(sender As System.Object, e As System.Windows.Navigation.NavigationEventArgs) Handles ContentFrame.Navigated
        If cShared.cLang Is Nothing Then
            InitializeLanguage()
        End If
    End Sub

    Public Sub UpdateLanguageCombobox()
        ' Calls from other threads are re-posted to the UI dispatcher, because the timer and the
        ' combo box belong to that thread.
        If Not Me.Dispatcher.CheckAccess Then
            Dim d As New NoArgDelegate(AddressOf UpdateLanguageCombobox)
            Me.Dispatcher.BeginInvoke(d)
            Exit Sub
        End If
        ' Stop then Start restarts the 250 ms interval, so several calls within that span collapse
        ' into one refresh.
        TmrUpdateComboBox.Stop()
        TmrUpdateComboBox.Start()
    End Sub

    Private Sub TmrUpdateComboBox_Tick(sender As Object, e As EventArgs) Handles TmrUpdateComboBox.Tick
        ' Stopping first makes each restart produce exactly one refresh.
        TmrUpdateComboBox.Stop()
        If cShared.cLang Is Nothing Then Exit Sub
        UpdateLanguageComboboxNow()
    End Sub

    ''' <summary>
    ''' Reconciles the combo box with GetAvailableLanguages by LanguageShortIndicator, then restores
    ''' a selection: the previous one, else the "en" item, else the first item.
    ''' </summary>
    Private Sub UpdateLanguageComboboxNow()
        ' Remembered as the item's ToString text, since the selected object itself may be removed
        ' below.
        Dim CurrentLanguageSymbol As String = Nothing
        Dim IsEnabled As Boolean = Me.IsEnabled
        Me.IsEnabled = False

        Try
            If Not Me.cmbLanguages.SelectedItem Is Nothing Then
                CurrentLanguageSymbol = Me.cmbLanguages.SelectedItem.ToString
            End If
        Catch ex As Exception

        End Try
        Try
            If CurrentLanguageSymbol Is Nothing AndAlso Not cShared.cLang Is Nothing AndAlso Not cShared.cLang.SelectedLanguageItem Is Nothing Then
                CurrentLanguageSymbol = cShared.cLang.SelectedLanguageItem.ToString
            End If
        Catch ex As Exception

        End Try

        Dim s As Collections.Generic.List(Of TB.SystemMain.Language.clsWordItems)

        s = cShared.cLang.GetAvailableLanguages
        ' Removes listed items whose indicator has no match in the available list.
        For I1 As Integer = 0 To Me.cmbLanguages.Items.Count - 1
            ' The For bound was fixed when the loop started, so this exits once removals shrink
            ' the list below I1.
            If I1 > Me.cmbLanguages.Items.Count - 1 Then Exit For
            Dim MI As TB.SystemMain.Language.clsWordItems = Me.cmbLanguages.Items.Item(I1)
            Dim Remove As Boolean = False
            For Each LI As TB.SystemMain.Language.clsWordItems In s
                If LI.LanguageShortIndicator = MI.LanguageShortIndicator Then
                    Remove = True
                    Exit For
                End If
            Next
            If Remove = False Then
                Me.cmbLanguages.Items.Remove(MI)
                ' Steps back so the item shifted into this slot is checked next; removing index 1
                ' of 3 moves the old index 2 to index 1.
                I1 = I1 - 1
            End If
        Next

        ' Languages not yet listed are inserted at index 0, so new ones end up on top in reverse
        ' order: available [de, fr] added to an empty box gives [fr, de].
        For Each LI As TB.SystemMain.Language.clsWordItems In s
            Dim Add As Boolean = False
            For Each MI As TB.SystemMain.Language.clsWordItems In Me.cmbLanguages.Items
                If MI.LanguageShortIndicator = LI.LanguageShortIndicator Then
                    Add = True
                    Exit For
                End If
            Next
            If Add = False Then
                Me.cmbLanguages.Items.Insert(0, LI)
            End If
        Next

        If CurrentLanguageSymbol IsNot Nothing Then
            Try
                For Each MI As TB.SystemMain.Language.clsWordItems In Me.cmbLanguages.Items
                    ' The part ExtractStringFromString takes from the remembered text with "[" and
                    ' "]" markers is matched, ignoring case, as ending with each item's file name;
                    ' the loop does not stop, so the last match wins.
                    Dim lang As String = MAINInterface.TB.String.modString.ExtractStringFromString(CurrentLanguageSymbol, 0, "[", "]")
                    If (lang.ToLower.EndsWith(MI.File.Name.ToLower)) Then
                        Me.cmbLanguages.SelectedItem = MI

                    End If
                Next
            Catch ex As Exception

            End Try
        End If
        ' Fallback when nothing matched: the last item whose indicator is exactly "en".
        If Me.cmbLanguages.SelectedItem Is Nothing Then
            Try
                For Each MI As TB.SystemMain.Language.clsWordItems In Me.cmbLanguages.Items
                    If MI.LanguageShortIndicator = "en" Then
                        Me.cmbLanguages.SelectedItem = MI
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
        ' Final fallback selects the first item; with an empty list nothing is selected.
        If Me.cmbLanguages.SelectedItem Is Nothing Then
            Try
                For Each MI As TB.SystemMain.Language.clsWordItems In Me.cmbLanguages.Items
                    Me.cmbLanguages.SelectedItem = MI
                    Exit For
                Next
            Catch ex As Exception

            End Try
        End If

        Me.IsEnabled = IsEnabled
    End Sub

    Private Sub ContentFrame_Navigating(sender As System.Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles ContentFrame.Navigating
    End Sub

    Private Sub chkEditMode_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkEditMode.Checked
        ' Re-applies the current combo selection through SetSelectedLanguage, which navigates back
        ' to the translate page, before the edit panel is shown.
        If Me.chkEditMode.IsChecked = True Then
            Try
                If Me.cmbLanguages.SelectedItem IsNot Nothing Then
                    Dim k As TB.SystemMain.Language.clsWordItems = Me.cmbLanguages.SelectedItem
                    SetSelectedLanguage(k)
                End If

            Catch ex As Exception

            End Try
        End If
        Me.EditPanel.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub chkEditMode_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkEditMode.Unchecked
        Me.EditPanel.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Delegate Sub NoArgDelegate()


    Public Sub New()

        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        cShared.WndMainWindow = Me
        ' The window registers itself in cShared above so the lazy getter reuses it; the timer is
        ' created here so UpdateLanguageCombobox can use it, with 250 ms as the debounce delay.
        TmrUpdateComboBox = New Windows.Threading.DispatcherTimer
        TmrUpdateComboBox.Interval = TimeSpan.FromMilliseconds(250)
        Me.EditPanel.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub Window_IsVisibleChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Only reacts when the window becomes visible.
        If e.NewValue <> True Then Exit Sub
        Try
            ' If the shared navigation service is unset or belongs to another frame, the load
            ' routine is rerun to rebind it and restore the selection.
            If cShared.NavigationService Is Nothing OrElse cShared.NavigationService IsNot ContentFrame.NavigationService Then
                Window_Loaded(Me, Nothing)
            End If

            For Each fIt As Object In Me.cmbLanguages.Items
                ' Selects the combo item whose LanguageName equals the shared selection; if items
                ' exist but there is no shared selection, the resulting exception is swallowed and
                ' the refresh below still runs.
                If CType(fIt, TB.SystemMain.Language.clsWordItems).LanguageName = cShared.cLang.SelectedLanguageItem.LanguageName Then
                    Me.cmbLanguages.SelectedItem = fIt
                End If
            Next
        Catch ex As Exception

        End Try

        UpdateLanguageCombobox()

        ' Makes sure the window is usable after becoming visible, whatever state earlier handlers
        ' left it in.
        If Me.IsEnabled = False Then Me.IsEnabled = True
    End Sub

    Private Sub btnRefreshLanguages_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        UpdateLanguageCombobox()
    End Sub

End Class
