' Keeps track of the language files (.lan and .resx) in a database folder, which one is selected,
' and a language.ini that remembers the last one used. Changing the selection drives most side
' effects: unsaved edits of the outgoing list are first auto-saved to its file and to the ini,
' then a BackgroundWorker waits about 2.8 s and raises LanguageChanged. Auto-load goes through a
' second worker whose completion reads the ini and loads the LAST USED file. When nothing matches,
' a 15 s timer later selects an English or first file, unless a choice was made meanwhile. Word
' lookups, edits and keys gathered through the ReadKeys event all act on the selected list and set
' a changed flag that the saves clear.
Imports System.IO
Imports System.ComponentModel
Imports TB_Language_Editor.TB.[String]
Imports TB_Language_Editor.TB.FileSystem

Namespace TB.SystemMain.Language

    <Serializable()> _
    Public Class clsLanguage2011
        Implements IDisposable
        Implements ILanguage

        ''' <summary>
        ''' Stops itself in its Elapsed handler, so it fires once per start. It is declared
        ''' WithEvents, so each new instance that Initialize creates is wired to
        ''' TmrLoadDefaultEnglish_Tick automatically.
        ''' </summary>
        Dim WithEvents TmrLoadDefaultEnglish As Timers.Timer
        ''' <summary>
        ''' Captured on the thread that constructs the object, so the timer's fallback selection can
        ''' be posted back to it. It is Nothing when constructed on a thread without a context, and
        ''' it is excluded from serialization.
        ''' </summary>
        <NonSerialized()> Dim _SyncContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        ''' <summary>
        ''' Candidate picked by the auto-load when the ini names no usable file.
        ''' ApplyDefaultLanguage applies it only while the selection is still empty.
        ''' </summary>
        Dim DefaultEnglishItem As clsWordItems
        ''' <summary>
        ''' Set by word edits and created keys. Cleared only by DoAutoSaveLanguageItems after both
        ''' saves have run.
        ''' </summary>
        Dim _DataChanged As Boolean


        ''' <summary>
        ''' Two instances differ when exactly one is Nothing, or when the selected list (by
        ''' clsWordItems' own &lt;&gt; operator), the changed flag or the folder differ. Two Nothing
        ''' values compare equal because value starts False.
        ''' </summary>
        Public Shared Operator <>(ByVal obj1 As clsLanguage2011, ByVal obj2 As clsLanguage2011) As Boolean
            Dim value As New Boolean
            If obj1 Is Nothing And Not obj2 Is Nothing Then value = True
            If Not obj1 Is Nothing And obj2 Is Nothing Then value = True
            If Not obj1 Is Nothing And Not obj2 Is Nothing Then
                If obj1._SelectedLanguageItem <> obj2._SelectedLanguageItem Then value = True
                If obj1._DataChanged <> obj2._DataChanged Then value = True
                If obj1._DataBaseFolder <> obj2._DataBaseFolder Then value = True
            End If
            Return value
        End Operator
        ''' <summary>
        ''' Defined as the negation of &lt;&gt;, so the two operators always agree.
        ''' </summary>
        Public Shared Operator =(ByVal obj1 As clsLanguage2011, ByVal obj2 As clsLanguage2011) As Boolean
            Return Not obj1 <> obj2
        End Operator



        ''' <summary>
        ''' Created lazily. Its DoWork only sleeps; the ini is read in RunWorkerCompleted, which
        ''' runs on the context of the thread that started the worker.
        ''' </summary>
        Private WithEvents BW_Load As BackgroundWorker
        Private WithEvents BW_SelectedLanguageEvent As New BackgroundWorker
        ''' <summary>
        ''' Set when an auto-load is requested while BW_Load is busy. Any number of such requests
        ''' during one run collapse into a single extra run of the worker.
        ''' </summary>
        Private _WaitWithAutoLoad As Boolean
        Public Event LanguageChanged As ILanguage.LangageChangedEventHandler Implements ILanguage.LangageChanged
        Public Event ReadKeys As ILanguage.ReadKeysEventHandler Implements ILanguage.ReadKeys
        Public WordItems As clsWordItems


        ''' <summary>
        ''' Defaults are no auto-load and auto-save on, with no folder or ini set yet.
        ''' </summary>
        Public Sub New()
            AutoLoad = False
            AutoSave = True
            Initialize()
        End Sub
        ''' <summary>
        ''' The load starts at once but reads the ini only if IniFileName is non-empty when BW_Load
        ''' completes; otherwise setting IniFileName later triggers it.
        ''' </summary>
        Public Sub New(ByVal AutoLoad As Boolean)
            Me.New()
            Me.AutoLoad = AutoLoad
            If Me.AutoLoad Then DoAutoLoadLanguage()
        End Sub
        Public Sub New(ByVal FileName As String)
            Me.New()
            AutoLoad = False
            LoadFromFile(FileName)
        End Sub
        ''' <summary>
        ''' Accepts a plain name or path, or a toString result, in which case the bracketed part is
        ''' used. Files are compared by full path and by file name, and the first match is selected
        ''' (auto-saving the previous list) and loaded. Example: "x [C:\app\language\de -
        ''' Deutsch.lan]" matches by FullName, while "de - Deutsch.lan" matches by Name.
        ''' </summary>
        Public Sub LoadFromFile(ByVal FileName As String)
            Dim LangItem As clsWordItems
            Dim SearchName As String
            SearchName = modString.ExtractStringFromString(FileName, 0, "[", "]")
            If String.IsNullOrEmpty(SearchName) Then SearchName = FileName
            If Not String.IsNullOrEmpty(SearchName) Then
                ' When DataBaseFolder is empty, GetAvailableLanguages resets it, and the setter
                ' clears the current selection first.
                For Each LangItem In GetAvailableLanguages()
                    If Not LangItem Is Nothing Then
                        If Not LangItem.File Is Nothing Then
                            If LangItem.File.FullName = SearchName Or LangItem.File.Name = SearchName Then
                                SelectedLanguageItem = LangItem
                                LangItem.Load()
                                Exit For
                            End If
                        End If
                    End If
                Next LangItem
            End If
        End Sub


        ''' <summary>
        ''' Runs at construction and after each folder change. The old timer is stopped and disposed
        ''' so a pending fallback from the previous folder cannot fire.
        ''' </summary>
        Private Sub Initialize()
            If Not TmrLoadDefaultEnglish Is Nothing Then
                TmrLoadDefaultEnglish.Stop()
                TmrLoadDefaultEnglish.Dispose()
            End If
            TmrLoadDefaultEnglish = New Timers.Timer
            TmrLoadDefaultEnglish.Interval = 15000
            WordItems = New clsWordItems
            ' Goes through the property setter, so pending edits are saved, and LanguageChanged
            ' reports Nothing when a list was selected.
            SelectedLanguageItem = Nothing
        End Sub


        Public Property AutoLoad As Boolean Implements ILanguage.AutoLoad
        ''' <summary>
        ''' Also called by the IniFileName setter whenever the resolved ini path changes.
        ''' </summary>
        Public Sub LoadLanguageFromIni()
            If Not AutoLoad Then Exit Sub
            DoAutoLoadLanguage()
        End Sub
        Private Sub DoAutoLoadLanguage()

            If Not AutoLoad Then Exit Sub
            If BW_Load Is Nothing Then BW_Load = New BackgroundWorker
            ' Example: three requests while the worker runs set the flag three times but cause
            ' only one extra run.
            If BW_Load.IsBusy Then _WaitWithAutoLoad = True
            If Not BW_Load.IsBusy Then BW_Load.RunWorkerAsync()

        End Sub


        ''' <summary>
        ''' _OldIniFileName holds the last resolved full ini path, so names that resolve to the same
        ''' file do not trigger another load.
        ''' </summary>
        Private _IniFileName, _OldIniFileName, _DataBaseFolder As String

        ''' <summary>
        ''' Empty name: DataBaseFolder and its subfolders are searched for language.ini, and the
        ''' last hit is stored through IniFileName. On that re-entry the name is already set, so no
        ''' search repeats. A value whose last four characters hold no dot counts as a folder and
        ''' gets language.ini. A directory without "lang" in any case gets language\ inserted.
        ''' Example: "C:\data" becomes "C:\data\language.ini", then "C:\data\language\language.ini".
        ''' </summary>
        Private Function GetIniFileNameFull() As String
            Dim fi As FileInfo
            Dim value As String = _IniFileName

            Dim di As DirectoryInfo
            If value Is Nothing Then value = ""
            If String.IsNullOrEmpty(value) Then
                If Not String.IsNullOrEmpty(DataBaseFolder) Then
                    di = New DirectoryInfo(DataBaseFolder)
                    If di.Exists Then
                        For Each fs As String In My.Computer.FileSystem.GetFiles(di.FullName, FileIO.SearchOption.SearchAllSubDirectories, "language.ini")
                            value = fs
                            IniFileName = fs
                        Next fs
                    End If
                End If
            End If
            If value.Length < 4 OrElse Not value.Substring(value.Length - 4).Contains(".") Then value = Path.Combine(value, "language.ini")

            fi = New FileInfo(value)
            If Not fi.DirectoryName.ToLower.Contains("lang") Then
                value = Path.Combine(Path.Combine(fi.Directory.FullName, "language\"), fi.Name)
            End If

            Return value
        End Function
        ''' <summary>
        ''' Reads the ini as UTF-16, matching SaveLanguageIni. Each line is split at "=": the key is
        ''' the text before the first "=", the value the text up to the second. For LAST USED, a
        ''' matching file is selected and loaded, and any pending fallback timer is stopped.
        ''' </summary>
        Private Sub DoAutoLoadLanguageAsync()
            Dim LangFileItem As clsWordItems
            Dim ComputerCode, str As String
            Dim SR As StreamReader
            Dim fi As FileInfo
            Dim LangItems As List(Of clsWordItems)

            ' Without an ini name nothing is loaded and no fallback timer starts.
            If String.IsNullOrEmpty(_IniFileName) Then Exit Sub
            LangItems = GetAvailableLanguages()
            fi = New FileInfo(GetIniFileNameFull)
            If fi.Exists Then
                SR = New StreamReader(fi.FullName, System.Text.Encoding.Unicode)
                While Not SR.EndOfStream
                    str = SR.ReadLine
                    If Not String.IsNullOrEmpty(str) AndAlso str.Contains("=") Then
                        ComputerCode = str.Split("="c)(0)
                        str = str.Split("="c)(1)
                        If ComputerCode = "LAST USED" Then
                            For Each LangFileItem In LangItems
                                ' SaveLanguageIni stores only the file name up to its first space,
                                ' so "en - English.lan" is found again by the prefix "en". The
                                ' first file in folder order with that prefix wins.
                                If LangFileItem.File.Name.StartsWith(str) Then
                                    ' Skipped only when this list is already selected and loaded.
                                    If SelectedLanguageItem <> LangFileItem OrElse Not SelectedLanguageItem.IsLoaded Then
                                        With TmrLoadDefaultEnglish
                                            .Stop()
                                        End With


                                        SelectedLanguageItem = LangFileItem
                                        LangFileItem.Load()
                                    End If
                                    Exit For
                                End If
                            Next LangFileItem
                        End If
                    End If
                End While
                SR.Close()

            End If
            ' The first file whose name starts with "en" (case-sensitive) becomes the default. The
            ' timer applies it after 15 s if nothing has been selected by then.
            If SelectedLanguageItem Is Nothing Then
                For Each LangFileItem In LangItems
                    If LangFileItem.Title.StartsWith("en") Then
                        DefaultEnglishItem = LangFileItem
                        With TmrLoadDefaultEnglish
                            .Stop()
                            .Start()
                        End With
                        Exit For
                    End If
                Next LangFileItem
            End If
            ' With no English file, the first file found is used; an empty folder leaves nothing
            ' to apply.
            If SelectedLanguageItem Is Nothing AndAlso DefaultEnglishItem Is Nothing Then
                If LangItems.Count > 0 Then
                    DefaultEnglishItem = LangItems(0)
                    With TmrLoadDefaultEnglish
                        .Stop()
                        .Start()
                    End With
                End If
            End If
        End Sub

        Public Property IniFileName As String Implements ILanguage.IniFileName
            Set(ByVal value As String)
                ' A reload happens only when the resolved path changes. Example: going from
                ' "C:\data" to "C:\data\language\language.ini" resolves to the same file, so
                ' nothing reloads.
                If _IniFileName <> value Then
                    _IniFileName = value
                    If GetIniFileNameFull() <> _OldIniFileName Then
                        _OldIniFileName = GetIniFileNameFull()
                        LoadLanguageFromIni()
                    End If
                End If
            End Set
            Get
                Return _IniFileName
            End Get
        End Property
        ''' <summary>
        ''' Saves only when AutoSave, unsaved changes, a selection and an ini name all exist. It
        ''' writes the list, then the ini, and then clears the flag, so the flag stays set if either
        ''' save throws.
        ''' </summary>
        Private Sub DoAutoSaveLanguageItems()
            If Not AutoSave Then Exit Sub
            If Not _DataChanged Then Exit Sub
            If SelectedLanguageItem Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(_IniFileName) Then Exit Sub
            SelectedLanguageItem.Save()
            SaveLanguageIni()
            _DataChanged = False
        End Sub
        Public Property DataBaseFolder As String Implements ILanguage.DataBaseFolder
            Set(value As String)
                ' Order matters: the ini path is resolved and pending edits are saved while the
                ' old folder is still set. Only then is the folder switched, and Initialize clears
                ' the selection and the timer.
                If _DataBaseFolder <> value Then
                    IniFileName = GetIniFileNameFull()
                    DoAutoSaveLanguageItems()
                    _DataBaseFolder = value
                    Initialize()
                End If

            End Set
            Get
                Return _DataBaseFolder
            End Get
        End Property
        Public Property AutoSave As Boolean Implements ILanguage.AutoSave
        Private _SelectedLanguageItem As clsWordItems
        Public Property SelectedLanguageItem As clsWordItems Implements ILanguage.SelectedLanguageItem
            Get
                Return _SelectedLanguageItem
            End Get
            Set(value As clsWordItems)
                ' The outgoing list is saved before the field is replaced, so edits land in the
                ' file they belong to. If the event worker is already waiting, no second run
                ' starts, but its completion reads the field at that moment and reports the latest
                ' selection.
                If _SelectedLanguageItem <> value Then
                    DoAutoSaveLanguageItems()
                    _SelectedLanguageItem = value
                    If Not BW_SelectedLanguageEvent.IsBusy Then BW_SelectedLanguageEvent.RunWorkerAsync(_SelectedLanguageItem)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Writes four lines as UTF-16, overwriting the file; only LAST USED is read back. Example:
        ''' "de - Deutsch.lan" gives "LAST USED=de". It returns the written path, or "" when there
        ''' is no selection, file or ini name.
        ''' </summary>
        Public Function SaveLanguageIni() As String
            Dim str As New Text.StringBuilder, Version As String, file As FileInfo
            Dim value As String
            value = ""
            If Not SelectedLanguageItem Is Nothing AndAlso Not SelectedLanguageItem.File Is Nothing Then
                Version = SelectedLanguageItem.File.Name
                If Version.Contains(" ") Then Version = Version.Substring(0, Version.IndexOf(" "))
                str.AppendLine("LAST USED=" & Version)
                str.AppendLine("FILE=" & SelectedLanguageItem.File.FullName)
                str.AppendLine("COMPUTER=" & My.Computer.Name)
                str.AppendLine("DATE=" & Now.Ticks.ToString & " ; " & Now.ToString)
                If Not String.IsNullOrEmpty(_IniFileName) Then
                    file = New FileInfo(GetIniFileNameFull)
                    modFileSystem.CreateDirectories(file.Directory)
                    My.Computer.FileSystem.WriteAllText(file.FullName, str.ToString, False, System.Text.Encoding.Unicode)
                    value = file.FullName
                End If
            End If

            Return value
        End Function

        ''' <summary>
        ''' Scans only the top level of the folder for .lan (any case) and .resx (lowercase only)
        ''' files. Each call returns new, unloaded lists that carry the file, its times and the file
        ''' name as Title.
        ''' </summary>
        Public Function GetAvailableLanguages() As List(Of clsWordItems) Implements ILanguage.GetAvailableLanguages
            Dim dir As DirectoryInfo, List As New List(Of clsWordItems)
            Dim fi As FileInfo

            ' The reset goes through the DataBaseFolder setter, so pending edits are saved and the
            ' selection is cleared.
            If String.IsNullOrEmpty(DataBaseFolder) OrElse Not Directory.Exists(DataBaseFolder) Then DataBaseFolder = AppPath(Nothing) & "language\"
            dir = New DirectoryInfo(DataBaseFolder)
            If dir.Exists Then
                For Each fi In dir.GetFiles
                    If fi.Extension.ToLower = ".lan" Or fi.Extension = ".resx" Then
                        List.Add(LoadFile(fi))
                    End If
                Next fi
            End If
            Return List
        End Function
        Private Function LoadFile(ByVal fi As FileInfo) As clsWordItems
            Dim value As New clsWordItems

            value.CreateTime = fi.CreationTime
            value.File = fi
            value.LastWriteTime = fi.LastWriteTime
            value.Title = fi.Name

            Return value
        End Function
        Public Function CreateNewLanguage(ByVal LanguageShortIndicator As String, ByVal LanguageName As String) As FileInfo Implements ILanguage.CreateNewLanguage
            Dim FileName As String
            Dim Langitem As clsWordItems


            ' Example: ("EN", "English") gives "en - English.lan", placed in DataBaseFolder or the
            ' default language folder without changing DataBaseFolder.
            FileName = LanguageShortIndicator.ToLower & " - " & LanguageName

            FileName &= ".lan"
            Langitem = New clsWordItems
            Langitem.File = New FileInfo(Path.Combine(If(String.IsNullOrEmpty(DataBaseFolder), AppPath(Nothing) & "language\", DataBaseFolder), FileName))
            ' An existing file keeps its words: Save on a list never loaded writes the header only.
            If Not Langitem.File.Exists Then Langitem.Save()

            Return Langitem.File
        End Function

        ''' <summary>
        ''' Falls back to the key itself when no text exists and never creates an entry.
        ''' </summary>
        Public Function GetWord(ByVal Key As String) As String Implements ILanguage.GetWord
            Dim value As String = Key
            GetWord(Key, value, False)
            Return value
        End Function
        ''' <summary>
        ''' Value is set to Key before the lookup. Returns True only when the selected language has
        ''' a text for the key. A created entry has no translation and marks the data changed, so auto-save
        ''' writes it.
        ''' </summary>
        Public Function GetWord(ByVal Key As String, ByRef Value As String, ByVal CreateIfNotAvailable As Boolean) As Boolean Implements ILanguage.GetWord
            Dim wi As clsWordItem
            Value = Key
            GetWord = False
            If Not SelectedLanguageItem Is Nothing Then
                If Not SelectedLanguageItem.GetWord(Key, Value) Then
                    ' An entry may exist without any text; this second lookup keeps it from being
                    ' added twice.
                    If CreateIfNotAvailable AndAlso Not SelectedLanguageItem.GetWord(Key, wi) Then
                        wi = New clsWordItem
                        wi.Key = Key
                        SelectedLanguageItem.WordCollection.Add(wi)
                        _DataChanged = True
                    End If
                Else
                    GetWord = True
                End If
            End If
        End Function
        ''' <summary>
        ''' The three-argument lookup without creating the key. Value is only set when the selected
        ''' language has a text for the key, so a control text passed in stays as it is otherwise.
        ''' </summary>
        Public Function GetWord(ByVal Key As String, ByRef Value As String) As Boolean Implements ILanguage.GetWord
            Dim Word As String = Nothing
            If Not GetWord(Key, Word, False) Then Return False
            Value = Word
            Return True
        End Function
        ''' <summary>
        ''' Returns False only when nothing is selected. Both the new-key and the existing-key paths
        ''' set the changed flag, so auto-save writes the text.
        ''' </summary>
        Public Function SetWord(ByVal Key As String, ByVal Value As String) As Boolean Implements ILanguage.SetWord
            Dim wi As clsWordItem
            If SelectedLanguageItem Is Nothing Then Return False
            wi = Nothing
            If Not SelectedLanguageItem.GetWord(Key, wi) Then
                wi = New clsWordItem
                wi.Key = Key
                SelectedLanguageItem.WordCollection.Add(wi)
                _DataChanged = True
            End If
            wi.TranslatedLanguage = Value
            _DataChanged = True
            Return True
        End Function

        ''' <summary>
        ''' Handlers fill the passed empty list with keys. Blank or whitespace keys are skipped. A
        ''' key counts as present when it has a text or an entry, and only the rest are added. This
        ''' throws when nothing is selected, after the handlers have run.
        ''' </summary>
        Public Sub ReadKeysFromRegisteredControls() Implements ILanguage.ReadKeysFromRegisteredControls
            Dim NewWordKeys As New List(Of String), WordKey As String, ItemAvailable As Boolean, NewWordItem As clsWordItem
            RaiseEvent ReadKeys(NewWordKeys)
            If Not SelectedLanguageItem Is Nothing Then
                If Not NewWordKeys Is Nothing Then
                    For Each WordKey In NewWordKeys
                        If Not String.IsNullOrEmpty(WordKey) AndAlso WordKey.Trim.Length > 0 Then
                            ItemAvailable = SelectedLanguageItem.GetWord(WordKey, "") OrElse SelectedLanguageItem.GetWord(WordKey, NewWordItem)
                            If Not ItemAvailable Then
                                NewWordItem = New clsWordItem
                                NewWordItem.Key = WordKey
                                SelectedLanguageItem.WordCollection.Add(NewWordItem)
                                _DataChanged = True
                            End If
                        End If
                    Next WordKey
                End If
            Else
                Throw New Exception("No language selected while trying to add items to the language")
            End If
        End Sub


        ''' <summary>
        ''' Produces "&lt;type name&gt; [&lt;full path&gt;]", "[&lt;LanguageName&gt;]" for a list
        ''' without a file, or "[NOTHING]". FromString reads these back through LoadFromFile.
        ''' </summary>
        Public Overrides Function toString() As String
            Dim ValueString As String, value As String = MyBase.ToString

            ValueString = "NOTHING"
            If Not _SelectedLanguageItem Is Nothing Then
                If Not _SelectedLanguageItem.File Is Nothing Then
                    ValueString = _SelectedLanguageItem.File.FullName
                Else
                    ValueString = _SelectedLanguageItem.LanguageName
                End If
            End If
            value &= " [" & ValueString & "]"

            Return value
        End Function
        Public Sub FromString(ByVal value As String)
            ' Text lacking either bracket is ignored; "[NOTHING]" just matches no file.
            If Not String.IsNullOrEmpty(value) AndAlso value.Contains("[") AndAlso value.Contains("]") Then
                value = modString.ExtractStringFromString(value, 0, "[", "]")
                LoadFromFile(value)
            End If
        End Sub

        Private disposedValue As Boolean
        ''' <summary>
        ''' Pending edits are saved before the timer and workers go away. disposedValue is set even
        ''' when called with False, so later calls do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    DoAutoSaveLanguageItems()
                    TmrLoadDefaultEnglish.Stop()
                    TmrLoadDefaultEnglish.Dispose()
                    If Not BW_Load Is Nothing Then BW_Load.Dispose()
                    BW_SelectedLanguageEvent.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub BW_Load_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BW_Load.DoWork
            ' Only a 100 ms delay; the actual load happens in the completion handler.
            System.Threading.Thread.Sleep(100)
        End Sub
        Private Sub BW_Load_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BW_Load.RunWorkerCompleted
            If _WaitWithAutoLoad Then
                _WaitWithAutoLoad = False
                BW_Load.RunWorkerAsync()
            Else
                DoAutoLoadLanguageAsync()
            End If
        End Sub
        Private Sub BW_SelectedLanguageEvent_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BW_SelectedLanguageEvent.DoWork
            ' Sets the delay of about 2.8 s before LanguageChanged is raised.
            Threading.Thread.Sleep(2800)
        End Sub

        Private Sub BW_SelectedLanguageEvent_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BW_SelectedLanguageEvent.RunWorkerCompleted
            Try
                ' Exceptions from LanguageChanged handlers are swallowed so they don't escape the
                ' completion handler.
                RaiseEvent LanguageChanged(_SelectedLanguageItem)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Elapsed runs on a thread-pool thread. The timer is stopped first, then the default is
        ''' applied through the captured context, or directly when there is none.
        ''' </summary>
        Private Sub TmrLoadDefaultEnglish_Tick(sender As Object, e As EventArgs) Handles TmrLoadDefaultEnglish.Elapsed
            With TmrLoadDefaultEnglish
                .Stop()
            End With
            If _SyncContext Is Nothing Then
                ApplyDefaultLanguage(Nothing)
            Else
                _SyncContext.Post(AddressOf ApplyDefaultLanguage, Nothing)
            End If
        End Sub
        Private Sub ApplyDefaultLanguage(ByVal state As Object)
            ' Only fills an empty selection, so a language chosen during the wait is kept. The
            ' default is assigned without calling Load, unlike on the LAST USED path.
            If SelectedLanguageItem Is Nothing Then SelectedLanguageItem = DefaultEnglishItem
        End Sub

    End Class

End Namespace
