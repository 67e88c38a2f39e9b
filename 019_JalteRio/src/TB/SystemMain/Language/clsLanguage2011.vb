' Keeps one selected translation set (clsWordItems) chosen from the .lan and .resx files in
' DataBaseFolder, answers word lookups from it and records new or edited keys so they can be saved
' back. Auto-load runs in steps: DoAutoLoadLanguage starts BW_Load, which only sleeps; its
' completion handler reads the "LAST USED" line of language.ini and selects the matching file. If
' nothing matches, a file whose title starts with "en", or else the first file, is scheduled on a
' 15-second timer and applied only if nothing is selected by then. Setting SelectedLanguageItem
' first saves pending edits of the previous item, then starts a second worker that raises
' LanguageChanged about 2.8 seconds later. _DataChanged marks unsaved edits, and
' DoAutoSaveLanguageItems writes the item and the ini only while AutoSave is on and an ini name is
' set.
Imports System.Timers
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Text
Imports System.IO
Imports JalteRio.TB.String
Imports JalteRio.TB.FileSystem

Namespace TB.SystemMain.Language

    ''' <summary>
    ''' Stellt die Methoden / Klassen zur Übersetzung der Sprache bereit
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public Class clsLanguage2011
        Implements ILanguage

        ''' <summary>
        ''' Fallback chosen by DoAutoLoadLanguageAsync and applied by ApplyDefaultLanguage when the
        ''' timer elapses. It is never reset, so a fallback picked by an earlier run also skips the
        ''' "take the first file" branch.
        ''' </summary>
        Dim DefaultEnglishItem As clsWordItems
        ''' <summary>
        ''' Set by GetWord with creation, by SetWord and by ReadKeysFromRegisteredControls; cleared
        ''' only after an auto-save completes. It is also part of the &lt;&gt; comparison.
        ''' </summary>
        Dim _DataChanged As Boolean

#Region "Background"

        ''' <summary>
        ''' Created on first use in DoAutoLoadLanguage. Its DoWork only waits, so the ini is read in
        ''' the completion handler.
        ''' </summary>
        Private WithEvents BW_Load As BackgroundWorker

        Private WithEvents BW_SelectedLanguageEvent As New BackgroundWorker
        ''' <summary>
        ''' Set when an auto-load is requested while BW_Load is still running. Any number of such
        ''' requests collapse into a single rerun of the worker.
        ''' </summary>
        Private _WaitWithAutoLoad As Boolean

#End Region

        ''' <summary>
        ''' Private, but it implements the interface event, so subscribers reached through ILanguage
        ''' receive it. It is raised only from the BW_SelectedLanguageEvent completion handler.
        ''' </summary>
        Private Event LanguageChanged(Language As clsWordItems) Implements ILanguage.LangageChanged
        ''' <summary>
        ''' Handlers add their keys to the list passed in, and may also replace the list.
        ''' </summary>
        Public Event ReadKeys(ByRef Keys As List(Of String)) Implements ILanguage.ReadKeys
        ''' <summary>
        ''' Replaced by a new empty instance on every Initialize, including each change of
        ''' DataBaseFolder.
        ''' </summary>
        Public WordItems As clsWordItems

        ''' <summary>
        ''' Two Nothing references count as equal. Two instances differ when the selected item
        ''' (compared with clsWordItems' own &lt;&gt; operator), the unsaved flag or the folder
        ''' differs.
        ''' </summary>
        Public Shared Operator <>(obj1 As clsLanguage2011, obj2 As clsLanguage2011) As Boolean
            Dim IsDifferent As Boolean
            If obj1 Is Nothing And obj2 IsNot Nothing Then IsDifferent = True
            If obj1 IsNot Nothing And obj2 Is Nothing Then IsDifferent = True
            If obj1 IsNot Nothing And obj2 IsNot Nothing Then
                If obj1._SelectedLanguageItem <> obj2._SelectedLanguageItem Then IsDifferent = True
                If Not obj1._DataChanged = obj2._DataChanged Then IsDifferent = True
                If obj1._DataBaseFolder <> obj2._DataBaseFolder Then IsDifferent = True
            End If
            Return IsDifferent
        End Operator

        ''' <summary>
        ''' Defined as the negation of &lt;&gt; so the two operators can never disagree.
        ''' </summary>
        Public Shared Operator =(obj1 As clsLanguage2011, obj2 As clsLanguage2011) As Boolean
            Return Not (obj1 <> obj2)
        End Operator

        ''' <summary>
        ''' Initialize creates the timer and clears the selection. _SyncContext is captured by its
        ''' field initializer during construction, so building the object on a UI thread makes the
        ''' timer fallback run on that thread.
        ''' </summary>
        Public Sub New()
            AutoLoad = False
            AutoSave = True
            Initialize()
        End Sub

        ''' <summary>
        ''' Me.New must run first so the timer exists before auto-load starts. After the 100 ms
        ''' delay, DoAutoLoadLanguageAsync exits without selecting anything unless IniFileName has
        ''' been set by then.
        ''' </summary>
        Public Sub New(ByVal AutoLoad As Boolean)
            Me.New()
            Me.AutoLoad = AutoLoad
            If Me.AutoLoad Then DoAutoLoadLanguage()
        End Sub

        ''' <summary>
        ''' Loads synchronously. Auto-load stays off, so no ini is read.
        ''' </summary>
        Public Sub New(FileName As String)
            Me.New()
            Me.AutoLoad = False
            LoadFromFile(FileName)
        End Sub

        ''' <summary>
        ''' Accepts a full path, a bare file name or a text whose bracketed part holds either. The
        ''' value is compared exactly and case-sensitively with FullName and Name of each available
        ''' file; the first match is selected and loaded. If nothing matches, the current selection
        ''' is kept. Example: "x [C:\App\language\en - English.lan]" is matched against FullName.
        ''' </summary>
        Public Sub LoadFromFile(FileName As String)
            Dim LanguageShortIndicator As String
            Dim p As Integer = 0
            ' When ExtractStringFromString yields nothing, the whole argument is used below.
            LanguageShortIndicator = modString.ExtractStringFromString(FileName, p, "[", "]")
            If String.IsNullOrEmpty(LanguageShortIndicator) Then
                LanguageShortIndicator = FileName
            End If

            If Not String.IsNullOrEmpty(LanguageShortIndicator) Then
                ' GetAvailableLanguages may reset DataBaseFolder to the default folder, and its
                ' setter clears the current selection.
                For Each item In GetAvailableLanguages()
                    If item IsNot Nothing Then
                        If item.File IsNot Nothing Then
                            If (item.File.FullName = LanguageShortIndicator) Or
                               (item.File.Name = LanguageShortIndicator) Then
                                ' The item is selected before it is loaded, so the setter can save
                                ' edits of the previous item and schedule the change event, which
                                ' fires later.
                                SelectedLanguageItem = item
                                item.Load()
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End Sub

#Region "Constructors"

        ''' <summary>
        ''' The old timer is disposed before it is replaced, which stops any pending fallback. The
        ''' new timer is only configured here (15000 ms = 15 s), not started. Clearing
        ''' SelectedLanguageItem goes through its setter, so a selected item with edits is saved and
        ''' LanguageChanged is later raised with Nothing.
        ''' </summary>
        Private Sub Initialize()
            If TmrLoadDefaultEnglish IsNot Nothing Then TmrLoadDefaultEnglish.Dispose()
            TmrLoadDefaultEnglish = New Timers.Timer
            TmrLoadDefaultEnglish.Interval = 15000

            WordItems = New clsWordItems
            Me.SelectedLanguageItem = Nothing
        End Sub

#End Region

#Region "Autoload"

        Private WithEvents TmrLoadDefaultEnglish As Timers.Timer
        ''' <summary>
        ''' Not serialized.
        ''' </summary>
        <NonSerialized>
        Private _SyncContext As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current

        Private _AutoLoad As Boolean
        Public Property AutoLoad As Boolean
            Get
                Return _AutoLoad
            End Get
            Set(ByVal value As Boolean)
                _AutoLoad = value
            End Set
        End Property

        ''' <summary>
        ''' Public entry point. It does nothing when AutoLoad is off.
        ''' </summary>
        Public Sub LoadLanguageFromIni()
            If Not AutoLoad Then Exit Sub
            DoAutoLoadLanguage()
        End Sub
        Private Sub DoAutoLoadLanguage()
            If Not AutoLoad Then Exit Sub
            If BW_Load Is Nothing Then BW_Load = New BackgroundWorker

            ' A request made while BW_Load is running is deferred and not lost: the completion
            ' handler restarts the worker once more.
            If BW_Load.IsBusy Then _WaitWithAutoLoad = True
            If Not BW_Load.IsBusy Then BW_Load.RunWorkerAsync()
        End Sub

        ''' <summary>
        ''' Resolves the ini path in three steps. An empty name is replaced by the last language.ini
        ''' found under DataBaseFolder. A path whose last four characters contain no dot is treated
        ''' as a folder and gets "language.ini" appended. A directory without "lang" in its name
        ''' (any case) gets a "language" subfolder inserted. Example: "C:\App\Settings" becomes
        ''' "C:\App\Settings\language.ini" and then "C:\App\Settings\language\language.ini".
        ''' </summary>
        Private Function GetIniFileNameFull() As String
            'Der Pfad zur Ini ist nicht vollständig gespeichert
            Dim tmp As String
            tmp = _IniFileName

            If tmp Is Nothing Then tmp = ""

            If String.IsNullOrEmpty(tmp) Then
                'Keine Inidatei angegeben, wir melden uns
                'irgendein Plugin wird uns den Pfad zur Ini mitteilen
                If Not String.IsNullOrEmpty(DataBaseFolder) Then
                    Dim f As New IO.DirectoryInfo(DataBaseFolder)
                    If f.Exists Then
                        ' When several files are found, the last one wins. Assigning IniFileName
                        ' calls back into this function, but by then _IniFileName is set, so the
                        ' search is not repeated.
                        For Each file As String In My.Computer.FileSystem.GetFiles(f.FullName, FileIO.SearchOption.SearchAllSubDirectories, "language.ini")
                            tmp = file
                            Me.IniFileName = file
                        Next
                    End If
                End If
            End If

            If tmp.Length < 4 OrElse
               Not tmp.Substring(tmp.Length - 4).Contains(".") Then
                tmp = IO.Path.Combine(tmp, "language.ini")
            End If

            Dim x As New IO.FileInfo(tmp)
            If Not x.DirectoryName.ToLower.Contains("lang") Then
                tmp = IO.Path.Combine(IO.Path.Combine(x.Directory.FullName, "language\"), x.Name)
            End If
            Return tmp
        End Function

        ''' <summary>
        ''' Runs from the BW_Load completion handler. It reads the ini as UTF-16, matching
        ''' SaveLanguageIni. Only "LAST USED" lines are used: the first available file whose name
        ''' starts with the stored value is selected. Example: "de - Deutsch.lan" was saved as "LAST
        ''' USED=de", so the first file starting with "de" is chosen.
        ''' </summary>
        Private Sub DoAutoLoadLanguageAsync()
            If String.IsNullOrEmpty(_IniFileName) Then Exit Sub

            Dim AvailableLanguages As List(Of clsWordItems) = GetAvailableLanguages()

            Dim Key As String
            Dim Value As String

            Dim IniFile As New IO.FileInfo(GetIniFileNameFull)
            If IniFile.Exists Then
                Using sr As New IO.StreamReader(IniFile.FullName, Encoding.Unicode)
                Dim l As String
                Do Until sr.EndOfStream
                    l = sr.ReadLine()
                    If Not String.IsNullOrEmpty(l) AndAlso l.Contains("=") Then

                        ' Keys are compared case-sensitively and without trimming, so "LAST USED =
                        ' de" would not match. Value is the text between the first and the second
                        ' "=".
                        Key = l.Split("="c)(0)
                        Value = l.Split("="c)(1)

                        If Key = "LAST USED" Then
                            For Each Language As clsWordItems In AvailableLanguages
                                ' File is always set for items from GetAvailableLanguages, because
                                ' LoadFile assigns it.
                                If Language.File.Name.StartsWith(Value) Then
                                    'Diese Sprache zuvor geladen
                                    If Me.SelectedLanguageItem <> Language OrElse
                                       Not Me.SelectedLanguageItem.IsLoaded Then
                                        ' Stopping the timer keeps a pending fallback from
                                        ' replacing this choice. The item is reloaded only if it
                                        ' is a different one or not yet loaded.
                                        TmrLoadDefaultEnglish.Stop()
                                        Me.SelectedLanguageItem = Language
                                        Language.Load()
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Loop
                End Using
            End If

            If SelectedLanguageItem Is Nothing Then
                'Noch ist nichts gesetzt, dann laden wir halt irgendeine default Sprache
                For Each Language As clsWordItems In AvailableLanguages
                    ' Title is the file name, so this matches files named "en...",
                    ' case-sensitively. The fallback is applied 15 s later by the timer, and only
                    ' if nothing has been selected by then.
                    If Language.Title.StartsWith("en") Then
                        DefaultEnglishItem = Language
                        TmrLoadDefaultEnglish.Stop()
                        ' Stopping and then starting restarts the full 15-second countdown.
                        TmrLoadDefaultEnglish.Start()
                        Exit For
                    End If
                Next
            End If

            If SelectedLanguageItem Is Nothing AndAlso DefaultEnglishItem Is Nothing Then
                ' The first file in GetFiles order is used. With no files at all, nothing is
                ' scheduled and the selection stays Nothing.
                If AvailableLanguages.Count > 0 Then
                    'Nehmen wir irgendeine
                    DefaultEnglishItem = AvailableLanguages(0)
                    TmrLoadDefaultEnglish.Stop()
                    TmrLoadDefaultEnglish.Start()
                End If
            End If

        End Sub

#End Region

#Region "Infodateien"

        Private _IniFileName As String
        Private _OldIniFileName As String
        Private _DataBaseFolder As String

        Public Property IniFileName As String
            Get
                Return _IniFileName
            End Get
            Set(value As String)
                ' Only a changed value acts. A load is triggered only when the resolved full path
                ' differs from the one that triggered the previous load, so "a" and
                ' "a\language.ini" resolve to the same path and reload nothing.
                If _IniFileName <> value Then
                    _IniFileName = value
                    If GetIniFileNameFull() <> _OldIniFileName Then
                        _OldIniFileName = GetIniFileNameFull()
                        LoadLanguageFromIni()
                    End If
                End If
            End Set
        End Property
        Public Property DataBaseFolder As String
            Get
                Return _DataBaseFolder
            End Get
            Set(value As String)
                ' The order matters: the ini name is pinned to the path resolved under the old
                ' folder, and pending edits are saved while the old folder and selection are still
                ' in place. Only then does the folder switch, and Initialize clears the selection.
                If Not _DataBaseFolder = value Then
                    IniFileName = GetIniFileNameFull()
                    DoAutoSaveLanguageItems()
                    _DataBaseFolder = value
                    Initialize()
                End If
            End Set
        End Property
        ''' <summary>
        ''' The constructor sets this to True.
        ''' </summary>
        Public Property AutoSave As Boolean

        Private _SelectedLanguageItem As clsWordItems
        Public Property SelectedLanguageItem As clsWordItems
            Get
                Return _SelectedLanguageItem
            End Get
            Set(value As clsWordItems)
                ' The previous item is saved before it is replaced, so its edits go to its own
                ' file. If the worker is still busy from a change within the last 2.8 s, no new
                ' run starts. The pending completion then raises the event with whatever item is
                ' selected at that moment, so rapid changes yield one event for the latest item.
                If _SelectedLanguageItem <> value Then
                    Me.DoAutoSaveLanguageItems()
                    _SelectedLanguageItem = value

                    If Not Me.BW_SelectedLanguageEvent.IsBusy Then
                        Me.BW_SelectedLanguageEvent.RunWorkerAsync(_SelectedLanguageItem)
                    End If

                End If
            End Set
        End Property

        ''' <summary>
        ''' Speichert die Ini mit Pfadangaben etc. in die Datei, die zuvor beim Aufruf von LoadIni angegeben wurde
        ''' </summary>
        ''' <remarks></remarks>
        Public Function SaveLanguageIni() As String
            ' Returns "" when nothing is selected, the item has no file or no ini name is set;
            ' otherwise it returns the full path written. The file is overwritten in UTF-16.
            Dim Content As New StringBuilder
            Dim tmp() As String
            Dim fi As FileInfo
            Dim Value As String = ""

            If Me.SelectedLanguageItem Is Nothing Then Return ""
            If Me.SelectedLanguageItem.File Is Nothing Then Return ""

            ' Only the part of the file name before the first space is stored. Example: "en -
            ' English.lan" gives "LAST USED=en", while "english.lan" is stored whole, and both
            ' still match the StartsWith test used when loading.
            If Me.SelectedLanguageItem.File.Name.Contains(" ") Then
                tmp = Me.SelectedLanguageItem.File.Name.Split(" "c)
            Else
                tmp = New String() {Me.SelectedLanguageItem.File.Name}
            End If

            Content.AppendLine("LAST USED=" & tmp(0))
            Content.AppendLine("FILE=" & Me.SelectedLanguageItem.File.FullName)
            Content.AppendLine("COMPUTER=" & My.Computer.Name)
            ' The reader ignores every key except LAST USED.
            Content.AppendLine("DATE=" & Now.Ticks.ToString & " ; " & Now.ToString)


            If Not String.IsNullOrEmpty(_IniFileName) Then
                fi = New FileInfo(GetIniFileNameFull)
                modFileSystem.CreateDirectories(fi.Directory)

                My.Computer.FileSystem.WriteAllText(fi.FullName, Content.ToString, False, Encoding.Unicode)
                Value = fi.FullName
            End If

            Return Value
        End Function

#End Region

#Region "Save Language"

        ''' <summary>
        ''' The flag is cleared only after both saves return, so if either one throws, the edits
        ''' stay marked as unsaved.
        ''' </summary>
        Private Sub DoAutoSaveLanguageItems()
            If Not AutoSave Then Exit Sub
            If Not _DataChanged Then Exit Sub
            If Me.SelectedLanguageItem Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(_IniFileName) Then Exit Sub
            SelectedLanguageItem.Save()
            SaveLanguageIni()

            _DataChanged = False
        End Sub

#End Region

#Region "Create a new language"

        ''' <summary>
        ''' Every call builds new metadata-only items, so instances differ between calls. Extensions
        ''' are matched as ".lan" in any case and ".resx" exactly.
        ''' </summary>
        Public Function GetAvailableLanguages() As List(Of clsWordItems)
            Dim tmp As New List(Of clsWordItems)

            If String.IsNullOrEmpty(DataBaseFolder) OrElse
               Not IO.Directory.Exists(DataBaseFolder) Then
                ' This assignment goes through the setter, which saves pending edits and clears
                ' the selected language.
                DataBaseFolder = modSystem.AppPath & "language\"
            End If

            Dim fd As New IO.DirectoryInfo(DataBaseFolder)
            If fd.Exists Then
                For Each fi In fd.GetFiles
                    If fi.Extension.ToLower = ".lan" Or
                       fi.Extension = ".resx" Then
                        tmp.Add(LoadFile(fi))
                    End If
                Next
            End If

            Return tmp
        End Function

        ''' <summary>
        ''' Reads no content; Title is the file name including its extension.
        ''' </summary>
        Private Function LoadFile(fi As FileInfo) As clsWordItems
            Dim ni As New clsWordItems
            ni.CreateTime = fi.CreationTime
            ni.File = fi
            ni.LastWriteTime = fi.LastWriteTime
            ni.Title = fi.Name
            Return ni
        End Function

        ''' <summary>
        ''' Builds "&lt;short code in lower case&gt; - &lt;name&gt;.lan", the pattern
        ''' SaveLanguageIni splits on its first space, so the ini stores the short code. Example:
        ''' ("DE", "Deutsch") gives "de - Deutsch.lan". The new file is neither selected nor added
        ''' to any list.
        ''' </summary>
        Public Function CreateNewLanguage(LanguageShortIndicator As String,
                                          LanguageName As String) As IO.FileInfo

            Dim FileName As String = LanguageShortIndicator.ToLower & " - " & LanguageName
            FileName &= ".lan"

            Dim Lang As New clsWordItems
            Lang.File = New FileInfo(IO.Path.Combine(If(String.IsNullOrEmpty(DataBaseFolder), modSystem.AppPath & "language\", DataBaseFolder), FileName))
            Lang.Save()

            Return Lang.File
        End Function

#End Region

#Region "Interface ILanguage"

        ''' <summary>
        ''' Returns the translation, or the key itself when the key is missing or nothing is
        ''' selected. It never creates entries.
        ''' </summary>
        Public Function GetWord(Key As String) As String Implements ILanguage.GetWord
            Dim tmp As String = Key
            GetWord(Key, tmp, False)
            Return tmp
        End Function
        Public Function GetWord(ByVal Key As String,
                                ByRef Value As String,
                                CreateIfNotAvailable As Boolean) As Boolean Implements ILanguage.GetWord
            ' Value is preset to Key so callers get the key back on every failure. Creating a
            ' missing key still returns False.
            Value = Key

            GetWord = False
            If SelectedLanguageItem Is Nothing Then Return False
            If Not SelectedLanguageItem.GetWord(Key, Value) Then
                If CreateIfNotAvailable Then
                    'Key ist nicht vorhanden, wir legen es einmal an
                    Dim item As New clsWordItem
                    item.Key = Key
                    Me.SelectedLanguageItem.WordCollection.Add(item)
                    _DataChanged = True
                End If
            Else
                GetWord = True
            End If
        End Function
        ''' <summary>
        ''' Returns False only when no language is selected; a missing key is created first.
        ''' </summary>
        Public Function SetWord(Key As String, Value As String) As Boolean Implements ILanguage.SetWord
            If SelectedLanguageItem Is Nothing Then Return False

            Dim item As clsWordItem = Nothing
            If Not SelectedLanguageItem.GetWord(Key, item) Then
                'Key ist nicht vorhanden, wir legen es einmal an
                item = New clsWordItem
                item.Key = Key
                Me.SelectedLanguageItem.WordCollection.Add(item)
                _DataChanged = True
            End If
            ' Changing an existing entry also sets _DataChanged.
            item.TranslatedLanguage = Value
            _DataChanged = True

            Return True
        End Function

        '''<summary>Wir bitten alle Forms / UserControls, die das interface ILanguage.ReadKeys implementiert haben,
        ''' uns die Keys zu liefern</summary>
        Public Sub ReadKeysFromRegisteredControls() Implements ILanguage.ReadKeysFromRegisteredControls
            ' One list is passed to every handler, and each one adds to it. Since a handler may
            ' replace it, even with Nothing, it is checked below. The exception is thrown only
            ' after the event has been raised.
            Dim Keys As New List(Of String)
            RaiseEvent ReadKeys(Keys)

            If Me.SelectedLanguageItem IsNot Nothing Then
                If Keys IsNot Nothing Then
                    For Each Key In Keys
                        If Not String.IsNullOrEmpty(Key) AndAlso
                            Key.Trim.Length > 0 Then
                            ' Whitespace-only keys are skipped, but other keys are stored
                            ' untrimmed.
                            If Not SelectedLanguageItem.GetWord(Key) Then
                                'Ist nicht vorhanden
                                Dim item As New clsWordItem
                                item.Key = Key
                                Me.SelectedLanguageItem.WordCollection.Add(item)
                                _DataChanged = True
                            End If
                        End If

                    Next
                End If
            Else
                Throw New Exception("No language selected while trying to add items to the language")
            End If
        End Sub

        Public Overrides Function ToString() As String
            Dim tmp As String = MyBase.ToString
            Dim txt As String = "NOTHING"
            If _SelectedLanguageItem IsNot Nothing Then
                If _SelectedLanguageItem.File Is Nothing Then
                    txt = _SelectedLanguageItem.LanguageName
                Else
                    txt = _SelectedLanguageItem.File.FullName
                End If
            End If

            Return tmp & " [" & txt & "]"
        End Function

        '<summary> Kann dann so aussehen: ENGLISH.LAN [C:\Temp\Englisch.lan] oder auch nur der Dateiname</summary>
        Public Sub FromString(value As String)
            ' Text without both brackets is ignored. "[NOTHING]" matches no file, so the selection
            ' stays unchanged.
            If Not String.IsNullOrEmpty(value) AndAlso
                value.Contains("[") AndAlso
                value.Contains("]") Then
                Dim str = value
                Dim pos As Integer

                pos = 0
                value = modString.ExtractStringFromString(str, pos, "[", "]")
                LoadFromFile(value)
            End If
        End Sub
#End Region

#Region "IDisposable Support"
        ''' <summary>
        ''' Also checked by ApplyDefaultLanguage so a queued fallback does nothing after disposal.
        ''' </summary>
        Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If TmrLoadDefaultEnglish IsNot Nothing Then TmrLoadDefaultEnglish.Dispose()
                    If BW_Load IsNot Nothing Then BW_Load.Dispose()
                    BW_SelectedLanguageEvent.Dispose()
                    ' Saving comes last, after the timer and workers are released.
                    DoAutoSaveLanguageItems()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#Region "Hintergrundtasks"

        Private Sub BW_Load_DoWork(sender As Object, e As DoWorkEventArgs) Handles BW_Load.DoWork
            ' Only a 100 ms delay; the actual loading happens in the completion handler.
            System.Threading.Thread.Sleep(100)
        End Sub

        Private Sub BW_Load_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BW_Load.RunWorkerCompleted
            If Not _WaitWithAutoLoad Then
                Me.DoAutoLoadLanguageAsync()
            Else
                _WaitWithAutoLoad = False
                BW_Load.RunWorkerAsync()
            End If
        End Sub

        Private Sub BW_SelectedLanguageEvent_DoWork(sender As Object, e As DoWorkEventArgs) Handles BW_SelectedLanguageEvent.DoWork
            ' Delays the change event by 2.8 s.
            System.Threading.Thread.Sleep(2800)
        End Sub

        Private Sub BW_SelectedLanguageEvent_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BW_SelectedLanguageEvent.RunWorkerCompleted
            Try
                ' An exception from a handler stops the remaining handlers and is discarded here.
                RaiseEvent LanguageChanged(_SelectedLanguageItem)
            Catch ex As Exception
            End Try

        End Sub

#End Region

#Region "TMR"
        ''' <summary>
        ''' Elapsed is raised on a thread-pool thread, and Stop makes the fallback fire only once.
        ''' The work is posted to the captured context when there is one; otherwise it runs directly
        ''' on the timer thread.
        ''' </summary>
        Private Sub TmrLoadDefaultEnglish_Tick(sender As Object, e As EventArgs) Handles TmrLoadDefaultEnglish.Elapsed
            TmrLoadDefaultEnglish.Stop()
            If _SyncContext IsNot Nothing Then
                _SyncContext.Post(AddressOf ApplyDefaultLanguage, Nothing)
            Else
                ApplyDefaultLanguage(Nothing)
            End If
        End Sub

        Private Sub ApplyDefaultLanguage(state As Object)
            ' Applied only while nothing is selected, so a language chosen meanwhile is kept.
            If disposedValue Then Exit Sub
            If Me.SelectedLanguageItem Is Nothing AndAlso DefaultEnglishItem IsNot Nothing Then
                Me.SelectedLanguageItem = DefaultEnglishItem
                DefaultEnglishItem.Load()
            End If
        End Sub

#End Region

    End Class

End Namespace
