' Holds a list of frequency-data items read from a settings file, filters them for a WPF view, and
' writes them and their usage statistics back. LoadDelayed or LoadNow parse the file line by line
' into items and remember which file section each came from. They then add the items to Items, on
' the dispatcher when one is set, and rebuild the shared tag list. Filter installs a predicate on
' the default collection view that calls FindMatches, which also stores match details on each
' item. Save either rewrites every item, numbering sections by list index, or updates only changed
' local counts and appends their hashes to a side file that SubmitStatisticToWeb uploads;
' DownloadStatisticFromWeb writes public counts back into the file.
Imports System.IO
Imports System.Net.NetworkInformation
Imports TormeFen.TB.String.modString
Imports TormeFen.TB.Math.modMath
Imports FrequencyInterfaceLibrary
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Data
Imports System.Windows.Media


Public Class SimpleDataViewModels
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared by every instance: UpdateTagList reduces it to the tags found in the calling
    ''' instance's Items, so the last instance to update it decides its content.
    ''' </summary>
    Public Shared LTags As New ObjectModel.ObservableCollection(Of TagInfoViewModel)
    ''' <summary>
    ''' When True, UpdateTagList persists LTags through TagInfoViewModel.SaveTagList after
    ''' rebuilding it.
    ''' </summary>
    Public AllowSaveTagList As Boolean = False

    ''' <summary>
    ''' Stays MinValue until a statistic reply has been parsed and written into the file.
    ''' </summary>
    Public StatisticDownloadedFromWeb As DateTime = DateTime.MinValue

    ' The file section number each item of the last load came from.
    Private _LoadedSections As New Dictionary(Of SimpleDataViewModel, Integer)

    ''' <summary>
    ''' Items not in the map use the caller's index; that covers items added after loading and all
    ''' items after a full Save clears the map. Example: if sections 0, 2 and 3 were kept because
    ''' section 1 was dropped as a duplicate, the item at index 1 resolves to section 2 until a full
    ''' Save rewrites it as section 1.
    ''' </summary>
    Private Function SectionIndexOf(it As SimpleDataViewModel, defaultIndex As Integer) As Integer
        Dim Section As Integer
        If _LoadedSections.TryGetValue(it, Section) Then Return Section
        Return defaultIndex
    End Function

    ''' <summary>
    ''' Default view over Items, created in the constructor; Filter replaces its predicate.
    ''' </summary>
    Property FilteredItems As ICollectionView
    Property IsDataLoaded As Boolean

    Private WithEvents _Nav As Windows.Navigation.NavigationService
    Public Dispatcher As Windows.Threading.Dispatcher
    ''' <summary>
    ''' Raised after loaded items are in Items and the tag list is rebuilt, on the dispatcher when
    ''' one is set.
    ''' </summary>
    Public Event LoadFinished()

    ''' <summary>
    ''' WithEvents lets _Items_CollectionChanged see adds and removals on whatever collection the
    ''' Items setter assigns.
    ''' </summary>
    Private WithEvents _Items As ObjectModel.ObservableCollection(Of SimpleDataViewModel)
    Public Property Items As ObjectModel.ObservableCollection(Of SimpleDataViewModel)
        Get
            Return _Items
        End Get
        Set(value As ObjectModel.ObservableCollection(Of SimpleDataViewModel))
            _Items = value
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _SaveNeeded As Boolean = False
    Public Property SaveNeeded As Boolean
        Get
            Return _SaveNeeded
        End Get
        Set(value As Boolean)
            ' Exiting on an unchanged value keeps Progress from being reset and avoids a redundant
            ' notification.
            If _SaveNeeded = value Then Exit Property
            _SaveNeeded = value
            ' Any change of the flag, in either direction, drops Progress to 0.
            Progress = 0
            RaisePropertyChanged("SaveNeeded")
        End Set
    End Property

    Private _Progress As Double = 0
    Public Property Progress As Double
        Get
            Return _Progress
        End Get
        Set(value As Double)
            'allow if difference from current value is > 1 ...OR... when value to set is below 1 or above 98
            If Math.Abs(_Progress - value) > 1.0 Or (_Progress <> value And (value < 1 Or value > 98)) Then
                _Progress = value
                Try
                Catch ex As Exception

                End Try
                RaisePropertyChanged("Progress")
            End If
        End Set
    End Property

    Public Sub New()
        Items = New ObjectModel.ObservableCollection(Of SimpleDataViewModel)
        ' GetDefaultView returns the view that WPF bindings to Items use by default, so a Filter
        ' set on it hides items in those bound lists.
        FilteredItems = CollectionViewSource.GetDefaultView(Items)
    End Sub

