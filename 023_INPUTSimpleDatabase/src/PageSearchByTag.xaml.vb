' Offers the database's tags as a sorted, checkable list and starts a tag search from the checked
' ones. On load, ReadTagList fills _LTags from the TagList value in db.cfg and pre-checks the tags
' named in the saved SelectedTagItems setting. Each check-box change restarts TmrCheckOkButton,
' whose single tick enables Start only while a tag is checked. Start writes the comma-joined
' selection into the shared PageSearchStart state and navigates at once.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports TB
Imports TB.ComponentModel
Imports System.IO
Imports System.Windows.Threading
Imports System.Text

Public Class PageSearchByTag
  Public Shared SearchString As String

  Private _LTags As New ObservableCollection(Of TagInfoViewModel)
  Private WithEvents TmrCheckOkButton As DispatcherTimer
  ''' <summary>
  ''' Captions are joined in file order, with a comma after each one, giving "red,blue," for two
  ''' checked tags.
  ''' </summary>
  Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click
    Dim _SearchString As New StringBuilder
    For Each _T In Me._LTags
      If _T.IsSelected = True Then
        _SearchString.Append(_T.Caption & ",")
      End If
    Next
    Dim _SearchString_tmp As String = _SearchString.ToString
    PageSearchStart.SearchMode = PageSearchStart.SearchModeEnum.Tag
    PageSearchStart.SearchText = _SearchString_tmp
    PageSearchStart.SearchDone = False
    PageSearchByText.SearchString = _SearchString_tmp
    MainWindow.NavigationService.Navigate(Application.PageDatabaseViewInstance)
  End Sub

  Private Sub PageSearchByTag_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
    clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileTag.Title", txtTitle.Text, False)
    clsSimpleDatabase.LanguageItem.GetWord("SimpleDatabase.PageSearchStart.TileTag.Description", txtDescription.Text, False)
    ReadTagList()
    TmrCheckOkButton.Start()
  End Sub

  Private Sub ReadTagList()
    ' Items.Clear throws once ItemsSource is set, which is the case on every later load, so the
    ' error is ignored.
    Try
      Me.lst1.Items.Clear()
    Catch ex As Exception
    End Try
    Me._LTags.Clear()
    Dim _SelectedTagItems As String = ""
    AppSettings.TryToRestoreSetting("SelectedTagItems", _SelectedTagItems)
    If _SelectedTagItems Is Nothing = True Then _SelectedTagItems = ""


    'allow only little and numbers
    _SelectedTagItems = TB.String.modString.TrimToChars(_SelectedTagItems.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz0123456789,")
    ' Wrapping the list in commas lets each tag be matched as ",tag,". In ",red,blue," the tag
    ' "blue" matches, but "blu" does not.
    _SelectedTagItems = "," & _SelectedTagItems & ","


    Dim _fi As New FileInfo(Path.Combine(TB.SystemMain.modSystem.DocumentPath, "db.cfg"))
    If _fi.Exists = True Then
      Dim xml1 As New clsXmlBuilder
      Dim _TagList As String = ""
      xml1.ReadSingleValue(_fi.FullName, "Database", "Info", "TagList", _TagList)
      If String.IsNullOrEmpty(_TagList) = False Then
        ' Empty entries, such as the one left by a trailing ";", are skipped. Repeated names are
        ' added again.
        Dim _A1() As String = _TagList.Split(";"c)
        For Each _item As String In _A1
          If String.IsNullOrEmpty(_item) = False Then
            Dim _ITem2 As New TagInfoViewModel With {.Caption = _item}
            ' Spaces are removed from both sides, so "Dark Red" matches a saved "darkred".
            If _SelectedTagItems.ToLower.Replace(" ", "").Contains("," & _ITem2.Caption.ToLower.Replace(" ", "") & ",") Then
              _ITem2.IsSelected = True
            End If
            Me._LTags.Add(_ITem2)
          End If
        Next
      End If
    End If
    Dim _defView As ICollectionView
    Dim senderList = lst1
    ' Sorting is applied to the view only. _LTags keeps file order, and that is the order the
    ' search string uses.
    _defView = CollectionViewSource.GetDefaultView(Me._LTags)
    _defView.SortDescriptions.Add(New SortDescription("Caption", ListSortDirection.Ascending))
    senderList.ItemsSource = _defView

  End Sub

  ''' <summary>
  ''' Neither check handler reads the state itself. Both defer the check to the timer tick.
  ''' </summary>
  Private Sub CheckBox_Checked(sender As Object, e As RoutedEventArgs)
    TmrCheckOkButton.Start()
  End Sub

  Private Sub CheckBox_Unchecked(sender As Object, e As RoutedEventArgs)
    TmrCheckOkButton.Start()
  End Sub

  Public Sub New()
    InitializeComponent()
    TmrCheckOkButton = New DispatcherTimer
    TmrCheckOkButton.Interval = TimeSpan.FromMilliseconds(100)
  End Sub

  ''' <summary>
  ''' Start is enabled only if at least one listed tag is selected, so an empty list leaves it
  ''' disabled.
  ''' </summary>
  Private Sub TmrCheckOkButton_Tick(sender As Object, e As EventArgs) Handles TmrCheckOkButton.Tick
    TmrCheckOkButton.Stop()
    Dim _EnableStart As Boolean
    For Each _item As TagInfoViewModel In Me.lst1.Items
      If _item.IsSelected = True Then _EnableStart = True
    Next
    btnStart.IsEnabled = _EnableStart

  End Sub
End Class
