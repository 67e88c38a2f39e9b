' Runs machine translation over every word row of the selected language, one row per tick of a 250
' ms timer. Start picks the first row, and each tick selects a row and, unless the target is
' English, sends its English text to the translator with an async download.
' Web_DownloadStringCompleted writes the answer into whichever row is still selected. The shared
' _IsDownloading and _LastDownload flags keep one request in flight at a time. The key comes from
' key.txt next to the program when that file exists, and its presence also decides which request
' form and reply parser are used.
Imports System.Windows.Threading
Imports TB_Language_Editor.TB.String
Imports TB_Language_Editor.TB.SystemMain
Imports System.Net
Imports System.Xml
Public Class PageAutoTranslation
  Public WithEvents TimerTranslate As New DispatcherTimer
  Private _Index As Integer = 0
  Private WithEvents Web As WebClient
  Private _IsDownloading As Boolean
  Private _LastDownload As DateTime
  ''' <summary>
  ''' Not read anywhere in this class.
  ''' </summary>
  Private gKey As String = "YOUR_GOOGLE_API_KEY"
  Public Shared _LanguageMsItems As MsTranslator2014
  Private Shared _MsKey As String = "YOUR_TRANSLATOR_APP_ID"
  Private Shared fiMsKey As IO.FileInfo = Nothing
  ''' <summary>
  ''' Reads the key from key.txt only on first access, because the cached FileInfo is never reset;
  ''' all line breaks and spaces are stripped. Without the file the built-in value is returned.
  ''' </summary>
  Public Shared ReadOnly Property MsKey As String
    Get
      If fiMsKey Is Nothing Then
        fiMsKey = New IO.FileInfo(AppPath() & "key.txt")

        If fiMsKey.Exists Then
          Dim Result As String
          Result = My.Computer.FileSystem.ReadAllText(fiMsKey.FullName, System.Text.Encoding.UTF8)
          Result = Result.Replace(vbLf, "").Replace(vbCr, "").Replace(" ", "")
          _MsKey = Result
        End If
      End If
      Return _MsKey
    End Get
  End Property
  ''' <summary>
  ''' Created lazily with the key as it stands at first use.
  ''' </summary>
  Public Shared ReadOnly Property LanguageMsItems As MsTranslator2014
    Get
      If _LanguageMsItems Is Nothing Then
        _LanguageMsItems = New MsTranslator2014(MsKey)
      End If
      Return _LanguageMsItems
    End Get
  End Property
  Private Sub Page_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
    ' Ticks are frequent, but while a request is pending a tick does nothing, so the answer rate
    ' is what really paces the run.
    Me.TimerTranslate.Interval = TimeSpan.FromMilliseconds(250)
    _Index = 0
    Try
      LoadList()
      Start()
    Catch ex As Exception
    End Try
  End Sub
  Private Sub Start()
    Web = New WebClient
    _LastDownload = Now()
    _IsDownloading = False
    _Index = 0
    ' Resumes from a row chosen elsewhere; otherwise the run begins at row 0.
    If cShared.FirstSelectedIndex > -1 Then
      _Index = cShared.FirstSelectedIndex
    End If
    Try
      Me.dgv.ScrollIntoView(Me.dgv.Items(_Index))
    Catch ex As Exception

    End Try
    Me.TimerTranslate.Start()
    btnStart.IsEnabled = False
    btnStop.IsEnabled = True
    If Application.Current IsNot Nothing Then
      Application.Current.MainWindow.Cursor = System.Windows.Input.Cursors.AppStarting
    Else
      Me.Cursor = System.Windows.Input.Cursors.AppStarting
    End If
  End Sub
  Private Sub [Stop]()
    Web.Dispose()
    Web = Nothing
    Me.TimerTranslate.Stop()
    btnStart.IsEnabled = True
    btnStop.IsEnabled = False
    If Application.Current IsNot Nothing Then
      Application.Current.MainWindow.Cursor = Nothing
    Else
      Me.Cursor = Nothing
    End If
  End Sub
  Private Sub LoadList()
    dgv.DataContext = cShared.cLang.SelectedLanguageItem.WordCollection
  End Sub
  Private Sub btnStart_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnStart.Click
    Start()
  End Sub
  Private Sub btnStop_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnStop.Click
    [Stop]()
  End Sub
  Private Sub TimerTranslate_Tick(sender As Object, e As EventArgs) Handles TimerTranslate.Tick
    If _IsDownloading Then
      ' A pending request gets up to one minute before it is abandoned.
      If Now.Subtract(_LastDownload).TotalMinutes < 1 Then
        GoTo Fin
      End If
      ' A stalled client refuses new requests; a new one also drops the late answer for another row.
      Web.CancelAsync()
      Web = New WebClient
    End If
    _LastDownload = Now
    _IsDownloading = True
    ' Past the last row, so the run ends; for example with 3 rows, _Index 3 stops it, and the
    ' shared start row is reset to -1.
    If _Index > Me.dgv.Items.Count - 1 Then
      [Stop]()
      dgv.Items.Refresh()
      cShared.FirstSelectedIndex = -1
      GoTo Fin
    End If
    Try
      ' The pending-request guard above ensures the selection still points at the row whose
      ' request is in flight, because completion handlers write into SelectedItem.
      Me.dgv.SelectedIndex = _Index
      If Me.dgv.SelectedItem IsNot Nothing AndAlso TypeOf (Me.dgv.SelectedItem) Is TB.SystemMain.Language.clsWordItem Then
        Dim Wi As TB.SystemMain.Language.clsWordItem = Me.dgv.SelectedItem
        If Not String.IsNullOrEmpty(Wi.English) Then

          ' For English the text is copied without any request.
          If LanguageCode() = "en" Then
            Wi.TranslatedSuggestion = Wi.English
            _IsDownloading = False
          Else
            ' This call to CreateUri reads MsKey first, which sets fiMsKey before it is tested.
            Dim uSource As Uri = CreateUri(Wi.English)
            Web.Encoding = System.Text.Encoding.UTF8
            Web.DownloadStringAsync(uSource)
          End If
        Else
          _IsDownloading = False
        End If
      Else
        _IsDownloading = False
      End If
    Catch ex As Exception
      _IsDownloading = False
      If Debugger.IsAttached Then Debugger.Break()
    End Try
    ' The index moves on as soon as a request starts; the reply still lands on the row selected
    ' here until the next tick changes the selection.
    _Index += 1
    dgv.Items.Refresh()
    Try
      Me.dgv.ScrollIntoView(Me.dgv.Items(_Index))
    Catch ex As Exception
    End Try