#Region "File Tags"
    Private _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            If _Title = value Then Exit Property
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Frequency holds ";"-separated entries, each converted by kHzMhzToHz and optionally followed
    ''' by a value in parentheses. That value becomes MeasureValuePercent when its frequency gives
    ''' the best match. Example: "528(40);7.83" pairs the first frequency with 40.
    ''' </summary>
    Public Sub Filter(Keyword As String, Frequency As String, Tags As String)
        Dim ListOfFrequencies As New List(Of Double)
        Dim ListOfMv As New List(Of Integer)
        ' Starts at 1 and grows to the largest parsed frequency; FindMatches scales its tolerance
        ' by it.
        Dim UserMaxF As Double = 1


        If Not String.IsNullOrEmpty(Frequency) Then

            For Each cFreq As String In Frequency.Split(";")
                Dim FreqMvStr As String = ""
                If cFreq.Contains("(") Then 'Extract Mv Data
                    FreqMvStr = ExtractStringFromString(cFreq, 0, "(", ")")
                    cFreq = cFreq.Substring(0, cFreq.IndexOf("("))
                End If
                Dim FreqHz As Double = kHzMhzToHz(cFreq)
                ' Only positive frequencies are kept, and both lists are added together so their
                ' indexes stay aligned.
                If FreqHz > 0 Then
                    ListOfFrequencies.Add(FreqHz)
                    ListOfMv.Add(CInt(myVal(FreqMvStr, True)))
                End If
                UserMaxF = Math.Max(FreqHz, UserMaxF)
            Next
        End If
        ' The lambda captures the parsed lists, so parsing happens once per call; Refresh then
        ' reruns the predicate for every item.
        FilteredItems.Filter = Function(Item As SimpleDataViewModel)
                                   Return FindMatches(Item, Keyword, ListOfFrequencies, Tags, ListOfMv, UserMaxF)
                               End Function
        FilteredItems.Refresh()
    End Sub

    ''' <summary>
    ''' Parses Frequency the same way Filter does and evaluates one item without changing
    ''' FilteredItems.
    ''' </summary>
    Public Function FindMatches(Item As SimpleDataViewModel, Keyword As String, Frequency As String, Tags As String) As Boolean
        Dim ListOfFrequencies As New List(Of Double)
        Dim ListOfMv As New List(Of Integer)
        Dim UserMaxF As Double = 1

        If Not String.IsNullOrEmpty(Frequency) Then
            For Each cFreq As String In Frequency.Split(";")
                Dim FreqMvStr As String = ""
                If cFreq.Contains("(") Then 'Extract Mv Data
                    FreqMvStr = ExtractStringFromString(cFreq, 0, "(", ")")
                    cFreq = cFreq.Substring(0, cFreq.IndexOf("("))
                End If
                Dim FreqHz As Double = kHzMhzToHz(cFreq)
                If FreqHz > 0 Then
                    ListOfFrequencies.Add(FreqHz)
                    ListOfMv.Add(CInt(myVal(FreqMvStr, True)))
                End If
                UserMaxF = Math.Max(FreqHz, UserMaxF)
            Next
        End If
        Return FindMatches(Item, Keyword, ListOfFrequencies, Tags, ListOfMv, UserMaxF)
    End Function
    ''' <summary>
    ''' Returns True at once when keyword, frequencies and tags are all empty. Otherwise a non-empty
    ''' Tags needs one whole shared tag, and a non-empty Keyword must occur in Title or Description.
    ''' Given frequencies reject an item whose closest frequency is off by more than about 1% of the
    ''' largest requested one. Display fields on the item are written too; after a failed tag test
    ''' only MatchBestFrequencyString is reset.
    ''' </summary>
    Public Function FindMatches(Item As SimpleDataViewModel, Keyword As String, LFrequencies As List(Of Double), Tags As String, LMv As List(Of Integer), UserMaxF As Double) As Boolean
        Dim RetVal As Boolean = False

        Dim static_TagFound As Boolean = False

        Item.MatchBestFrequencyString = ""


        If String.IsNullOrEmpty(Keyword) And ((LFrequencies Is Nothing) OrElse LFrequencies.Count = 0) And String.IsNullOrEmpty(Tags) Then
            Return True
        End If
        '-----------------------------------------------------------------------------------------------------TAG CHECK-----------------------------------------------------------------------------------------------------

        If Not String.IsNullOrEmpty(Tags) Then
            ' Both sides are lower-cased, ";" becomes "," and TrimToChars is given the lower-case
            ' letters and the comma. Wrapping in commas matches whole tags only. Example: item
            ' tags "file,music" give ",file,music,", which contains ",music," but not ",mus,".
            Dim TmpWordFilter As String = TrimToChars(Tags.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz,")
            Dim TmpWordItem As String = TrimToChars(Item.Tags.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz,")
            For Each TmpFilterWordItem As String In TmpWordFilter.Split(",")
                If Not String.IsNullOrEmpty(TmpFilterWordItem) Then
                    TmpFilterWordItem = TrimToChars(TmpFilterWordItem.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz,")
                    If ("," & TmpWordItem & ",").Contains("," & TmpFilterWordItem & ",") Then static_TagFound = True
                End If
            Next
        Else
            ' Without a tag filter every item passes this stage.
            static_TagFound = True
        End If
        '-----------------------------------------------------------------------------------------------------KEYWORD-----------------------------------------------------------------------------------------------------
        If static_TagFound Then
            RetVal = True
            'Test Keyword
            If Not String.IsNullOrEmpty(Keyword) Then
                RetVal = False
                ' Keyword comparison is case-insensitive on Title and Description.
                If Item.Title.ToLower.Contains(Keyword.ToLower) Then RetVal = True
                If Item.Description.ToLower.Contains(Keyword.ToLower) Then RetVal = True
            End If
            '-----------------------------------------------------------------------------------------------------FREQUENCY-----------------------------------------------------------------------------------------------------
            If LFrequencies.Count > 0 Then
                ' BestFreqHit is the smallest absolute difference over all pairs of requested and
                ' item frequencies. It is not reset per requested frequency, so LocalBestHit
                ' records only an item frequency that beats every earlier pair.
                Dim BestFreqHit As Double = -1
                Dim BestFreqHitMv As Integer = 0
                For FilterFreqLoop As Integer = 0 To LFrequencies.Count - 1

                    Dim FilterFrequency As Double = LFrequencies(FilterFreqLoop)

                    Dim LocalBestHit As Double = -1
                    For i As Integer = 0 To Item.FrequencyItems.Count - 1
                        Dim CurrentDiff As Double = Math.Abs(FilterFrequency - Item.FrequencyItems(i).Frequency)
                        If BestFreqHit < 0 Or BestFreqHit > CurrentDiff Then
                            LocalBestHit = Item.FrequencyItems(i).Frequency
                            BestFreqHit = CurrentDiff
                            ' Keeps the parenthesised value of the requested frequency that
                            ' produced the current best, if the list has one at that position.
                            If LMv Is Nothing = False AndAlso (LMv.Count - 1) >= FilterFreqLoop Then
                                BestFreqHitMv = LMv(FilterFreqLoop)
                            End If
                        End If
                    Next

                    ' Each item frequency that improved the best hit is added once as text,
                    ' followed by ", ".
                    If LocalBestHit > -1 Then
                        Dim tmpString As String = HzToKhzMhz(CSng(LocalBestHit), False) & ", "

                        If Not Item.MatchBestFrequencyString.Contains(tmpString) Then
                            Item.MatchBestFrequencyString &= tmpString
                        End If
                    End If
                Next
                ' Removes the trailing separator left by the loop.
                Item.MatchBestFrequencyString = TrimEnd(Item.MatchBestFrequencyString, ", ", False)
                ' A negative BestFreqHit means the item has no frequency entries; the result then
                ' rests on the tag and keyword tests, with maximal delta and no color.
                If BestFreqHit < 0 Then
                    Item.MeasureValuePercent = 0
                    Item.MatchDelta = Double.MaxValue
                    Item.MatchColor = Colors.Transparent
                Else

                    Item.MeasureValuePercent = BestFreqHitMv
                    Item.MatchDelta = BestFreqHit
                    ' Differences under 1 count as exact, shown pure green, and skip the tolerance
                    ' test.
                    If BestFreqHit < 1 Then
                        Item.MatchColor = Color.FromArgb(255, 0, 255, 0)
                    Else

                        ' A zero maximum would give a ratio of 0.5, below the threshold; the
                        ' UserMaxF that Filter computes is never below 1.
                        If UserMaxF = 0 Then UserMaxF = BestFreqHit
                        Dim MaxDelta As Double = UserMaxF / 2
                        ' Divides half the largest requested frequency by the delta; myTrim gets
                        ' the bounds 0 and 250 to keep the value within Byte range. The item needs
                        ' at least 50, so the delta must be within about UserMaxF/100. Example:
                        ' UserMaxF 1000 and delta 5 give 500/5 = 100, which is accepted with color
                        ' (155, 100, 0). A delta of 20 gives 25, and the item is rejected.
                        Dim PercentOfMaxDelta As Byte = CByte(myTrim(MaxDelta / BestFreqHit, 0.0, 250.0))

                        If PercentOfMaxDelta < 50 Then
                            RetVal = False
                        End If

                        ' Red falls and green rises as the match tightens.
                        Item.MatchColor = Color.FromArgb(255, CByte(255 - PercentOfMaxDelta), PercentOfMaxDelta, 0)
                    End If
                End If

            Else
                ' Without a frequency filter the display fields are cleared so earlier results
                ' don't linger.
                Item.MeasureValuePercent = 0
                Item.MatchDelta = 0
                Item.MatchColor = Colors.Transparent
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Clears Items and sets 5% on the calling thread, then parses on a below-normal background
    ''' thread. Items is filled through Dispatcher when that field is set; otherwise LoadThread
    ''' takes the dispatcher current on the background thread.
    ''' </summary>
    Public Sub LoadDelayed(fi As FileInfo)
        IsDataLoaded = True
        Progress = 5
        Items.Clear()

        Dim th As New System.Threading.Thread(New ParameterizedThreadStart(AddressOf LoadThread))
        th.IsBackground = True
        th.Priority = ThreadPriority.BelowNormal
        ' Refresh re-reads the file's attributes so the Exists check in LoadThread sees its
        ' present state.
        fi.Refresh()
        th.Start(fi)

        ' This runs right after the thread starts, not after loading; LoadThread clears SaveNeeded
        ' again when it finishes.
        SaveNeeded = False
    End Sub
    ''' <summary>
    ''' Same parsing on the calling thread; it returns after Items is filled, directly or through
    ''' Dispatcher.Invoke.
    ''' </summary>
    Public Sub LoadNow(fi As FileInfo)
        LoadThread(fi)
    End Sub

    Private Sub LoadThread(ThObj As Object)
        ' Falls back to the dispatcher of the thread running the load.
        If Dispatcher Is Nothing Then Dispatcher = Windows.Threading.Dispatcher.CurrentDispatcher
        Dim sw As New Stopwatch
        sw.Start()
        Try
            Dim fi As FileInfo = DirectCast(ThObj, FileInfo)
            Dim cXmlReadFileChanged As DateTime = DateTime.Now
            ' Items and section numbers are gathered locally and published only at the end, so the
            ' bound Items is not touched during parsing.
            Dim LocalItems As New List(Of SimpleDataViewModel)
            Dim LocalSections As New Dictionary(Of SimpleDataViewModel, Integer)
            Dim xml = New clsXmlBuilder

            If fi.Exists Then

                Dim ItemCountStr As String = ""
                xml.ReadSingleValue(fi.FullName, "MainInfo", "Database", "ItemCount", ItemCountStr)
                Dim sw2 As New Stopwatch
                sw2.Start()
                ' Each used line is read as section;group;property;value, the layout that Save
                ' writes through Modify.
                Dim cFile = xml.GetFullFile(fi.FullName, True)
                sw2.Stop()

                Dim ItemCount As Integer = CInt(myVal(ItemCountStr, True))
                ItemCount = myTrim(ItemCount, 1, Integer.MaxValue)
                xml.StartLoadSettings(fi.FullName)
                ' Invoke waits until the dispatcher thread has applied the value.
                If Dispatcher IsNot Nothing Then Dispatcher.Invoke(Sub() Progress = 10)
                Dim currentStaticIdValue As Integer = 0
                Dim currentStaticLastSimpeDataViewModelId As Integer = -1
                Dim currentStaticLastFrequencySetId As Integer = -1
                Dim currentItem As SimpleDataViewModel = Nothing
                Dim currentAddData As FrequencySet = Nothing
                Dim LoopCount As Integer
                For Each cLine As String In cFile
                    ' Lines with fewer than four fields only advance LoopCount.
                    If cLine.Split(";").Length >= 4 Then
                        Dim Part1 As String = cLine.Split(";")(0)
                        Dim Part2 As String = cLine.Split(";")(1)
                        Dim Part3 As String = cLine.Split(";")(2)
                        Dim Part4 As String = cLine.Split(";")(3)
                        ' Empty values and REM_ entries are skipped; REM_ entries are the readable
                        ' frequency copies Save writes beside the encoded ones.
                        If Not String.IsNullOrEmpty(Part4) AndAlso Not Part3.StartsWith("REM_") Then
                            If Part1.StartsWith("SimpleDataViewModel") Then
                                Dim tmp As Integer = CInt(myVal(Part1.Substring("SimpleDataViewModel".Length)))
                                ' A new section number closes the previous item. AddItem may drop
                                ' it, and its section is recorded only when LocalItems grew, so
                                ' the map holds just kept items. Each new item starts tagged
                                ' "FILE" and with the file name.
                                If tmp <> currentStaticLastSimpeDataViewModelId Then
                                    AddItem(LocalItems, currentItem, currentAddData)
                                    If LocalSections.Count < LocalItems.Count Then LocalSections(currentItem) = currentStaticLastSimpeDataViewModelId
                                    currentAddData = Nothing
                                    currentItem = New SimpleDataViewModel
                                    currentItem.AddTag("FILE")
                                    currentItem.AddTag(fi.Name)
                                    currentStaticLastSimpeDataViewModelId = tmp
                                    currentStaticLastFrequencySetId = -1
                                End If


                                If Part2.StartsWith("FrequencyItems") Then
                                    Dim tmp2 As Integer = CInt(myVal(Part2.Substring("FrequencyItems".Length)))
                                    ' A new set number pushes the finished set into the current
                                    ' item; an item's last set is pushed later by AddItem.
                                    If tmp2 <> currentStaticLastFrequencySetId Then
                                        If currentAddData IsNot Nothing Then currentItem.FrequencyItems.Add(currentAddData)
                                        currentAddData = New FrequencySet
                                        currentStaticLastFrequencySetId = tmp2
                                    End If

                                    Try
                                        Dim Prop As Reflection.PropertyInfo
                                        ' The property is looked up by the name in the third
                                        ' field; an unknown name leaves Prop Nothing and the
                                        ' handler skips the line.
                                        Prop = currentAddData.GetType.GetProperty(Part3)
                                        Dim TmpVal = Prop.GetValue(currentAddData, Nothing)
                                        Try
                                            ' Frequency-named values are Base64 of UTF-8 text; a
                                            ' value that fails to decode is used as it stands.
                                            If Prop.Name.Contains("Frequency") Then Part4 = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Part4))
                                        Catch ex As Exception
                                        End Try
                                        ' StringToType receives the current value to convert the
                                        ' text to that value's type.
                                        TmpVal = TB_Language_Editor.TB.Controls.WPF.modControls.StringToType(Part4, TmpVal)
                                        Prop.SetValue(currentAddData, TmpVal, Nothing)
                                    Catch ex As Exception
                                        ex = ex
                                    End Try

                                Else
                                    Try
                                        Dim Prop As Reflection.PropertyInfo
                                        ' Same handling for item properties outside the frequency
                                        ' sets, such as group "Main".
                                        Prop = currentItem.GetType.GetProperty(Part3)
                                        Dim TmpVal = Prop.GetValue(currentItem, Nothing)
                                        Try
                                            If Prop.Name.Contains("Frequency") Then Part4 = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Part4))
                                        Catch ex As Exception
                                        End Try
                                        TmpVal = TB_Language_Editor.TB.Controls.WPF.modControls.StringToType(Part4, TmpVal)
                                        Prop.SetValue(currentItem, TmpVal, Nothing)
                                    Catch ex As Exception
                                        ex = ex
                                    End Try
                                End If


                            End If
                        End If

                        currentStaticIdValue += 1

                        Dim LocProgress As Double = (LoopCount / (cFile.Count - 1)) * 90
                        LocProgress += 10
                        If DateTime.Now.Subtract(cXmlReadFileChanged).TotalMilliseconds > 250 Then
                            cXmlReadFileChanged = DateTime.Now
                            System.Windows.Forms.Application.DoEvents()
                            If Dispatcher IsNot Nothing Then Dispatcher.Invoke(Sub() Progress = LocProgress)
                        End If
                    End If
                    LoopCount += 1
                Next
                ' Flushes the last item, which no later section change would close.
                AddItem(LocalItems, currentItem, currentAddData)
                If LocalSections.Count < LocalItems.Count Then LocalSections(currentItem) = currentStaticLastSimpeDataViewModelId

                xml.EndLoadSettings(fi.FullName)
                ' Replaced whole, so SectionIndexOf sees only this load's numbering.
                _LoadedSections = LocalSections

                If Dispatcher IsNot Nothing Then
                    ' Each Add raises CollectionChanged, which assigns Id and sets SaveNeeded; the
                    ' final SaveNeeded = False clears it again.
                    Dispatcher.Invoke(Sub()
                                          For Each it In LocalItems
                                              Items.Add(it)
                                          Next
                                          UpdateTagList()
                                          RaiseEvent LoadFinished()
                                      End Sub)
                Else
                    For Each it In LocalItems
                        Items.Add(it)
                    Next
                    UpdateTagList()
                    RaiseEvent LoadFinished()
                End If


            End If
            sw.Stop()

            Debug.WriteLine("SimpleDataViewModels:LoadThread Time: " & sw.ElapsedMilliseconds & " ms")
        Catch ex As Exception
            ' On failure Progress returns to 0 and the error text is shown in a message box.
            Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(Sub() Progress = 0)
            System.Windows.MessageBox.Show("#Error [80083] in LoadThread: " & ex.Message)
        End Try
        If Dispatcher IsNot Nothing Then Dispatcher.Invoke(Sub() Progress = 100)
        ' If adding items had turned SaveNeeded on, this change sends Progress from 100 back to 0
        ' through the setter.
        SaveNeeded = False
    End Sub
    ''' <summary>
    ''' Rebuilds LTags from the distinct trimmed, comma-separated tags of all items. Captions that
    ''' no item uses are removed, and missing tags are appended while the existing order is kept.
    ''' </summary>
    Public Sub UpdateTagList()
        ' This local hides the SaveNeeded property, so the tag changes below do not mark the data
        ' as needing a save.
        Dim SaveNeeded = False
        If Not Items Is Nothing Then
            Dim LTagsOfAllItems As New List(Of String)
            For Each cItem In Items
                If Not String.IsNullOrEmpty(cItem.Tags) Then
                    For Each tmp In cItem.Tags.Split(",")
                        tmp = tmp.Trim
                        If Not String.IsNullOrEmpty(tmp) Then
                            If Not LTagsOfAllItems.Contains(tmp) Then
                                LTagsOfAllItems.Add(tmp)
                            End If
                        End If
                    Next
                End If
            Next

            Dim i As Integer
            While i <= LTags.Count - 1
                If Not LTagsOfAllItems.Contains(LTags(i).Caption) Then
                    LTags.RemoveAt(i)
                    SaveNeeded = True
                    ' Stepping back after RemoveAt keeps the index on the element that moved into
                    ' the removed slot.
                    i -= 1
                End If
                i += 1
            End While

            For Each CTag As String In LTagsOfAllItems
                Dim WasAlreadyExisting As Boolean = False
                For Each cEx In LTags
                    If cEx.Caption.Trim = CTag.Trim Then WasAlreadyExisting = True : Exit For
                Next
                If WasAlreadyExisting = False Then
                    SaveNeeded = True
                    LTags.Add(New TagInfoViewModel With {.Caption = CTag.Trim})
                End If
            Next

            If AllowSaveTagList Then TagInfoViewModel.SaveTagList(LTags)
        End If
    End Sub

    ''' <summary>
    ''' Appends the pending frequency set if it is absent, then calls CalcHashId and CalcRange. The
    ''' item is added only when no earlier item has the same UniqueHash, Title and DateCreated and
    ''' its FrequencyMinimum is above 0.
    ''' </summary>
    Private Sub AddItem(L As List(Of SimpleDataViewModel), it As SimpleDataViewModel, Item As FrequencySet)
        If it IsNot Nothing Then
            If it.FrequencyItems IsNot Nothing Then
                If Not it.FrequencyItems.Contains(Item) Then If Item IsNot Nothing Then it.FrequencyItems.Add(Item)
            End If
            it.CalcHashId()
            it.CalcRange()
            Dim SameItem As SimpleDataViewModel = L.Where(Function(dIt) dIt.UniqueHash = it.UniqueHash And dIt.Title = it.Title And dIt.DateCreated = it.DateCreated).FirstOrDefault()
            If SameItem Is Nothing Then
                If it.FrequencyMinimum > 0 Then
                    it.Loaded = True
                    L.Add(it)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uploads the hashes that statistic-only saves appended to the ".hsh" side file. The file is
    ''' first renamed to ".bak" with the directory's file count plus one, so later saves start a new
    ''' list. A failed rename does not stop the upload, which runs asynchronously with no completion
    ''' handler.
    ''' </summary>
    Public Sub SubmitStatisticToWeb(fi As FileInfo)
        Dim fiHash As New FileInfo(fi.FullName & ".hsh")
        If NetworkInterface.GetIsNetworkAvailable Then
            If fiHash.Exists Then
                Dim hshList As String = My.Computer.FileSystem.ReadAllText(fiHash.FullName, System.Text.Encoding.UTF8)
                Dim fileCount As Integer = fi.Directory.GetFiles.Count + 1
                Try
                    IO.File.Move(fiHash.FullName, fiHash.FullName & " - " & fileCount.ToString & ".bak")
                Catch ex As Exception

                End Try
                ' The user id is the saved txtEmailAddress setting when present, else "anonymous-"
                ' plus the computer name.
                Dim UserName = "anonymous-" & My.Computer.Name
                Dim SavedSetting As String = ""
                AppSettings.TryToRestoreSetting("txtEmailAddress", SavedSetting, True)
                If Not String.IsNullOrEmpty(SavedSetting) Then UserName = SavedSetting


                Dim StrUrl As String = "http://www.statistics.example/lorsatro/Statistic.ashx?ver=1&userid=" & Global.System.Uri.EscapeDataString(UserName) & "&mode=putlist&datetime=" & Date.Now.Ticks.ToString()
                Dim Uri As Uri = New Uri(StrUrl, UriKind.Absolute)
                Dim wc As New Net.WebClient
                wc.Encoding = System.Text.Encoding.UTF8
                ' UploadStringAsync sends the hash list as the body of a POST request.
                wc.UploadStringAsync(Uri, hshList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requests public counts asynchronously and passes fi as user state, so the completion handler
    ''' knows which file to update.
    ''' </summary>
    Public Sub DownloadStatisticFromWeb(fi As FileInfo)
        If NetworkInterface.GetIsNetworkAvailable Then
            Dim UserName = "anonymous-" & My.Computer.Name
            Dim SavedSetting As String = ""
            AppSettings.TryToRestoreSetting("txtEmailAddress", SavedSetting, True)
            If Not String.IsNullOrEmpty(SavedSetting) Then UserName = SavedSetting


            Dim StrUrl As String = "http://www.statistics.example/lorsatro/Statistic.ashx?ver=1&userid=" & Global.System.Uri.EscapeDataString(UserName) & "&mode=getlist&datetime=" & Date.Now.Ticks.ToString()
            Dim Uri As Uri = New Uri(StrUrl, UriKind.Absolute)
            Dim wc As New Net.WebClient
            AddHandler wc.DownloadStringCompleted, AddressOf wcStatisticDownloaded_DownloadStringCompleted
            wc.Encoding = System.Text.Encoding.UTF8
            wc.DownloadStringAsync(Uri, fi)
        End If
    End Sub

    Private Sub wcStatisticDownloaded_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs)
        Try
            If e.Error Is Nothing Then
                Dim Dic As New Dictionary(Of String, Integer)
                ' The reply is read as ";"-separated "hash=count" pairs; for a repeated hash the
                ' first count wins.
                For Each txt As String In e.Result.Split(";")
                    If txt.Contains("=") Then
                        Dim hash As String = txt.Split("=")(0)
                        Dim tmp As String = txt.Split("=")(1)
                        Dim value As Integer = CInt(myVal(tmp))
                        If Not Dic.ContainsKey(hash) Then
                            Dic.Add(hash, value)
                        End If
                    End If
                Next
                Dim xml As New clsXmlBuilder
                Dim fi As FileInfo = DirectCast(e.UserState, FileInfo)
                xml.SaveModifyFlagAfterReadSingleValue = False
                ' Opens a save session on the file; EndSaveSettings closes it after all matching
                ' items are written.
                xml.StartSaveSettings(fi.FullName, False)
                For i As Integer = 0 To Items.Count - 1
                    Dim cItem As SimpleDataViewModel = Items(i)
                    If Dic.ContainsKey(cItem.UniqueHash) Then
                        Dim tval As Integer = Dic(cItem.UniqueHash)
                        ' BeginInvoke queues the property update without waiting; without a
                        ' Dispatcher only the file is updated.
                        If Dispatcher IsNot Nothing Then Dispatcher.BeginInvoke(Sub() cItem.StatisticCountPublic = tval)
                        ' Sections are addressed by the section number the item was loaded from,
                        ' or by the current index i, which matches the numbering used by Save.
                        xml.Modify(fi.FullName, "SimpleDataViewModel" & SectionIndexOf(cItem, i).ToString, "Main", "StatisticCountPublic", tval.ToString("0"))
                    End If
                Next
                xml.EndSaveSettings(fi.FullName)
                ' Set only when the reply had no error and the writing completed.
                StatisticDownloadedFromWeb = DateTime.Now
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Full save: every item property is written.
    ''' </summary>
    Public Sub Save(fi As FileInfo, cXmlFactory As XmlFactory)
        Save(fi, False, cXmlFactory)
    End Sub
    Public Sub Save(fi As FileInfo, StatisticOnly As Boolean, cXmlFactory As XmlFactory)
        ' A factory created here is disposed here (that writes the file); one passed in stays the caller's.
        Dim OwnFactory As Boolean = cXmlFactory Is Nothing
        If OwnFactory Then cXmlFactory = New XmlFactory(fi, True)
        Dim LastProgressChanged As DateTime = DateTime.Now
        ' Setting SaveNeeded next resets this to 0 if the flag was True.
        Progress = 1

        Dim HS As String = ""

        ' Cleared before writing, so edits made during the DoEvents calls in the loop set it
        ' again.
        SaveNeeded = False

        For i = 0 To Items.Count - 1
            Dim currentItem = Items(i)

            If Not StatisticOnly Then
                For Each currentProp In currentItem.GetType.GetProperties

                    ' Each frequency set goes into group "FrequencyItems" plus its position.
                    ' Frequency-named properties are stored as Base64 of UTF-8, and "Frequency"
                    ' also gets a readable REM_ copy, or "PROTECTED" for protected items, which
                    ' the loader ignores.
                    If currentProp.Name = "FrequencyItems" Then
                        Dim count As Integer = 0
                        For Each LoopItem As FrequencySet In currentItem.FrequencyItems
                            For Each cProp In LoopItem.GetType.GetProperties
                                Dim TmpVal = cProp.GetValue(LoopItem, Nothing)

                                Dim value As String = TB_Language_Editor.TB.Controls.WPF.modControls.TypeToString(TmpVal)
                                If cProp.Name.Contains("Frequency") Then
                                    If cProp.Name = "Frequency" Then
                                        If Not currentItem.IsProtected Then
                                            cXmlFactory.Modify("SimpleDataViewModel" & i.ToString, currentProp.Name & count.ToString, "REM_" & cProp.Name, value)
                                        Else
                                            cXmlFactory.Modify("SimpleDataViewModel" & i.ToString, currentProp.Name & count.ToString, "REM_" & cProp.Name, "PROTECTED")
                                        End If
                                    End If
                                    value = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value))
                                End If
                                cXmlFactory.Modify("SimpleDataViewModel" & i.ToString, currentProp.Name & count.ToString, cProp.Name, value)
                            Next
                            count += 1
                        Next
                    Else
                        Dim rawValue As Object = currentProp.GetValue(currentItem, Nothing)
                        Dim value As String = TB_Language_Editor.TB.Controls.WPF.modControls.TypeToString(rawValue)
                        ' Frequency-named item properties in group "Main" use the same Base64
                        ' encoding.
                        If currentProp.Name.Contains("Frequency") Then value = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value))
                        cXmlFactory.Modify("SimpleDataViewModel" & i.ToString, "Main", currentProp.Name, value)
                    End If

                Next
            Else
                ' The flag is cleared as the value is written, so each change adds the hash to HS
                ' once.
                If currentItem.StatisticCountLocalChanged Then
                    currentItem.StatisticCountLocalChanged = False
                    HS &= currentItem.UniqueHash & ";"
                    cXmlFactory.Modify("SimpleDataViewModel" & SectionIndexOf(currentItem, i).ToString, "Main", "StatisticCountLocal", currentItem.StatisticCountLocal.ToString("0"))
                End If
            End If

            ' Share of items handled so far: with 4 items it takes 0, 25, 50 and 75 before the
            ' final 100.
            Progress = (i / (Items.Count + 0)) * 100
            If DateTime.Now.Subtract(LastProgressChanged).TotalMilliseconds > 100 Then
                LastProgressChanged = DateTime.Now
                System.Windows.Forms.Application.DoEvents()
            End If
        Next

        ' After a full save sections follow list indexes, so the loaded numbering is dropped and
        ' SectionIndexOf falls back to the index.
        If Not StatisticOnly Then _LoadedSections = New Dictionary(Of SimpleDataViewModel, Integer)
        cXmlFactory.Modify("MainInfo", "Database", "ItemCount", Items.Count.ToString)
        If OwnFactory Then cXmlFactory.Dispose()


        Try
            ' Hashes are appended, so the side file grows until SubmitStatisticToWeb renames it; a
            ' string of five characters or fewer is not written.
            If HS.Length > 5 Then My.Computer.FileSystem.WriteAllText(fi.FullName & ".hsh", HS, True, System.Text.Encoding.UTF8)
        Catch ex As Exception
        End Try
        fi.Refresh()
        Progress = 100
    End Sub

    ''' <summary>
    ''' New items get Id set to their current position, and any add or removal sets SaveNeeded.
    ''' Clear raises a reset without item lists, so it changes neither. Ids of items already in the
    ''' list are not renumbered.
    ''' </summary>
    Private Sub _Items_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        If e.NewItems IsNot Nothing Then
            SaveNeeded = True
            For Each it As SimpleDataViewModel In e.NewItems
                it.Id = Items.IndexOf(it)
            Next
        End If
        If e.OldItems IsNot Nothing Then
            SaveNeeded = True
        End If
    End Sub
End Class
