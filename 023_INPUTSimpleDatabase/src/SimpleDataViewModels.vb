' Holds a bindable list of items read from an XML settings file, together with a filtered view
' driven by keyword, frequency and tag criteria. LoadDelayed runs LoadThread on a background
' thread, and LoadNow runs it inline. LoadThread turns each "section;subsection;name;value" line
' into items and their frequency sets through reflection, then adds them to Items on the
' dispatcher and rebuilds the shared LTags list. Save writes the items back under sections
' numbered by list position, or, in statistics-only mode, writes just the changed local counts
' plus a ".hsh" hash list, which SubmitStatisticToWeb uploads. _LoadedSections and _LoadedFile
' remember each loaded item's original section number, so statistic writes reach the right section
' until a full save renumbers them.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Media

Public Class SimpleDataViewModels
    Implements INotifyPropertyChanged

    '''<summary>
    ''' Latest 'xml-tagtype' list (last used tag-items).
    ''' </summary>
    ''' <remarks>
    ''' Issue: LTags cant not be saved (Visualbasic hold empty)
    ''' - Workaround: Save LTags to file 
    ''' </remarks>
    Public Shared LTags As New ObservableCollection(Of TagInfoViewModel)
    ''' <summary>
    ''' When True, UpdateTagList persists LTags through TagInfoViewModel.SaveTagList after each
    ''' rebuild; with the default False, rebuilds stay in memory only.
    ''' </summary>
    Public AllowSaveTagList As Boolean = False

    ''' <summary>
    ''' FilteredItems is the default view of this same Items collection, so the predicate set in
    ''' Filter applies to the list bound elsewhere; the Items setter does not refresh FilteredItems,
    ''' so assigning a new collection later leaves the view on the old one.
    ''' </summary>
    Sub New()
        Items = New ObservableCollection(Of SimpleDataViewModel)
        FilteredItems = CollectionViewSource.GetDefaultView(Items)
    End Sub

    ' The file section number each item of the last load came from, and that file.
    Private _LoadedSections As New Dictionary(Of SimpleDataViewModel, Integer)
    Private _LoadedFile As String = ""

    ''' <summary>
    ''' Returns the section number the item had in the file last loaded, but only when fi is that
    ''' same file (compared by full path) and the item is a key in the map; otherwise it returns the
    ''' caller's fallback. For example, an item loaded from section 7 that now sits at list index 3
    ''' gives 7 for the loaded file and 3 for any other file.
    ''' </summary>
    Private Function SectionIndexOf(fi As IO.FileInfo, it As SimpleDataViewModel, defaultIndex As Integer) As Integer
        Dim Section As Integer
        If fi.FullName = _LoadedFile AndAlso _LoadedSections.TryGetValue(it, Section) Then Return Section
        Return defaultIndex
    End Function

    Public Property FilteredItems As ICollectionView
    Public Property IsDataLoaded As Boolean
    Private WithEvents _Nav As Windows.Navigation.NavigationService

    Event LoadFinished()

    ''' <summary>
    ''' Declared WithEvents so that _Items_CollectionChanged sees additions and removals, marks
    ''' SaveNeeded and stamps Id.
    ''' </summary>
    Private WithEvents _Items As ObservableCollection(Of SimpleDataViewModel)
    Public Property Items As ObservableCollection(Of SimpleDataViewModel)
        Set(ByVal value As ObservableCollection(Of SimpleDataViewModel))
            _Items = value
        End Set
        Get
            Return _Items
        End Get
    End Property

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _SaveNeeded As Boolean = False

    ''' <summary>Colour of the "save needed" mark: red while unsaved changes exist, else transparent.</summary>
    Public ReadOnly Property SaveNeededColor As System.Windows.Media.Brush
        Get
            Return If(_SaveNeeded, System.Windows.Media.Brushes.Red, System.Windows.Media.Brushes.Transparent)
        End Get
    End Property
    ''' <summary>
    ''' Acts only on a real change, resets Progress to 0, and raises SaveNeededColor as well,
    ''' because that colour is derived from this flag and has no setter of its own.
    ''' </summary>
    Public Property SaveNeeded As Boolean
        Set(ByVal value As Boolean)
            If _SaveNeeded <> value Then
                _SaveNeeded = value
                Progress = 0
                RaisePropertyChanged("SaveNeeded")
                RaisePropertyChanged("SaveNeededColor")
            End If
        End Set
        Get
            Return _SaveNeeded
        End Get
    End Property

    Private _Progress As Double = 0
    Public Property Progress As Double
        Set(ByVal value As Double)

            ' Notifies only when the value moves by more than 1 from the last accepted value, or
            ' changes to a value below 1 or above 98. Rejected values are not stored either, so
            ' small steps add up against the stored value: 40 -> 40.5 is dropped, then 41.2 passes
            ' (1.2 from 40), and 99.5 -> 100 passes because it is above 98.
            If Math.Abs(_Progress - value) > 1 Or (_Progress <> value And (value < 1 Or value > 98)) Then
                _Progress = value
                Try
                Catch ex As Exception

                End Try
                RaisePropertyChanged("Progress")
            End If

        End Set
        Get
            Return _Progress
        End Get
    End Property

    Private _Title As String = ""
    Public Property Title As String
        Set(ByVal value As String)
            If _Title <> value Then
                _Title = value
                RaisePropertyChanged("Title")
            End If
        End Set
        Get
            Return _Title
        End Get
    End Property

    ''' <summary>
    ''' Parses the frequency text once, then installs a predicate that calls the six-argument
    ''' FindMatches for each item; Refresh re-evaluates every item at once. Entries are separated by
    ''' ';', and each entry may carry a parenthesised number after the frequency, which goes to LMv
    ''' at the same index.
    ''' </summary>
    Public Sub Filter(ByVal Keyword As String, ByVal Frequency As String, ByVal Tags As String)
        Dim LFrequencies As New List(Of Double)
        Dim LMv As New List(Of Integer)
        ' Starts at 1 and becomes the largest converted frequency; Math.Max keeps it at least 1
        ' even when a conversion gives 0 or less. FindMatches uses it to scale the match colour.
        Dim UserMaxF As Double = 1

        If Not String.IsNullOrEmpty(Frequency) Then
            For Each t In Frequency.Split(";")
                Dim tt As String = ""
                ' The part in parentheses is cut off before conversion so that only the frequency
                ' text reaches kHzMhzToHz; tt keeps the inner text.
                If t.Contains("(") Then
                    tt = TB.String.modString.ExtractStringFromString(t, 0, "(", ")")
                    t = t.Substring(0, t.IndexOf("("))
                End If
                Dim fMhz As Double = TB.Math.modMath.kHzMhzToHz(t)
                ' Only positive results are kept, and both lists grow together, so index i in
                ' LFrequencies and in LMv always refers to the same entry.
                If fMhz > 0 Then
                    LFrequencies.Add(fMhz)
                    LMv.Add(CInt(TB.Math.modMath.myVal(tt, True)))
                End If

                UserMaxF = Math.Max(fMhz, UserMaxF)
            Next
        End If

        FilteredItems.Filter = Function(Item As SimpleDataViewModel) As Boolean
                                   Return FindMatches(Item, Keyword, LFrequencies, Tags, LMv, UserMaxF)
                               End Function
        FilteredItems.Refresh()

    End Sub

    ''' <summary>
    ''' Same parsing as Filter, for testing a single item without touching the view; it then defers
    ''' to the list-based overload.
    ''' </summary>
    Function FindMatches(ByVal Item As SimpleDataViewModel, ByVal Keyword As String, ByVal Frequency As String, ByVal Tags As String) As Boolean
        Dim LFrequencies As New List(Of Double)
        Dim LMv As New List(Of Integer)
        Dim UserMaxF As Double = 1

        If Not String.IsNullOrEmpty(Frequency) Then
            For Each t In Frequency.Split(";")
                Dim tt As String = ""
                If t.Contains("(") Then
                    tt = TB.String.modString.ExtractStringFromString(t, 0, "(", ")")
                    t = t.Substring(0, t.IndexOf("("))
                End If
                Dim fMhz As Double = TB.Math.modMath.kHzMhzToHz(t)
                If fMhz > 0 Then
                    LFrequencies.Add(fMhz)
                    LMv.Add(CInt(TB.Math.modMath.myVal(tt, True)))
                End If

                UserMaxF = Math.Max(fMhz, UserMaxF)
            Next
        End If

        Return FindMatches(Item, Keyword, LFrequencies, Tags, LMv, UserMaxF)
    End Function

    ''' <summary>
    ''' Besides the Boolean result, sets MatchBestFrequencyString, MeasureValuePercent, MatchDelta
    ''' and MatchColor on the item. When the tag test fails, only MatchBestFrequencyString is
    ''' touched, and it is left cleared.
    ''' </summary>
    Function FindMatches(ByVal Item As SimpleDataViewModel,
                         ByVal Keyword As String,
                         ByVal LFrequencies As List(Of Double),
                         ByVal Tags As String,
                         ByVal LMv As List(Of Integer),
                         ByVal UserMaxF As Double) As Boolean

        Dim FoundKeyword As Boolean = False
        Dim FoundTags As Boolean = False
        ' Cleared first so that the string holds only this call's matches.
        Item.MatchBestFrequencyString = ""

        ' With no criteria at all, every item matches, and its other match fields keep whatever an
        ' earlier call set.
        If String.IsNullOrEmpty(Keyword) And
            (LFrequencies Is Nothing OrElse LFrequencies.Count = 0) And
            String.IsNullOrEmpty(Tags) Then

            Return True
        End If

        If Not String.IsNullOrEmpty(Tags) Then
            ' Requested tags and item tags are both lowercased, with ';' read as ',', and passed
            ' through TrimToChars with the lowercase letters and comma. Wrapping both sides in
            ' commas makes the test whole-tag: ",abc," is found in ",abc,def," but not in
            ' ",abcd,". A single requested tag is enough (OR).
            Dim tTags As String = TB.String.modString.TrimToChars(Tags.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz,")
            Dim iTags As String = TB.String.modString.TrimToChars(Item.Tags.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz,")
            For Each t In tTags.Split(",")
                If Not String.IsNullOrEmpty(t) Then
                    t = TB.String.modString.TrimToChars(t.ToLower.Replace(";", ","), "abcdefghijklmnopqrstuvwxyz,")
                    If ("," & iTags & ",").Contains("," & t & ",") Then
                        FoundTags = True
                    End If
                End If
            Next
        Else
            ' Without a tag filter, every item goes on to the keyword and frequency stage.
            FoundTags = True
        End If

        If FoundTags Then
            '2nd select
            FoundKeyword = True
            ' A case-insensitive substring match in either Title or Description.
            If Not String.IsNullOrEmpty(Keyword) Then
                FoundKeyword = False
                If Item.Title.ToLower.Contains(Keyword.ToLower) Then FoundKeyword = True
                If Item.Description.ToLower.Contains(Keyword.ToLower) Then FoundKeyword = True
            End If

            ' bestF is shared across all requested frequencies, and bestF_Item is reset for each
            ' one, so a requested frequency adds text only if it beats the overall best so far.
            ' For example, with requests 100 and 300 and item frequencies 110 and 290: 100 gives
            ' bestF=10 at 110. For 300 the distances are 190 and 10, and neither is below 10, so
            ' only 110 is listed.
            If LFrequencies.Count > 0 Then
                Dim bestF As Double = -1
                Dim bestMv As Integer = 0
                For i As Integer = 0 To LFrequencies.Count - 1
                    Dim F As Double = LFrequencies(i)
                    Dim bestF_Item As Double = -1
                    For i2 As Integer = 0 To Item.FrequencyItems.Count - 1
                        Dim ItemF As Double = Math.Abs(F - Item.FrequencyItems(i2).Frequency)
                        If bestF < 0 Or bestF > ItemF Then
                            bestF_Item = Item.FrequencyItems(i2).Frequency
                            bestF = ItemF
                            ' bestMv takes the LMv value of the request that produced the current
                            ' best distance; when LMv is shorter than LFrequencies, the earlier
                            ' value stays.
                            If LMv IsNot Nothing AndAlso LMv.Count - 1 >= i Then bestMv = LMv(i)
                        End If
                    Next
                    If bestF_Item > -1 Then
                        ' Duplicate frequencies are skipped with Contains, and the trailing ", "
                        ' is trimmed after the loop.
                        Dim bestF_Text As String = TB.Math.modMath.HzToKhzMhz(bestF_Item, False) & ", "
                        If Not Item.MatchBestFrequencyString.Contains(bestF_Text) Then Item.MatchBestFrequencyString &= bestF_Text
                    End If
                Next
                Item.MatchBestFrequencyString = TB.String.modString.TrimEnd(Item.MatchBestFrequencyString, ", ", False)
                ' bestF below 0 means that no distance was ever computed, because the item has no
                ' frequency items.
                If bestF < 0 Then
                    Item.MeasureValuePercent = 0
                    Item.MatchDelta = Double.MaxValue
                    Item.MatchColor = Colors.Transparent
                Else
                    Item.MeasureValuePercent = bestMv
                    Item.MatchDelta = bestF
                    ' A distance below 1, in the unit of the parsed frequencies, counts as an
                    ' exact hit and gets pure green.
                    If bestF < 1 Then
                        Item.MatchColor = Color.FromArgb(255, 0, 255, 0)
                    Else
                        ' col = clamp(UserMaxF/2 / bestF, 0, 250). With UserMaxF=1000 and bestF=5,
                        ' col is 100 and the colour is (155,100,0). With bestF=20, col is 25,
                        ' which is below 50, so the item is rejected. An item therefore passes
                        ' only when bestF is at most about UserMaxF/100. The zero guard covers
                        ' callers of this overload that pass 0.
                        If UserMaxF = 0 Then UserMaxF = bestF
                        Dim LimitC As Double = UserMaxF / 2
                        Dim col As Byte = TB.Math.modMath.myTrim(LimitC / bestF, 0, 250)
                        If col < 50 Then FoundKeyword = False

                        Item.MatchColor = Color.FromArgb(255, 255 - col, col, 0)
                    End If
                End If

            Else
                ' Without frequency criteria the match fields are reset, so no colour from an
                ' earlier filter remains.
                Item.MeasureValuePercent = 0
                Item.MatchDelta = 0
                Item.MatchColor = Colors.Transparent
            End If

        End If

        Return FoundKeyword
    End Function

    ''' <summary>
    ''' Clears Items on the caller's thread. Clear raises a Reset event with no old or new items, so
    ''' SaveNeeded is not touched. LoadThread then runs on a below-normal background thread, and
    ''' fi.Refresh makes Exists reflect the disk. SaveNeeded=False is set while the load is still
    ''' running, and LoadThread sets it again once its additions are done.
    ''' </summary>
    Public Sub LoadDelayed(ByVal fi As IO.FileInfo)
        Me.IsDataLoaded = True
        Me.Progress = 5
        Me.Items.Clear()
        Dim lt As New Threading.ParameterizedThreadStart(AddressOf LoadThread)
        Dim lt2 As New Threading.Thread(lt)
        lt2.IsBackground = True
        lt2.Priority = Threading.ThreadPriority.BelowNormal
        fi.Refresh()
        lt2.Start(fi)

        Me.SaveNeeded = False
    End Sub

    ''' <summary>
    ''' Runs the whole load synchronously on the calling thread.
    ''' </summary>
    Public Sub LoadNow(ByVal fi As IO.FileInfo)
        LoadThread(fi)
    End Sub

    ''' <summary>
    ''' Set by the owner. When it is still Nothing, LoadThread takes the dispatcher of whichever
    ''' thread runs it, which for LoadDelayed is the worker thread.
    ''' </summary>
    Public Dispatcher As Windows.Threading.Dispatcher
    Private Sub LoadThread(ThObj As Object)
        If Dispatcher Is Nothing Then Dispatcher = Windows.Threading.Dispatcher.CurrentDispatcher
        Dim st As New Stopwatch
        st.Start()

        Try

            Dim fi = DirectCast(ThObj, IO.FileInfo)
            Dim tmr As DateTime = DateTime.Now
            Dim L As New List(Of SimpleDataViewModel)
            Dim LoadedSections As New Dictionary(Of SimpleDataViewModel, Integer)
#Disable Warning BC42016
            Dim cXml As New clsXmlBuilder
#Enable Warning BC42016

            If fi.Exists Then
                Dim iCountS As String = ""
                cXml.ReadSingleValue(fi.FullName, "MainInfo", "Database", "ItemCount", iCountS)

                Dim st2 As New Stopwatch
                st2.Start()
                ' The whole file comes back as lines; each is split on ';', and only the first
                ' four fields are used: section, subsection, property name and value.
                Dim L2 = cXml.GetFullFile(fi.FullName, True)
                st2.Stop()

                Dim iCount As Integer = CInt(TB.Math.modMath.myVal(iCountS, True))
                iCount = TB.Math.modMath.myTrim(iCount, 1, Integer.MaxValue)
                cXml.StartLoadSettings(fi.FullName)

                If Dispatcher IsNot Nothing Then Dispatcher.Invoke(Sub() Progress = 10)

                ' IT and fs are the item and frequency set being built. oldItemNum and
                ' oldItemNumL2 hold the current section and subsection numbers, and a change in
                ' either starts a new object.
                Dim IT As SimpleDataViewModel = Nothing
                Dim fs As FrequencyInterfaceLibrary.FrequencySet = Nothing
                Dim oldItemNum As Integer = -1
                Dim oldItemNumL2 As Integer = -1
                Dim i As Integer = 0

#Enable Warning BC42016
                For Each Line In L2
                    Dim LSp = Line.Split(";")
                    If LSp.Length >= 4 Then

                        Dim newItemNum As Integer
                        Dim newItemNum2 As Integer
                        Dim laIT = LSp(0)
                        Dim laIT2 = LSp(1)
                        Dim laVN = LSp(2)
                        Dim laVT = LSp(3)

                        ' Empty values and "REM_" names are skipped; Save writes "REM_Frequency"
                        ' plain-text copies that must not be read back as properties.
                        If Not String.IsNullOrEmpty(laVT) AndAlso Not laVN.StartsWith("REM_") Then
                            If laIT.StartsWith("SimpleDataViewModel") Then
                                newItemNum = TB.Math.modMath.myVal(laIT.Substring("SimpleDataViewModel".Length))
                                ' A new section number closes the previous item: AddItem attaches
                                ' its pending set and may add it to L. The map entry is recorded
                                ' only if L actually grew, because duplicates and items with
                                ' FrequencyMinimum of 0 or less are rejected. On the first section
                                ' IT is Nothing and AddItem does nothing.
                                If newItemNum <> oldItemNum Then
                                    AddItem(L, IT, fs)
                                    If LoadedSections.Count < L.Count Then LoadedSections(IT) = oldItemNum

                                    fs = Nothing
                                    IT = New SimpleDataViewModel
                                    IT.AddTag("FILE")
                                    IT.AddTag(fi.Name)

                                    oldItemNum = newItemNum
                                    oldItemNumL2 = -1
                                End If

                                ' In a "FrequencyItemsN" subsection, a change of N pushes the
                                ' finished set onto IT.FrequencyItems and starts a new one;
                                ' AddItem attaches the last set of each item.
                                If laIT2.StartsWith("FrequencyItems") Then
                                    newItemNum2 = TB.Math.modMath.myVal(laIT2.Substring("FrequencyItems".Length))
                                    If newItemNum2 <> oldItemNumL2 Then
                                        If fs IsNot Nothing Then IT.FrequencyItems.Add(fs)
                                        fs = New FrequencyInterfaceLibrary.FrequencySet
                                        oldItemNumL2 = newItemNum2
                                    End If
                                    Try
                                        ' The third field names the property; its current value is
                                        ' passed with the text to StringToType, and the result is
                                        ' written back. Values of properties whose name contains
                                        ' "Frequency" are Base64 of UTF-8, as Save writes them,
                                        ' and they keep the raw text if decoding fails. An unknown
                                        ' name leaves pi Nothing, and the exception is swallowed,
                                        ' so that line is ignored.
                                        Dim pi = fs.GetType().GetProperty(laVN)
                                        Dim t = pi.GetValue(fs)
                                        Try
                                            If pi.Name.Contains("Frequency") Then
                                                'Encoding
                                                laVT = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(laVT))
                                            End If
                                        Catch ex As Exception

                                        End Try
                                        t = TB.Controls.WPF.modControls.StringToType(laVT, t)
                                        pi.SetValue(fs, t, Nothing)
                                    Catch ex As Exception
                                        ex = ex
                                    End Try
                                Else
                                    Try
                                        Dim pi = IT.GetType().GetProperty(laVN)
                                        Dim t = pi.GetValue(IT)
                                        Try
                                            If pi.Name.Contains("Frequency") Then
                                                'Encoding
                                                laVT = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(laVT))
                                            End If
                                        Catch ex As Exception

                                        End Try
                                        t = TB.Controls.WPF.modControls.StringToType(laVT, t)
                                        pi.SetValue(IT, t, Nothing)
                                    Catch ex As Exception
                                        ex = ex
                                    End Try

                                End If
                            End If

                        End If
                        newItemNum += 1

                        Dim dP As Double = (CDbl(i) / CDbl(L2.Count - 1)) * 90
                        dP += 10

                        If ((1 = 1) And (DateTime.Now.Subtract(tmr).TotalMilliseconds > 250)) Then
                            tmr = DateTime.Now
                            System.Windows.Forms.Application.DoEvents()
                            If Dispatcher IsNot Nothing Then
                                Dispatcher.Invoke(Sub()
                                                      Progress = dP
                                                  End Sub)
                            End If
                        End If

                    End If
                    i += 1
                Next

                ' The last item has no following section to trigger it, so it is closed here.
                AddItem(L, IT, fs)
                If LoadedSections.Count < L.Count Then LoadedSections(IT) = oldItemNum

                cXml.EndLoadSettings(fi.FullName)
                _LoadedSections = LoadedSections : _LoadedFile = fi.FullName

                ' Items are bound, so they are added on the dispatcher thread. Each Add marks
                ' SaveNeeded and stamps Id; then the tag list is rebuilt and LoadFinished is
                ' raised.
                If Dispatcher IsNot Nothing Then
                    Dispatcher.Invoke(Sub()
                                          For Each item In L
                                              Items.Add(item)
                                          Next

                                          UpdateTagList()
                                          RaiseEvent LoadFinished()
                                      End Sub)
                Else
                    For Each item In L
                        Items.Add(item)
                    Next

                    UpdateTagList()
                    RaiseEvent LoadFinished()
                End If
            End If

            st.Stop()
            Debug.WriteLine("SimpleDataViewModels:LoadThread Time: " & st.ElapsedMilliseconds.ToString & " ms")
        Catch ex As Exception
            System.Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(Sub()
                                                                             Progress = 0
                                                                         End Sub)

            Windows.MessageBox.Show("#Error [80083] in LoadThread: " & ex.Message)
        End Try

        If Dispatcher IsNot Nothing Then
            Dispatcher.Invoke(Sub()
                                  Progress = 100
                              End Sub)
        End If

        ' Clears the SaveNeeded flag that the Items.Add calls above set.
        Me.SaveNeeded = False
    End Sub


    ''' <summary>
    ''' Collects the distinct trimmed tags of all items (comma-separated), removes LTags entries
    ''' whose Caption is no longer among them, and appends new ones. LTags is Shared, so every
    ''' instance edits the same list.
    ''' </summary>
    Public Sub UpdateTagList()
        Dim TagListChanged As Boolean = False

        If Me.Items Is Nothing Then Exit Sub
        Dim LC As New List(Of String)

        For Each itm In Me.Items
            If Not String.IsNullOrEmpty(itm.Tags) Then
                For Each t In itm.Tags.Split(",")
                    t = t.Trim
                    If Not String.IsNullOrEmpty(t) Then
                        If Not LC.Contains(t) Then LC.Add(t)
                    End If
                Next
            End If
        Next

        Dim i As Integer = 0
        Do
            If i > LTags.Count - 1 Then Exit Do
            If LC.Contains(LTags(i).Caption) = False Then
                LTags.RemoveAt(i)
                TagListChanged = True
                ' Steps back after RemoveAt so that the element shifted into position i is checked
                ' too.
                i -= 1
            End If
            i += 1
        Loop
        For Each t In LC
            Dim FoundTag As Boolean = False
            For Each ti In LTags
                If ti.Caption.Trim = t.Trim Then
                    FoundTag = True
                    Exit For
                End If
            Next
            If FoundTag = False Then
                TagListChanged = True
                LTags.Add(New TagInfoViewModel With {
                          .Caption = t.Trim
                          })
            End If
        Next
        If AllowSaveTagList Then TagInfoViewModel.SaveTagList(LTags)
    End Sub

    ''' <summary>
    ''' Attaches the pending frequency set unless the item already holds it, then computes the hash
    ''' and range. The item is added only when no item in L has the same UniqueHash, Title and
    ''' DateCreated, and only when FrequencyMinimum is above 0.
    ''' </summary>
    Private Sub AddItem(ByVal L As List(Of SimpleDataViewModel), ByVal it As SimpleDataViewModel, ByVal Item As FrequencyInterfaceLibrary.FrequencySet)
        If it Is Nothing = False Then
            If it.FrequencyItems IsNot Nothing AndAlso it.FrequencyItems.Contains(Item) = False Then
                If Item IsNot Nothing Then it.FrequencyItems.Add(Item)
            End If

            it.CalcHashId()
            it.CalcRange()

            Dim EL = From TryIT In L
                     Where TryIT.UniqueHash = it.UniqueHash _
                        And TryIT.Title = it.Title _
                        And TryIT.DateCreated = it.DateCreated

            Dim AlreadyAdded = EL.FirstOrDefault
            If AlreadyAdded Is Nothing Then
                If it.FrequencyMinimum > 0 Then
                    it.Loaded = True
                    L.Add(it)
                End If
            End If
        End If
    End Sub

    ''' <summary>Address of the statistics service: the stored setting "StatisticServerUrl", else this machine.</summary>
    Public Shared ReadOnly Property StatisticServerUrl As String
        Get
            Dim Url As String = ""
            If AppSettings.TryToRestoreSetting("StatisticServerUrl", Url) AndAlso Not String.IsNullOrEmpty(Url) Then Return Url
            Return "http://localhost/lorsatro/Statistic.ashx"
        End Get
    End Property

    Public Sub SubmitStatisticToWeb(ByVal fi As IO.FileInfo)
        Dim fiH As New IO.FileInfo(fi.FullName & ".hsh")
        If Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable Then
            If fiH.Exists Then
                Dim FileContent = My.Computer.FileSystem.ReadAllText(fiH.FullName, System.Text.Encoding.UTF8)
                Dim CountFiles As Integer = fi.Directory.GetFiles.Count + 1

                Try
                    IO.File.Move(fiH.FullName, fiH.FullName & " - " & CountFiles.ToString & ".bak")
                Catch ex As Exception

                End Try

                ' The user id is the stored e-mail setting, or "anonymous-" plus the machine name,
                ' and it is escaped into the query.
                Dim Email As String = "anonymous-" & My.Computer.Name
                Dim EmailT As String = ""
                AppSettings.TryToRestoreSetting("txtEmailAddress", EmailT, True)
                If Not String.IsNullOrEmpty(EmailT) Then Email = EmailT

                Dim url As String = StatisticServerUrl & "?ver=1&userid=" & Uri.EscapeDataString(Email) & "&mode=putlist&datetime=" & DateTime.Now.Ticks.ToString
                Dim uriAddress As Uri = New Uri(url, UriKind.Absolute)
                Dim wc As New Net.WebClient
                wc.Encoding = System.Text.Encoding.UTF8
                ' Fire-and-forget: no completion handler is attached, so upload errors go unseen
                ' here.
                wc.UploadStringAsync(uriAddress, FileContent)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same user id as the upload; fi travels as user state so that the completion handler knows
    ''' which file to update.
    ''' </summary>
    Sub DownloadStatisticFromWeb(ByVal fi As IO.FileInfo)
        If Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable Then
            Dim Email As String = "anonymous-" & My.Computer.Name
            Dim EmailT As String = ""
            AppSettings.TryToRestoreSetting("txtEmailAddress", EmailT, True)
            If Not String.IsNullOrEmpty(EmailT) Then Email = EmailT

            Dim url As String = StatisticServerUrl & "?ver=1&userid=" & Uri.EscapeDataString(Email) & "&mode=getlist&datetime=" & DateTime.Now.Ticks.ToString
            Dim uriAddress As Uri = New Uri(url, UriKind.Absolute)

            Dim wc As New Net.WebClient
            AddHandler wc.DownloadStringCompleted, AddressOf wcStatisticDownloaded_DownloadStringCompleted
            wc.Encoding = System.Text.Encoding.UTF8
            wc.DownloadStringAsync(uriAddress, fi)
        End If
    End Sub

    Public StatisticDownloadedFromWeb As DateTime = DateTime.MinValue
    Private Sub wcStatisticDownloaded_DownloadStringCompleted(sender As Object, e As Net.DownloadStringCompletedEventArgs)
        Try
            If e.Error Is Nothing Then
                Dim D As New Dictionary(Of String, Integer)
                ' The reply is parsed as "hash=count;..." entries. Entries without '=' are
                ' skipped, and the first occurrence of a hash wins: "a1=3;b2=7;a1=9" gives a1=3
                ' and b2=7.
                Dim LE = e.Result.Split(";")
                For Each t In LE
                    If t.Contains("=") Then
                        Dim v = t.Split("=")(0)
                        Dim c = t.Split("=")(1)
                        Dim ci As Integer = TB.Math.modMath.myVal(c)
                        If D.ContainsKey(v) = False Then D.Add(v, ci)
                    End If
                Next

                Dim cXmlF As New clsXmlBuilder
                Dim fi As IO.FileInfo = e.UserState
                cXmlF.SaveModifyFlagAfterReadSingleValue = False
                cXmlF.StartSaveSettings(fi.FullName, False)

                For i1 As Integer = 0 To Items.Count - 1
                    Dim l = Items(i1)
                    ' The XML key is the section number the item was loaded from, or the list
                    ' index i1, as Save does.
                    If D.ContainsKey(l.UniqueHash) Then
                        Dim c As Integer = D.Item(l.UniqueHash)
                        ' The property is set through BeginInvoke on the dispatcher, while the
                        ' file write happens right away at the section number from SectionIndexOf.
                        If Dispatcher IsNot Nothing Then Dispatcher.BeginInvoke(Sub() l.StatisticCountPublic = c)
                        cXmlF.Modify(fi.FullName, "SimpleDataViewModel" & SectionIndexOf(fi, l, i1).ToString, "Main", "StatisticCountPublic", c.ToString("0"))
                    End If
                Next
                cXmlF.EndSaveSettings(fi.FullName)

                ' Updated only on success; errors, including e.Error, leave it unchanged.
                StatisticDownloadedFromWeb = DateTime.Now

            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub Save(ByVal fi As IO.FileInfo, Optional ByVal cXmlFactory As XmlFactory = Nothing)
        Save(fi, False, cXmlFactory)
    End Sub
    ''' <summary>
    ''' A factory is created and disposed here only when none is passed, so a caller's factory stays
    ''' open for further writes. Full mode writes each property of each item under
    ''' "SimpleDataViewModel" plus the list index, in subsection "Main", and expands FrequencyItems
    ''' into "FrequencyItemsN" subsections.
    ''' </summary>
    Sub Save(ByVal fi As IO.FileInfo, ByVal StatisticOnly As Boolean, ByVal cXmlFactory As XmlFactory)
        Dim newCXmlFactory As Boolean = False
        If cXmlFactory Is Nothing Then
            newCXmlFactory = True
            cXmlFactory = New XmlFactory(fi, True)
        End If

        Dim tmr As DateTime = DateTime.Now

        Progress = 1
        Dim newSt As String = ""
        ' Clearing SaveNeeded first also sets Progress to 0 when the flag changes; Progress is
        ' then set to 1 and climbs.
        Me.SaveNeeded = False

        For i1 As Integer = 0 To Items.Count - 1
            Dim l = Items(i1)
            If StatisticOnly = False Then
                For Each pi In l.GetType().GetProperties
                    If pi.Name = "FrequencyItems" Then
                        Dim fsi As Integer = 0
                        For Each fs In l.FrequencyItems
                            For Each pis In fs.GetType().GetProperties
                                Dim t As Object = pis.GetValue(fs)
                                Dim tS = TB.Controls.WPF.modControls.TypeToString(t)
                                ' Properties with "Frequency" in their name are stored as Base64
                                ' of UTF-8, which LoadThread decodes. "Frequency" also gets a
                                ' "REM_" plain copy, or "PROTECTED" for protected items, which
                                ' loading skips.
                                If pis.Name.Contains("Frequency") Then
                                    If pis.Name = "Frequency" Then
                                        If l.IsProtected = False Then
                                            cXmlFactory.Modify("SimpleDataViewModel" & i1.ToString, pi.Name & fsi.ToString, "REM_" & pis.Name, tS)
                                        Else
                                            cXmlFactory.Modify("SimpleDataViewModel" & i1.ToString, pi.Name & fsi.ToString, "REM_" & pis.Name, "PROTECTED")
                                        End If
                                    End If
                                    tS = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(tS))
                                End If
                                Dim b1 As Boolean = cXmlFactory.Modify("SimpleDataViewModel" & i1.ToString, pi.Name & fsi.ToString, pis.Name, tS)
                            Next
                            fsi += 1
                        Next
                    Else
                        Dim t As Object = pi.GetValue(l)
                        Dim tS = TB.Controls.WPF.modControls.TypeToString(t)
                        If pi.Name.Contains("Frequency") Then
                            tS = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(tS))
                        End If

                        Dim b1 As Boolean = cXmlFactory.Modify("SimpleDataViewModel" & i1.ToString, "Main", pi.Name, tS)
                    End If
                Next
            Else
                ' Statistics mode writes only items whose local count changed: the flag is
                ' cleared, the hash is queued for the .hsh file, and the count goes to the item's
                ' loaded section.
                If l.StatisticCountLocalChanged Then
                    l.StatisticCountLocalChanged = False
                    newSt &= l.UniqueHash & ";"
                    cXmlFactory.Modify("SimpleDataViewModel" & SectionIndexOf(fi, l, i1).ToString, "Main", "StatisticCountLocal", l.StatisticCountLocal.ToString("0"))
                End If
            End If
            ' With 200 items, item 50 reports 25. Steps under 1 are absorbed by the Progress
            ' setter, and 100 is set after the loop.
            Progress = CDbl(i1) / CDbl(Items.Count + 0) * 100

            If DateTime.Now.Subtract(tmr).TotalMilliseconds > 100 Then
                tmr = DateTime.Now
                System.Windows.Forms.Application.DoEvents()
            End If


        Next
        ' A full save renumbers sections by list position, so the section map for this file is
        ' dropped, and later statistic writes then fall back to the list index.
        If Not StatisticOnly AndAlso fi.FullName = _LoadedFile Then _LoadedSections = New Dictionary(Of SimpleDataViewModel, Integer)
        cXmlFactory.Modify("MainInfo", "Database", "ItemCount", Items.Count.ToString)

        If newCXmlFactory Then cXmlFactory.Dispose()
        Try
            ' Appends the queued hashes only when newSt is longer than 5 characters; write errors
            ' are ignored.
            If newSt.Length > 5 Then My.Computer.FileSystem.WriteAllText(fi.FullName & ".hsh", newSt, True, System.Text.Encoding.UTF8)
        Catch ex As Exception

        End Try
        fi.Refresh()

        Progress = 100

    End Sub


    ''' <summary>
    ''' Any addition or removal marks unsaved changes. Added items get Id set to their index at
    ''' insertion; later removals do not renumber existing Ids.
    ''' </summary>
    Private Sub _Items_CollectionChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        If e.NewItems IsNot Nothing Then
            Me.SaveNeeded = True
            For Each i As SimpleDataViewModel In e.NewItems
                i.Id = Me.Items.IndexOf(i)
            Next
        End If
        If e.OldItems IsNot Nothing Then
            Me.SaveNeeded = True
        End If
    End Sub


End Class
