' Provides a page where the user enters an editor unlock code and can open a web page to obtain
' one. Its captions come from a language object. Assigning LanguageItem relabels the four text
' controls at once, and later LanguageChanged and ReadKeys events from that object relabel them
' again. Clicking unlock stores the code as a setting and returns to the previous page.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports TB_Language_Editor.TB.SystemMain.Language
Imports System.Windows.Markup

Public Class PageUnlockEditor

    Private WithEvents cLanguage As clsLanguage2011
    Public Property LanguageItem As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            ' Assigning the same object again is ignored, so no redundant refresh runs.
            If value Is cLanguage = False Then
                cLanguage = value
                RefreshLanguage()
            End If
        End Set
    End Property
    Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        RefreshLanguage()
    End Sub
    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        ' A key read passes True so that missing caption entries are generated instead of skipped.
        RefreshLanguage(True)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub RefreshLanguage(Optional AutoGenerateIfNotAvailable As Boolean = False)
        ' Without a language object there is nothing to look captions up in, so the controls keep
        ' their current text.
        If cLanguage Is Nothing Then Exit Sub
        clsLanguageControlHelper.SetLanguageToControls(NameOf(txtUnlockTitle), cLanguage, txtUnlockTitle, AutoGenerateIfNotAvailable)
        clsLanguageControlHelper.SetLanguageToControls(NameOf(txtUnlockDescription), cLanguage, txtUnlockDescription, AutoGenerateIfNotAvailable)
        clsLanguageControlHelper.SetLanguageToControls(NameOf(txtUnlock), cLanguage, txtUnlock, AutoGenerateIfNotAvailable)
        clsLanguageControlHelper.SetLanguageToControls(NameOf(txtGetCode), cLanguage, txtGetCode, AutoGenerateIfNotAvailable)
    End Sub

    Private Sub btnUnlock_Click(sender As Object, e As RoutedEventArgs) Handles btnUnlock.Click
        AppSettings.StoreSetting("EditorUnlockCode", txtEditorUnlockCode.Text, True)
        MainWindow.NavigationService.GoBack()
    End Sub

    Private Sub btnGetCode_Click(sender As Object, e As RoutedEventArgs) Handles btnGetCode.Click
        Try
            txtHyperLink.Visibility = Visibility.Visible
            ' The query value is the selected language's short indicator, and the address is shown
            ' before it is opened.
            txtHyperLink.Text = "http://www.vendor.example/editor/ecode.aspx?lang=" & LanguageItem.SelectedLanguageItem.LanguageShortIndicator
            Process.Start(txtHyperLink.Text)
        Catch ex As Exception

        End Try
    End Sub
End Class
