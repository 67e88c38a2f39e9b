' Lets the user pick a country from a list built out of a semicolon-separated resource, with a
' flag image for each entry where one is found. Selecting a row copies its title and two-letter
' code into the two combo boxes. OK creates the language from whatever text those boxes hold,
' returns to the translate page and refreshes its data and the main window's language combo box.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports TB_Language_Editor.TB.SystemMain
Public Class PageNewLanguage

  Private Class clsCountryInfo
    Public Property TwoLetter As String
    Public Property ThreeLetter As String
    Public Property Title As String
    Public Property FlagSource As Windows.Media.ImageSource
    Public Property Code As Integer
  End Class
  Private LCoutries As List(Of clsCountryInfo) = Nothing
  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    ' Uses the combo texts, so typed values work without a row being selected.
    cShared.cLang.CreateNewLanguage(cmbCountryIndicator.Text, cmbLanguageName.Text)
    cShared.NavigationService.Navigate(cShared.PageTranslate)
    MessageBox.Show("Select new language from combobox.")
    Try
      cShared.PageTranslate.UpdateData()
    Catch ex As Exception

    End Try
    Try
      cShared.WndMainWindow.UpdateLanguageCombobox()
    Catch ex As Exception

    End Try
  End Sub
  Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
    If Application.Current IsNot Nothing Then
      Application.Current.MainWindow.Cursor = Windows.Input.Cursors.Wait
    Else
      Me.Cursor = Windows.Input.Cursors.Wait
    End If
    Try
      ' The list is built once per page instance; later loads keep the grid as it is.
      If LCoutries Is Nothing Then
        RefreshCountryList()
        dgv.DataContext = LCoutries
      End If
    Catch ex As Exception

    End Try
    If Application.Current IsNot Nothing Then
      Application.Current.MainWindow.Cursor = Nothing
    Else
      Me.Cursor = Nothing
    End If
  End Sub
  Private Sub RefreshCountryList()
    LCoutries = New List(Of clsCountryInfo)
    LCoutries.Clear()
    Dim StrData As String = My.Resources.countries
    ' Rows are split on CR only, so the LF of a CRLF pair stays at the start of the next row; Trim
    ' on the title removes it.
    For Each rij As String In StrData.Split(New Char() {ControlChars.Cr})
      Try
        Dim CoutryInfo As New clsCountryInfo
        With CoutryInfo
          ' Expected row layout is title;two-letter;three-letter;number, e.g.
          ' "Germany;DE;DEU;276". A row with fewer fields or a non-numeric code throws and is
          ' skipped.
          .Title = rij.Split(New Char() {";"c})(0).Trim
          .TwoLetter = rij.Split(New Char() {";"c})(1).Trim
          .ThreeLetter = rij.Split(New Char() {";"c})(2).Trim
          .Code = Integer.Parse(rij.Split(New Char() {";"c})(3).Trim)
          .FlagSource = GetImageFromCountry(.ThreeLetter)
        End With
        LCoutries.Add(CoutryInfo)
      Catch ex As Exception

      End Try
    Next
  End Sub
  Private Function GetImageFromCountry(ByVal CountryCode As String) As Windows.Media.ImageSource
    Dim res As BitmapImage = Nothing
    ' Flags are matched by file-name prefix, e.g. "DEU*.*", and the first match is used; no folder
    ' or no match gives Nothing.
    Dim Filter As String = CountryCode & "*.*"
    Try
      Dim di As New DirectoryInfo(AppPath() & "Images\flags\")
      If di.Exists AndAlso di.GetFiles(Filter).Length > 0 Then
        Dim fi As FileInfo = di.GetFiles(Filter)(0)
        res = New BitmapImage(New Uri(fi.FullName))
      End If
    Catch ex As Exception

    End Try
    Return res
  End Function
  Private Sub dgv_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles dgv.SelectionChanged
    If e.OriginalSource Is Nothing Then
      Exit Sub
    End If
    Try
      ' When the selection is cleared, SelectedItem is Nothing, so reading Title throws and the
      ' exception is ignored, leaving the boxes unchanged.
      Dim countr As clsCountryInfo = CType(CType(e.OriginalSource, DataGrid).SelectedItem, clsCountryInfo)
      cmbLanguageName.Text = countr.Title
      cmbCountryIndicator.Text = countr.TwoLetter
    Catch ex As Exception

    End Try
  End Sub
End Class
