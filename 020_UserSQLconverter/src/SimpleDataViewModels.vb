' Keeps a WPF-bound list of SimpleDataViewModel items, loads it from a settings file through
' clsXmlBuilder, and writes it back to the same file. LoadDelayed starts LoadThread on a
' background thread. LoadThread turns the file's flat lines into items and frequency sets by
' reflection, then hands them to the captured Dispatcher, which fills Items, rebuilds the shared
' LTags through UpdateTagList and raises LoadFinished. Filter installs a predicate on
' FilteredItems that matches tags and keywords and scores each item against the requested
' frequencies. Save writes properties keyed by item position; in statistic mode it also builds a
' hash list that SubmitStatisticToWeb uploads, and DownloadStatisticFromWeb writes public counts
' back into items and the file.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports User_SQL_converter.TB.String
Imports User_SQL_converter.TB.Controls.WPF
Imports System.Reflection
Imports System.Net
Imports User_SQL_converter.TB.Math
Imports System.Net.NetworkInformation

Public Class SimpleDataViewModels
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared by every instance; UpdateTagList rebuilds it from the current items and passes it to
    ''' TagInfoViewModel.SaveTagList.
    ''' </summary>
    Public Shared LTags As New ObservableCollection(Of TagInfoViewModel)

    ''' <summary>
    ''' Created in the constructor as the default view of the collection assigned there; Filter
    ''' replaces its predicate and refreshes it.
    ''' </summary>
    Public Property FilteredItems As ICollectionView
    ''' <summary>
    ''' Set to True by LoadDelayed; the shown code never sets it back to False.
    ''' </summary>
    Public Property IsDataLoaded As Boolean
    Private WithEvents _Nav As Navigation.NavigationService


    ''' <summary>
    ''' Thread that owns the bound collections, captured from the thread that calls LoadDelayed or
    ''' LoadThread if not already set. Progress updates, item adds and statistic counts are
    ''' marshalled onto it with BeginInvoke, so LoadDelayed must be called from the UI thread.
    ''' </summary>
    Public Dispatcher As Threading.Dispatcher

    Public Event LoadFinished()
    ''' <summary>
    ''' Declared WithEvents so that _Items_CollectionChanged follows whichever collection is
    ''' assigned through Items.
    ''' </summary>
    Private WithEvents _Items As ObservableCollection(Of SimpleDataViewModel)
    Property Items As ObservableCollection(Of SimpleDataViewModel)
        Get
            Return _Items
        End Get
        Set(ByVal value As ObservableCollection(Of SimpleDataViewModel))
            _Items = value
        End Set
    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given property name; the setters below call it only when the
    ''' stored value really changes.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _SaveNeeded As Boolean = False
    ''' <summary>
    ''' Set to False after a load or a save and set to True by any add or remove in Items, so it
    ''' tracks edits made since the last load or save.
    ''' </summary>
    Public Property SaveNeeded As Boolean
        Get
            Return _SaveNeeded
        End Get
        Set(ByVal value As Boolean)
            If _SaveNeeded <> value Then
                _SaveNeeded = value
                RaisePropertyChanged("SaveNeeded")
            End If
        End Set
    End Property

    Private _Progress As Double = 0
    ''' <summary>
    ''' Percentage shown to the user; LoadThread maps loading to 5..100 and Save maps saving to
    ''' 0..100 before resetting it to 0.
    ''' </summary>
    Public Property Progress As Double
        Get
            Return _Progress
        End Get
        Set(ByVal value As Double)
            ' Notifies only on a jump of more than one point, or on any change that ends below 1
            ' or above 99, so the start and end states are always reported. For example, 10 to
            ' 10.5 is silent, 98.5 to 100 is reported because 100 > 99, and 0.8 to 0 is reported
            ' because 0 < 1.
            If Math.Abs(_Progress - value) > 1 Or (_Progress <> value And (value < 1 Or value > 99)) Then
                _Progress = value
                Try
                Catch ex As Exception

                End Try
                RaisePropertyChanged("Progress")
            End If
        End Set
    End Property

    Sub New()
        Items = New ObservableCollection(Of SimpleDataViewModel)
        ' FilteredItems is bound to this collection; Filter works through it.
        FilteredItems = CollectionViewSource.GetDefaultView(Items)
    End Sub

    Private _Title As String = ""
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            If _Title <> value Then
                _Title = value
                RaisePropertyChanged("Title")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Frequency is a ';'-separated list; each entry is a frequency text, optionally followed by a
    ''' hit value in parentheses. Entries whose parsed value is not above 0 are dropped. The parsed
    ''' lists and the largest value are captured by the predicate below, and the predicate reads
    ''' them again on every later refresh.
    ''' </summary>
    Public Sub Filter(ByVal Keyword As String, ByVal Frequency As String, ByVal Tags As String)
        Dim sFrequency As String = Frequency
        Dim sKeyword As String = Keyword
        Dim sTags As String = Tags
        Dim FilterOnFrequency As New List(Of Double)
        Dim FilterOnFrequencyHits As New List(Of Integer)
        Dim _CurrentFrequenyFilterMax As Double = 1

        If Not String.IsNullOrEmpty(sFrequency) Then

            For Each s1 As String In sFrequency.Split(";")
                Dim d As Double
                Dim s1b As String = s1
                Dim s2 As String = ""

                ' The text between '(' and ')' becomes the hit value, and only the part before '('
                ' is parsed as the frequency.
                If s1.Contains("(") Then
                    Dim s As String = s1
                    Dim i As Integer = 0
                    s2 = ExtractStringFromString(s, i, "(", ")")
                    s1b = s1.Substring(0, s1.IndexOf("("))
                End If

                d = TB.Math.modMath.kHzMhzToHz(s1b)
                If d > 0 Then
                    FilterOnFrequency.Add(d)
                    FilterOnFrequencyHits.Add(TB.Math.modMath.myVal(s2, True))
                End If
                ' Starts at 1 and keeps the largest parsed frequency; the colour scale below
                ' divides half of this value by the distance of the best match.
                _CurrentFrequenyFilterMax = Math.Max(d, _CurrentFrequenyFilterMax)
            Next
        End If
        ' Runs once per item on every refresh. The predicate also writes MeasureValuePercent,
        ' MatchDelta and MatchColor onto the item, so these fields reflect the filter that ran
        ' last.
        FilteredItems.Filter = Function(i)
                                   Dim f As Boolean

                                   f = False
                                   ' With all three inputs empty, every item passes and its match
                                   ' fields keep their old values.
                                   If String.IsNullOrEmpty(sKeyword) And String.IsNullOrEmpty(sFrequency) And String.IsNullOrEmpty(sTags) Then
                                       Return True
                                   End If

                                   If Not String.IsNullOrEmpty(sTags) Then
                                       ' Tags are OR-combined: any one listed tag is enough. Both
                                       ' sides are lowercased and wrapped in commas, so "ab"
                                       ' matches the tag "ab" but not "abc". Neither side is
                                       ' trimmed, so a space after a comma becomes part of the
                                       ' tag.
                                       For Each sThis As String In sTags.Split(",")
                                           If Not String.IsNullOrEmpty(sThis) Then
                                               If (("," & CType(i, SimpleDataViewModel).Tags.ToLower & ",").Contains("," & sThis.ToLower & ",")) Then
                                                   f = True
                                               End If
                                           End If
                                       Next
                                   Else
                                       'nichts eingegeben; also ist es ok
                                       f = True
                                   End If

                                   ' The keyword is tested only if the tag test passed, and it
                                   ' must occur in either Title or Description, ignoring case.
                                   If Not String.IsNullOrEmpty(sKeyword) AndAlso f Then
                                       f = False
                                       If CType(i, SimpleDataViewModel).Title.ToLower.Contains(sKeyword.ToLower) Then f = True
                                       If CType(i, SimpleDataViewModel).Description.ToLower.Contains(sKeyword.ToLower) Then f = True
                                   End If

                                   ' Searches every pair of requested frequency and item frequency
                                   ' for the smallest absolute difference. iBestIndex keeps the
                                   ' hit value of the winning request, not an index, and ends up
                                   ' in MeasureValuePercent.
                                   If FilterOnFrequency.Count > 0 Then
                                       Dim dBestDelta As Double = -1
                                       Dim iBestIndex As Integer = 0
                                       For j As Integer = 0 To FilterOnFrequency.Count - 1
                                           Dim dTfFreq As Double = FilterOnFrequency(j)

                                           For k As Integer = 0 To CType(i, SimpleDataViewModel).FrequencyItems.Count - 1
                                               Dim dSdFreq As Double = CType(i, SimpleDataViewModel).FrequencyItems(k).Frequency
                                               Dim dDelta As Double = Math.Abs(dTfFreq - dSdFreq)
                                               Dim iHitPercent As Integer

                                               If (dBestDelta < 0) Or (dBestDelta > dDelta) Then
                                                   dBestDelta = dDelta
                                                   iHitPercent = FilterOnFrequencyHits(j)
                                                   iBestIndex = iHitPercent
                                               End If

                                           Next
                                       Next

                                       ' A negative best delta means the item has no frequency
                                       ' items at all; its match fields are cleared, and f is left
                                       ' as the tag and keyword tests set it.
                                       If dBestDelta < 0 Then
                                           CType(i, SimpleDataViewModel).MeasureValuePercent = 0
                                           CType(i, SimpleDataViewModel).MatchDelta = Double.MaxValue
                                           CType(i, SimpleDataViewModel).MatchColor = Colors.Transparent
                                       Else
                                           CType(i, SimpleDataViewModel).MeasureValuePercent = iBestIndex
                                           CType(i, SimpleDataViewModel).MatchDelta = dBestDelta
                                           ' A difference below 1 counts as an exact hit and is
                                           ' shown fully green.
                                           If dBestDelta < 1 Then
                                               CType(i, SimpleDataViewModel).MatchColor = Color.FromArgb(255, 0, 255, 0)
                                           Else
                                               Dim d As Double
                                               Dim b As Byte

                                               ' Scale is half the largest requested frequency
                                               ' divided by the best difference. Example: max 1000
                                               ' and delta 20 give 500/20 = 25, so b is 25, the
                                               ' item is hidden because b < 50, and the colour is a
                                               ' near red (230,25,0). A delta of 2 gives 250, which
                                               ' is nearly green (5,250,0). An item passes only
                                               ' while 500/delta is at least 50, that is, delta is
                                               ' at most a hundredth of the maximum.
                                               d = (_CurrentFrequenyFilterMax / 2)

                                               d = d / dBestDelta
                                               b = TB.Math.modMath.myTrim(d, 0, 250)
                                               If b < 50 Then f = False
                                               CType(i, SimpleDataViewModel).MatchColor = Color.FromArgb(255, 255 - b, b, 0)
                                           End If
                                       End If
                                   Else
                                       ' Without a frequency filter the match fields are reset, so
                                       ' results from an earlier frequency search do not persist.
                                       CType(i, SimpleDataViewModel).MeasureValuePercent = 0
                                       CType(i, SimpleDataViewModel).MatchDelta = 0
                                       CType(i, SimpleDataViewModel).MatchColor = Colors.Transparent
                                   End If

                                   Return f
                               End Function

        ' Refresh makes the view apply the new predicate right away.
        FilteredItems.Refresh()
    End Sub

    ''' <summary>
    ''' Returns at once after starting LoadThread on a background thread at below-normal priority;
    ''' callers wait for LoadFinished. The Dispatcher is taken from the calling thread, and Clear
    ''' raises a reset event that carries no item lists, so it does not set SaveNeeded.
    ''' </summary>
    Public Sub LoadDelayed(ByVal fi As System.IO.FileInfo)
        Dim t As System.Threading.Thread
        Dim st As System.Threading.ParameterizedThreadStart

        IsDataLoaded = True
        Progress = 5
        Items.Clear()

        st = New System.Threading.ParameterizedThreadStart(AddressOf LoadThread)
        t = New System.Threading.Thread(st)
        t.IsBackground = True
        t.Priority = System.Threading.ThreadPriority.BelowNormal

        ' Refreshes the cached FileInfo so that LoadThread's Exists check sees the file's current
        ' state on disk.
        fi.Refresh()
        If Me.Dispatcher Is Nothing Then Me.Dispatcher = Threading.Dispatcher.CurrentDispatcher
        t.Start(fi)
        SaveNeeded = False
    End Sub

    ''' <summary>
    ''' Runs the parse on the caller's thread. Once a Dispatcher is known, the items are still added
    ''' through BeginInvoke, so they appear only after the caller yields back to that dispatcher.
    ''' </summary>
    Public Sub LoadNow(ByVal fi As System.IO.FileInfo)
        LoadThread(fi)
    End Sub

    ''' <summary>
    ''' Each line from GetFullFile is split on ';' into section, group, property name and value,
    ''' which mirrors the arguments Save passes to Modify. Lines with fewer than four fields, an
    ''' empty value or a "REM_" property name are skipped. Lines for one item and for one frequency
    ''' set are expected to be contiguous, because a change of index starts a new object.
    ''' </summary>
    Private Sub LoadThread(ByVal ThObj As Object)
        If Me.Dispatcher Is Nothing Then Me.Dispatcher = Threading.Dispatcher.CurrentDispatcher

        Try
            Dim i As Integer

            Dim L2 As New List(Of SimpleDataViewModel)
            Dim fi As System.IO.FileInfo
            Dim d As Date
            Dim c As clsXmlBuilder
            Dim numberOfTotal As Integer
            Dim iLine As Integer

            fi = CType(ThObj, System.IO.FileInfo)
            d = Date.Now
            c = New clsXmlBuilder
            Dim L As List(Of String)
            Dim sTmp As String
            If fi.Exists Then
                sTmp = ""
                c.ReadSingleValue(fi.FullName, "MainInfo", "Database", "ItemCount", sTmp)
                L = c.GetFullFile(fi.FullName, False)
                ' ItemCount from the MainInfo section is read and kept at a minimum of 1.
                numberOfTotal = CInt(myVal(sTmp, True))
                numberOfTotal = myTrim(numberOfTotal, 1, Integer.MaxValue)
                c.StartLoadSettings(fi.FullName)

                If Not (Me.Dispatcher Is Nothing) Then Me.Dispatcher.BeginInvoke(Sub()
                                                                                     Me.Progress = 10
                                                                                 End Sub)

                Dim dIt As SimpleDataViewModel = Nothing
                Dim fs As FrequencyInterfaceLibrary.FrequencySet = Nothing
                Dim LastFsIndex As Integer = -1
                Dim lastMainIndex As Integer = -1
                Dim j As Integer
                For Each s As String In L
                    If s.Split(";").Length >= 4 Then
                        Dim numberOfCurrent As Double
                        Dim Frequency As String
                        Dim prop As String
                        Dim Value As String

                        Frequency = s.Split(";")(0)
                        prop = s.Split(";")(1)
                        Value = s.Split(";")(2)
                        Dim oVal As String = s.Split(";")(3)
                        If Not String.IsNullOrEmpty(oVal) Then
                            If Not Value.StartsWith("REM_") Then
                                ' Only sections named SimpleDataViewModel plus an index describe
                                ' items; other sections, such as MainInfo, are passed over.
                                If Frequency.StartsWith("SimpleDataViewModel") Then
                                    i = myVal(Frequency.Substring("SimpleDataViewModel".Length))
                                    If i <> lastMainIndex Then

                                        ' A new section index closes the previous item: AddItem
                                        ' attaches its pending frequency set and accepts or drops
                                        ' it. On the first item dIt is Nothing, and AddItem
                                        ' ignores it.
                                        AddItem(L2, dIt, fs)
                                        fs = Nothing

                                        dIt = New SimpleDataViewModel
                                        ' Every loaded item gets the tag FILE and the file's name,
                                        ' so tag filters can select items by source file.
                                        dIt.AddTag("FILE")
                                        dIt.AddTag(fi.Name)

                                        lastMainIndex = i
                                        LastFsIndex = -1
                                    End If
                                    ' A group named FrequencyItems plus an index sets a property
                                    ' of a FrequencySet; any other group sets a property of the
                                    ' item itself.
                                    If (prop.StartsWith("FrequencyItems")) Then
                                        j = myVal(prop.Substring("FrequencyItems".Length))
                                        If (LastFsIndex <> j) Then
                                            ' The previous set is stored when the group index
                                            ' changes; the last set of an item is stored later by
                                            ' AddItem.
                                            If Not (fs Is Nothing) Then dIt.FrequencyItems.Add(fs)
                                            fs = New FrequencyInterfaceLibrary.FrequencySet
                                            LastFsIndex = j
                                        End If
                                        Dim pop As PropertyInfo
                                        Dim ot As Object
                                        Try
                                            ' The property is found by its stored name, and its
                                            ' current value gives StringToType the target type. An
                                            ' unknown name or a failed conversion throws, the
                                            ' catch swallows it, and that one property is skipped.
                                            pop = fs.GetType.GetProperty(Value)
                                            ot = pop.GetValue(fs, Nothing)

                                            Try
                                                ' Reverses Save, which stores properties whose names
                                                ' contain Frequency as Base64 of UTF-8 text; if
                                                ' decoding fails, the raw text is converted instead.
                                                If pop.Name.Contains("Frequency") Then
                                                    oVal = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(oVal))
                                                End If
                                            Catch ex As Exception

                                            End Try

                                            ot = TB.Controls.WPF.modControls.StringToType(oVal, ot)

                                            pop.SetValue(fs, ot, Nothing)
                                        Catch ex As Exception

                                        End Try
                                    Else
                                        Dim pop As PropertyInfo
                                        Dim ot As Object
                                        Try
                                            pop = dIt.GetType.GetProperty(Value)
                                            ot = pop.GetValue(dIt, Nothing)
                                            Try
                                                If pop.Name.Contains("Frequency") Then
                                                    oVal = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(oVal))
                                                End If
                                            Catch ex As Exception

                                            End Try
                                            ot = TB.Controls.WPF.modControls.StringToType(oVal, ot)

                                            pop.SetValue(dIt, ot, Nothing)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If
                        End If

                        i += 1
                        numberOfCurrent = iLine / (L.Count - 1) * 90
                        numberOfCurrent += 10
                        If Date.Now.Subtract(d).TotalMilliseconds > 250 Then
                            d = Date.Now
                            If Not (Me.Dispatcher Is Nothing) Then
                                Me.Dispatcher.BeginInvoke(Sub()
                                                              Me.Progress = numberOfCurrent
                                                          End Sub)
                            End If
                        End If
                    End If
                    iLine += 1
                Next
                ' Flushes the final item, which no later section change would close.
                AddItem(L2, dIt, fs)

                c.EndLoadSettings(fi.FullName)

                If Not (Me.Dispatcher Is Nothing) Then
                    ' Items are added on the UI thread because the collection is bound there. Each
                    ' Add raises CollectionChanged, which sets Id and SaveNeeded, so SaveNeeded is
                    ' cleared again only after all adds.
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  For Each dIt2 In L2
                                                      Me._Items.Add(dIt2)
                                                  Next
                                                  UpdateTagList()
                                                  SaveNeeded = False
                                                  RaiseEvent LoadFinished()
                                              End Sub)
                Else
                    For Each dIt2 In L2
                        Me._Items.Add(dIt2)
                    Next
                    UpdateTagList()
                    RaiseEvent LoadFinished()
                End If
            End If
        Catch ex As Exception
            Me.Dispatcher.BeginInvoke(Sub()
                                                                   Progress = 0
                                                               End Sub)

            ' The error message box is shown from the thread that ran LoadThread, which for
            ' LoadDelayed is the background thread.
            MessageBox.Show("#Error in LoadThread: " & ex.Message)
        End Try
        SaveNeeded = False
    End Sub

    ''' <summary>
    ''' Collects the distinct trimmed tags of all items, removes LTags entries whose Caption is no
    ''' longer among them, adds captions that are missing, then saves the list. The save runs
    ''' whenever Items is not Nothing, whether or not anything changed.
    ''' </summary>
    Public Sub UpdateTagList()
        Dim bSave As Boolean = False
        'Remove any Tag which is no longer here:
        If Me.Items IsNot Nothing Then
            Dim L As New List(Of String)
            For Each Item As SimpleDataViewModel In Me.Items
                If Not String.IsNullOrEmpty(Item.Tags) Then
                    For Each s As String In Item.Tags.Split(",")
                        s = s.Trim
                        If (Not String.IsNullOrEmpty(s)) Then
                            If Not L.Contains(s) Then L.Add(s)
                        End If
                    Next
                End If
            Next
            Dim i As Integer = 0
            ' After RemoveAt, the index is stepped back so that the element that moved into the
            ' freed slot is still checked. Removal compares Caption as stored, while the add step
            ' below compares trimmed text.
            While i <= LTags.Count - 1
                If Not L.Contains(LTags(i).Caption) Then
                    LTags.RemoveAt(i)
                    bSave = True
                    i -= 1
                End If
                i += 1
            End While
            For Each L2 As String In L
                Dim bFound As Boolean
                bFound = False
                For Each tag As TagInfoViewModel In LTags
                    If tag.Caption.Trim = L2.Trim Then
                        bFound = True
                        Exit For
                    End If
                Next
                If Not bFound Then
                    bSave = True
                    LTags.Add(New TagInfoViewModel With {.Caption = L2.Trim})
                End If
            Next

            TagInfoViewModel.SaveTagList(LTags)
        End If
    End Sub

    ''' <summary>
    ''' Completes an item and adds it to L only if no item in L has the same UniqueHash and Title
    ''' and its FrequencyMinimum is above 0. Items without a positive minimum frequency, and
    ''' duplicates, are dropped. The pending set is attached only if it is not Nothing and not
    ''' already in the list.
    ''' </summary>
    Private Sub AddItem(ByVal L As List(Of SimpleDataViewModel), ByVal it As SimpleDataViewModel, ByVal Item As FrequencyInterfaceLibrary.FrequencySet)
        If Not (it Is Nothing) Then
            If Not (it.FrequencyItems Is Nothing) Then
                If Not (it.FrequencyItems.Contains(Item)) Then
                    If Not (Item Is Nothing) Then
                        it.FrequencyItems.Add(Item)
                    End If
                End If
            End If
            ' The hash and range are computed after the last frequency set is attached, because
            ' the duplicate test and the minimum check read them.
            it.CalcHashId()
            it.CalcRange()
            Dim it2 As SimpleDataViewModel
            it2 = L.Where(Function(dIt) (dIt.UniqueHash = it.UniqueHash) And (dIt.Title = it.Title)).FirstOrDefault

            If (it2 Is Nothing) AndAlso it.FrequencyMinimum > 0 Then
                it.Loaded = True
                L.Add(it)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uploads the .hsh hash list written by Save in statistic mode. The list is read, then the
    ''' file is renamed to a numbered .bak (the directory's file count plus 1), so the next
    ''' statistic save starts a new list. Nothing happens without a network or a .hsh file.
    ''' </summary>
    Public Sub SubmitStatisticToWeb(ByVal fi As IO.FileInfo)
        Dim fi2 As New IO.FileInfo(fi.FullName & ".hsh")
        If NetworkInterface.GetIsNetworkAvailable AndAlso fi2.Exists Then
            Dim sList As String = My.Computer.FileSystem.ReadAllText(fi2.FullName, System.Text.Encoding.UTF8)
            Dim iFile As Integer = fi.Directory.GetFiles.Count + 1
            Try
                IO.File.Move(fi2.FullName, fi2.FullName & " - " & iFile.ToString & ".bak")
            Catch ex As Exception

            End Try
            Dim sUserName As String
            ' The user id is the txtEmailAddress setting when one is stored, otherwise
            ' "anonymous-" followed by the machine name; it is escaped before going into the
            ' query.
            sUserName = "anonymous-" & My.Computer.Name
            Dim s2 As String = ""
            AppSettings.TryToRestoreSetting("txtEmailAddress", s2, True)

            If Not String.IsNullOrEmpty(s2) Then
                sUserName = s2
            End If
            Dim uri As New Uri("http://www.statistics.example/lorsatro/Statistic.ashx?ver=1&userid=" & Uri.EscapeDataString(sUserName) & "&mode=putlist" & "&datetime=" & Date.Now.Ticks.ToString, UriKind.Absolute)
            Dim request As WebClient
            request = New WebClient
            request.Encoding = System.Text.Encoding.UTF8
            ' Upload is asynchronous, and its result is not observed.
            request.UploadStringAsync(uri, sList)
        End If
    End Sub

    ''' <summary>
    ''' Asks the same endpoint with mode=getlist and passes fi as user state, so the completion
    ''' handler knows which file to update.
    ''' </summary>
    Public Sub DownloadStatisticFromWeb(ByVal fi As IO.FileInfo)
        If NetworkInterface.GetIsNetworkAvailable Then
            Dim uri As Uri
            Dim sUserName As String
            sUserName = "anonymous-" & My.Computer.Name
            Dim s2 As String = ""
            AppSettings.TryToRestoreSetting("txtEmailAddress", s2, True)

            If Not String.IsNullOrEmpty(s2) Then
                sUserName = s2
            End If

            uri = New Uri("http://www.statistics.example/lorsatro/Statistic.ashx?ver=1&userid=" & System.Uri.EscapeDataString(sUserName) & "&mode=getlist" & "&datetime=" & Date.Now.Ticks.ToString, UriKind.Absolute)
            Dim request As WebClient
            request = New WebClient
            AddHandler request.DownloadStringCompleted, AddressOf wcStatisticDownloaded_DownloadStringCompleted
            request.Encoding = System.Text.Encoding.UTF8
            request.DownloadStringAsync(uri, fi)
        End If
    End Sub

    ''' <summary>
    ''' Expects a response of "hash=count" pairs separated by ';'; for duplicate keys the first
    ''' value is kept. For each item whose UniqueHash is listed, StatisticCountPublic is set on the
    ''' UI thread and written to the file. Any error, from the download or from here, is swallowed.
    ''' </summary>
    Private Sub wcStatisticDownloaded_DownloadStringCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)
        Try
            If e.Error Is Nothing Then
                Dim iStatisticCount As New Dictionary(Of String, Integer)
                For Each s As String In e.Result.Split(";")
                    If s.Contains("=") Then
                        Dim sKey As String = s.Split("=")(0)
                        Dim sVal As String = s.Split("=")(1)
                        Dim iVal As Integer = myVal(sVal)
                        If Not iStatisticCount.ContainsKey(sKey) Then
                            iStatisticCount.Add(sKey, iVal)
                        End If
                    End If
                Next

                Dim c As New clsXmlBuilder
                Dim fi As IO.FileInfo
                fi = CType(e.UserState, IO.FileInfo)
                ' Opens the file for saving with its own builder and closes it after the loop, so
                ' all Modify calls go into one save session.
                c.SaveModifyFlagAfterReadSingleValue = False
                c.StartSaveSettings(fi.FullName, False)

                For i As Integer = 0 To Me.Items.Count - 1
                    Dim it As SimpleDataViewModel = Me.Items(i)
                    If (iStatisticCount.ContainsKey(it.UniqueHash)) Then
                        Dim iCount As Integer = iStatisticCount(it.UniqueHash)
                        If Not (Me.Dispatcher Is Nothing) Then
                            Me.Dispatcher.BeginInvoke(Sub()
                                                          it.StatisticCountPublic = iCount
                                                      End Sub)
                        End If
                        ' The section index is the item's current position in Items, the same
                        ' numbering Save uses, so it points at the right section only while the
                        ' order matches the last save.
                        c.Modify(fi.FullName, "SimpleDataViewModel" & i.ToString, "Main", "StatisticCountPublic", iCount.ToString("0"))
                    End If
                Next

                c.EndSaveSettings(fi.FullName)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Full save; the caller's builder, or a private one when cXml is Nothing, does the writing.
    ''' </summary>
    Public Sub Save(ByVal fi As System.IO.FileInfo, ByVal cXml As clsXmlBuilder)
        Save(fi, False, cXml)
    End Sub

    ''' <summary>
    ''' A builder passed in is written to but not started or ended here, so the caller brackets it;
    ''' a missing builder is created and bracketed locally. In full mode, every public property of
    ''' each item is written by reflection to section SimpleDataViewModel plus its index, under
    ''' group Main, or under FrequencyItems plus the set index for each frequency set. In statistic
    ''' mode, only items whose local count changed are written.
    ''' </summary>
    Public Sub Save(ByVal fi As System.IO.FileInfo, ByVal StatisticOnly As Boolean, ByVal cXml As clsXmlBuilder)
        Dim d As Date
        Dim PrivateXml As Boolean = False

        If cXml Is Nothing Then
            cXml = New clsXmlBuilder
            PrivateXml = True
        End If
        d = Date.Now
        Progress = 1
        Dim sIndexFileLine As String = ""
        SaveNeeded = False
        If PrivateXml Then
            cXml.SaveModifyFlagAfterReadSingleValue = False
            cXml.StartSaveSettings(fi.FullName, False)
        End If


        For i As Integer = 0 To Me.Items.Count - 1
            Dim it As SimpleDataViewModel
            it = Me.Items(i)
            If Not StatisticOnly Then
                For Each Prop As PropertyInfo In it.GetType.GetProperties()
                    If Prop.Name = "FrequencyItems" Then
                        Dim j As Integer = 0
                        For Each fs As FrequencyInterfaceLibrary.FrequencySet In it.FrequencyItems
                            For Each Prop2 As PropertyInfo In fs.GetType.GetProperties()
                                Dim v2 As Object = Prop2.GetValue(fs, Nothing)
                                Dim s As String = TypeToString(v2)
                                If Prop2.Name.Contains("Frequency") Then
                                    ' For the property named exactly Frequency, a readable copy is
                                    ' also stored as REM_Frequency, or the word PROTECTED for
                                    ' protected items. LoadThread skips REM_ names, so this copy
                                    ' is never read back.
                                    If Prop2.Name = "Frequency" Then
                                        'nur zu Test-Zwecken!
                                        If Not (it.IsProtected) Then
                                            cXml.Modify(fi.FullName, "SimpleDataViewModel" & i.ToString, Prop.Name & j.ToString, "REM_" & Prop2.Name, s)
                                        Else
                                            cXml.Modify(fi.FullName, "SimpleDataViewModel" & i.ToString, Prop.Name & j.ToString, "REM_" & Prop2.Name, "PROTECTED")
                                        End If
                                    End If

                                    ' Properties whose names contain Frequency are stored as
                                    ' Base64 of their UTF-8 text, which LoadThread decodes.
                                    s = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s))
                                End If

                                Dim bMod As Boolean

                                bMod = cXml.Modify(fi.FullName, "SimpleDataViewModel" & i.ToString, Prop.Name & j.ToString, Prop2.Name, s)
                            Next
                            j += 1
                        Next
                    Else
                        Dim v As Object = Prop.GetValue(it, Nothing)
                        Dim s As String = TypeToString(v)
                        If Prop.Name.Contains("Frequency") Then
                            s = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s))
                        End If
                        cXml.Modify(fi.FullName, "SimpleDataViewModel" & i.ToString, "Main", Prop.Name, s)
                    End If
                Next
            ElseIf it.StatisticCountLocalChanged Then
                ' The flag is cleared so that the same change is not counted twice; the hash is
                ' added to the line appended to the .hsh file.
                it.StatisticCountLocalChanged = False
                sIndexFileLine &= it.UniqueHash & ";"
                cXml.Modify(fi.FullName, "SimpleDataViewModel" & i.ToString, "Main", "StatisticCountLocal", it.StatisticCountLocal.ToString("0"))
            End If

            ' Example: item 3 of 4 gives 75. DoEvents runs at most every 100 ms so that the window
            ' keeps painting while Save runs on the UI thread.
            Progress = (i / (Me.Items.Count + 0)) * 100
            If Date.Now.Subtract(d).TotalMilliseconds > 100 Then
                d = Date.Now
                Windows.Forms.Application.DoEvents()
            End If
        Next
        ' ItemCount is written in both modes; LoadThread reads it back from MainInfo.
        cXml.Modify(fi.FullName, "MainInfo", "Database", "ItemCount", Me.Items.Count.ToString)
        If PrivateXml Then cXml.EndSaveSettings(fi.FullName)
        Try
            ' The hash line is appended to the .hsh file only when it is longer than five
            ' characters; write errors are ignored.
            If sIndexFileLine.Length > 5 Then
                My.Computer.FileSystem.WriteAllText(fi.FullName & ".hsh", sIndexFileLine, True, System.Text.Encoding.UTF8)
            End If
        Catch ex As Exception

        End Try

        fi.Refresh()

        Progress = 0
    End Sub

    ''' <summary>
    ''' Each added item gets its current position as Id, and any add or remove sets SaveNeeded. A
    ''' Clear raises a reset without item lists, so it changes neither.
    ''' </summary>
    Private Sub _Items_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        If Not (e.NewItems Is Nothing) Then
            SaveNeeded = True
            For Each newit As SimpleDataViewModel In e.NewItems
                newit.Id = Items.IndexOf(newit)
            Next
        End If
        If Not (e.OldItems Is Nothing) Then
            SaveNeeded = True
        End If
    End Sub


End Class
