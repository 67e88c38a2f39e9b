' Turns the shared frequency list into editable search text and, after a short delay, hands it to
' the database view as a frequency search. Loading binds the page to
' clsSimpleDatabase.SearchFrequencyItemsPublic, so any change to that list starts
' TmrUpdateSearchFrequencies, but only while this page is showing. That tick refills the text box
' and, when the page URI carries autostart=1, presses Start itself. Start writes the search into
' the shared PageSearchStart state and restarts TmrGo, whose single tick navigates away and stops
' the spinner.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports INPUT___SimpleDatabase.TB.Math
Imports TB.ComponentModel
Imports System.Collections.ObjectModel
Imports FrequencyInterfaceLibrary
Imports System.ComponentModel
Imports TB.TextToSpeech2014_4
Imports System.Text
Imports SapiLib

Public Class PageSearchByFrequency

  Public Shared SearchString As String
  Private WithEvents TmrUpdateSearchFrequencies As DispatcherTimer
  Private WithEvents TmrGo As DispatcherTimer
  Private WithEvents _SearchFrequencyItems As ObservableCollection(Of FrequencySet)

  ''' <summary>
  ''' Line breaks become ";" and runs of ";" are collapsed, so "1 kHz" CR LF "2 MHz" CR LF gives "1
  ''' kHz;;2 MHz;;" and then "1 kHz;2 MHz;".
  ''' </summary>
  Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click

    ucCircle1.Run = True

    Dim _SearchString As String = txtSearchText.Text
    _SearchString = _SearchString.Replace(vbLf, ";")
    _SearchString = _SearchString.Replace(vbCr, ";")
    Do Until _SearchString.Contains(";;") = False
      _SearchString = _SearchString.Replace(";;", ";")
    Loop
    PageSearchByText.SearchString = _SearchString


    PageSearchStart.SearchMode = PageSearchStart.SearchModeEnum.Frequency
    PageSearchStart.SearchText = _SearchString
    PageSearchStart.SearchDone = False


    ' Stopping first resets the 250 ms wait, so repeated starts navigate only once.
    TmrGo.Stop()
    TmrGo.Start()
  End Sub

  ''' <summary>
  ''' Enter obeys the button's enabled state, so it cannot start a search the button would refuse.
  ''' </summary>
  Private Sub txtSearchText_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchText.KeyDown
    If e.Key = Key.Enter Then
      If btnStart.IsEnabled Then btnStart_Click(Nothing, Nothing)
    End If
  End Sub

  Private Sub PageSearchByFrequency_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
    Try
      clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileFrequency.Title", txtTitle.Text, False)
      clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileFrequency.Description", txtDescription.Text, False)

      ' Pages opened with autostart=1 show the Analyze tile texts instead. Any error in these
      ' lookups is swallowed and the defaults stay.
      If MainWindow.NavigationService.CurrentSource.OriginalString.Contains("autostart=1") = True Then
        clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileAnalyze.Title", txtTitle.Text, False)
        clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileAnalyze.Description", txtDescription.Text, False)
      End If

    Catch ex As Exception
    End Try

    ' Assigning the WithEvents field is what hooks up the CollectionChanged handler for the shared
    ' list.
    _SearchFrequencyItems = clsSimpleDatabase.SearchFrequencyItemsPublic

    If IsGuiVisible() = True Then TmrUpdateSearchFrequencies.Start()

  End Sub

  Public Sub New()

    InitializeComponent()

    TmrUpdateSearchFrequencies = New DispatcherTimer
    TmrUpdateSearchFrequencies.Interval = TimeSpan.FromMilliseconds(250)

    TmrGo = New DispatcherTimer
    TmrGo.Interval = TimeSpan.FromMilliseconds(250)
  End Sub

  ''' <summary>
  ''' Works as a one-shot timer, so a burst of collection changes within 250 ms rebuilds the text
  ''' once.
  ''' </summary>
  Private Sub TmrUpdateSearchFrequencies_Tick(sender As Object, e As EventArgs) Handles TmrUpdateSearchFrequencies.Tick
    TmrUpdateSearchFrequencies.Stop()
    Dim _SearchString As New StringBuilder
    If clsSimpleDatabase.SearchFrequencyItemsPublic Is Nothing = False Then
      Dim _1InsertAllItems As Boolean = False
      ' Lists of up to 50 entries are copied in full; longer lists contribute only their selected
      ' entries. Zero frequencies are always skipped.
      If clsSimpleDatabase.SearchFrequencyItemsPublic.Count <= 50 Then _1InsertAllItems = True
      For Each _freq In clsSimpleDatabase.SearchFrequencyItemsPublic
        If _freq.Frequency <> 0 And (_freq.IsSelected = True Or _1InsertAllItems = True) Then
          _SearchString.Append(modMath.HzToKhzMhz(CSng(_freq.Frequency), False))
          ' The measure value is padded to two digits, so 7 is written as "(MV = 07)".
          If _freq.MeasureValuePercent > 0 Then _SearchString.Append("(MV = " & _freq.MeasureValuePercent.ToString("00") & ")")
          _SearchString.AppendLine("")
        End If
      Next
    End If
    If _SearchString.ToString.Length > 0 Then
      txtSearchText.Text = _SearchString.ToString
      Try
        If MainWindow.NavigationService.CurrentSource.OriginalString.Contains("autostart=1") = True Then
          clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileAnalyze.Title", txtTitle.Text, False)
          clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileAnalyze.Description", txtDescription.Text, False)
          If String.IsNullOrEmpty(txtSearchText.Text) Then txtSearchText.Text = "0000"
          ' In autostart mode a non-empty list starts the search with no user input.
          btnStart_Click(Nothing, Nothing)
        End If
      Catch ex As Exception
      End Try
    Else
      ' An empty result clears the pending analyze flag.
      If clsSimpleDatabase._AnalyzeNow Then clsSimpleDatabase._AnalyzeNow = False
    End If


  End Sub

  Private Sub _SearchFrequencyItems_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _SearchFrequencyItems.CollectionChanged
    If IsGuiVisible() = True Then TmrUpdateSearchFrequencies.Start()
  End Sub

  ''' <summary>
  ''' Returns False when there is no navigation source, when the source is not a Frequency.xaml
  ''' page, or when anything throws.
  ''' </summary>
  Private Function IsGuiVisible() As Boolean
    Dim _ret As Boolean

    Try
      If MainWindow.NavigationService IsNot Nothing Then
        If MainWindow.NavigationService.CurrentSource IsNot Nothing Then
          If MainWindow.NavigationService.CurrentSource.OriginalString.Contains("Frequency.xaml") Then
            _ret = True
            ' The page's centre is translated into its own coordinates, so X is half the rendered
            ' width. The test therefore holds only once the page has a non-zero width.
            Dim _Point2 As Point = Me.TranslatePoint(New Point(Me.RenderSize.Width / 2, Me.RenderSize.Height / 2), Me)
            _ret = _Point2.X > 0
          Else
            _ret = False
          End If
        End If
      End If
    Catch ex As Exception
    End Try
    Return _ret
  End Function

  Private Sub txtSearchText_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtSearchText.GotFocus
    txtSearchText.SelectAll()
  End Sub

  ''' <summary>
  ''' The one-shot tick navigates to the shared database view, then clears the text box tint and the
  ''' spinner.
  ''' </summary>
  Private Sub TmrGo_Tick(sender As Object, e As EventArgs) Handles TmrGo.Tick
    TmrGo.Stop()
    MainWindow.NavigationService.Navigate(Application.PageDatabaseViewInstance)
    txtSearchText.Background = New SolidColorBrush(Colors.Transparent)
    ucCircle1.Run = False
  End Sub

End Class