Fin:
  End Sub

  Private Function CreateUri(ByVal SourceKeyWordInEnglish As String) As Uri
    Dim TranslatorRequestUri As String
    ' An apostrophe left after escaping becomes a backtick, so it cannot end the quoted Text='...'
    ' value of the service form.
    Dim qstring As String = Uri.EscapeDataString(SourceKeyWordInEnglish).Replace("'", "`")
    Dim l As String = LanguageCode()
    TranslatorRequestUri = My.Settings.TranslatorUrl & "?appId=" & MsKey & "&text=" & qstring & "&from=en&to=" & l
    ' When key.txt exists, the quoted service form replaces the appId query, and the key is sent
    ' as both user name and password. A new WebClient has no credentials, so they are set again
    ' after a client is replaced.
    If fiMsKey.Exists Then
      TranslatorRequestUri = My.Settings.TranslatorServiceUrl & "Translate()?From='en'&To='" & l & "'&Text='" & qstring & "'"
      If Web.Credentials Is Nothing Then
        Dim accountKey As String = MsKey
        Web.Credentials = New NetworkCredential(accountKey, accountKey)
      End If
    End If
    Return New Uri(TranslatorRequestUri, UriKind.Absolute)
  End Function

  Private Sub Web_DownloadDataCompleted(sender As Object, e As DownloadDataCompletedEventArgs) Handles Web.DownloadDataCompleted
    _IsDownloading = False
    Try
      Dim Wi As TB.SystemMain.Language.clsWordItem = Me.dgv.SelectedItem
      Dim Bytes() As Byte = e.Result
      Dim vTerug As String = Text.Encoding.UTF8.GetString(Bytes)
      Dim xmlContent As New Xml.XmlDocument
      xmlContent.LoadXml(vTerug)
      Wi.TranslatedSuggestion = ParseResult(xmlContent.DocumentElement.FirstChild.Value)
      cShared._ContentChanged = True
    Catch ex As Exception

    End Try
  End Sub
  Private Sub Web_DownloadStringCompleted(sender As Object, e As DownloadStringCompletedEventArgs) Handles Web.DownloadStringCompleted
    ' Cleared first so the next tick can go on even if reading the reply fails; a cancelled or
    ' failed request throws on e.Result and is ignored.
    _IsDownloading = False
    Try
      Dim Wi As TB.SystemMain.Language.clsWordItem = Me.dgv.SelectedItem
      'Get result
      Dim result As String = e.Result
      Dim xmlContent As New Xml.XmlDocument
      xmlContent.LoadXml(result)
      If fiMsKey.Exists Then
        Dim Ind As Integer = 0
        ' The service form answers with a feed, and the translated text sits between these tags,
        ' HTML-encoded.
        Dim _result As String = modString.ExtractStringFromString(result, Ind, "<d:Text m:type=""Edm.String"">", "</d:Text>")
        If Not String.IsNullOrEmpty(_result) Then
          Wi.TranslatedSuggestion = ParseResult(WebUtility.HtmlDecode(_result))
          cShared._ContentChanged = True
        End If
      Else
        ' The plain form answers with one root element whose text is the translation, e.g.
        ' <string>Hallo</string> gives "Hallo".
        Wi.TranslatedSuggestion = ParseResult(xmlContent.DocumentElement.FirstChild.Value)
        cShared._ContentChanged = True
      End If
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' The target code from the combo item PageTranslate shows, "English name - code" (e.g. "German -
  ''' de"); the "!" that marks codes missing from the web list is not part of the code.
  ''' </summary>
  Private Function LanguageCode() As String
    Dim s As String = cShared.GoogleLanguage
    If String.IsNullOrEmpty(s) Then Return ""
    ' LastIndexOf takes the part after the final separator, so a name that itself contains " - "
    ' still yields the code.
    If s.Contains(" - ") Then s = s.Substring(s.LastIndexOf(" - ") + " - ".Length)
    Return s.Trim.TrimStart("!"c)
  End Function
  Private Function ParseResult(ByVal Content As String) As String
    Return Content
  End Function
End Class
