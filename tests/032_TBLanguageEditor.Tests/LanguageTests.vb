''' <summary>
''' Exercises clsWordItems and clsLanguage2011 against real language files in a fresh temporary
''' folder. NewLanguageFile builds a file by loading, adding words and saving, SavedWord reopens a
''' path and reads one key, and Word builds a single row. The tests combine them to check the .lan
''' round trip, names taken from the file name and the language.ini written and read back. They also
''' check the GetWord and SetWord rules, resx handling, Merge, and writes that happen on Dispose.
''' Tests that must not write while running set AutoSave to False before choosing a language.
''' </summary>
Public Class LanguageTests
    Implements IDisposable

    ' The folder name holds "lang", so the ini path gets no extra "language\" folder.
    Private ReadOnly Folder As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lang-" & Guid.NewGuid.ToString("N")))

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Folder.Delete(True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Load runs before AddRange, so calling this again with the same name adds to the words
    ''' already in the file instead of replacing them.
    ''' </summary>
    Private Function NewLanguageFile(Name As String, ParamArray Words As clsWordItem()) As clsWordItems
        Dim Items As New clsWordItems
        Items.File = New FileInfo(Path.Combine(Folder.FullName, Name))
        Items.Load()
        Items.WordCollection.AddRange(Words)
        Items.Save()
        Return Items
    End Function

    ' Reads Key back from the language file at FilePath; the key must be there.
    Private Shared Function SavedWord(FilePath As String, Key As String) As String
        ' There is no Load call here, so GetWord on a fresh clsWordItems must read the file by
        ' itself for this helper to work.
        Dim Items As New clsWordItems
        Items.File = New FileInfo(FilePath)
        Dim Value As String = Nothing
        Assert.True(Items.GetWord(Key, Value))
        Return Value
    End Function

    Private Shared Function Word(Key As String, English As String, Translated As String) As clsWordItem
        Dim wi As New clsWordItem
        wi.Key = Key
        wi.English = English
        wi.TranslatedLanguage = Translated
        Return wi
    End Function

    <Fact>
    Public Sub LanFile_SaveAndLoad_KeepsEveryColumn()
        Dim Saved As clsWordItem = Word("Main btnSave", "Save", "Speichern")
        Saved.Note = "toolbar"
        Saved.TranslatedSuggestion = "Sichern"
        Saved.LastEditedBy = "PC1"
        Saved.LastEditedDate = New Date(2014, 3, 4, 5, 6, 7)
        Saved.Extra = "x"
        Saved.WordKind = WordKindEnum.Image
        ' The name "de - German.lan" carries both the short code and the language name checked
        ' below.
        NewLanguageFile("de - German.lan", Saved, Word("Main btnOk", "OK", "OK"))

        Dim Bytes As Byte() = File.ReadAllBytes(Path.Combine(Folder.FullName, "de - German.lan"))
        Assert.Equal(New Byte() {&HFF, &HFE}, Bytes.Take(2).ToArray) ' UTF-16 LE

        Dim Loaded As New clsWordItems
        Loaded.File = New FileInfo(Path.Combine(Folder.FullName, "de - German.lan"))
        Loaded.Load()
        Assert.Equal(2, Loaded.WordCollection.Count)
        Dim wi As clsWordItem = Nothing
        Assert.True(Loaded.GetWord("Main btnSave", wi))
        ' Every text column survives the round trip, and so do LastEditedDate to the second and
        ' the WordKind value.
        Assert.Equal({"Save", "toolbar", "Speichern", "Sichern", "PC1", "x"},
                     {wi.English, wi.Note, wi.TranslatedLanguage, wi.TranslatedSuggestion, wi.LastEditedBy, wi.Extra})
        Assert.Equal(New Date(2014, 3, 4, 5, 6, 7), wi.LastEditedDate)
        Assert.Equal(WordKindEnum.Image, wi.WordKind)
        ' LanguageName and LanguageShortIndicator come from the parts of the file name on either
        ' side of " - ".
        Assert.Equal("German", Loaded.LanguageName)
        Assert.Equal("de", Loaded.LanguageShortIndicator)
    End Sub

    ''' <summary>
    ''' Without " - " the whole base name becomes the language name, with its case kept.
    ''' </summary>
    <Theory>
    <InlineData("de - German.lan", "German")>
    <InlineData("english.lan", "english")>
    Public Sub LanguageName_IsTheTextAfterTheCode(FileName As String, Expected As String)
        Dim Items As New clsWordItems
        Items.File = New FileInfo(Path.Combine(Folder.FullName, FileName))
        Assert.Equal(Expected, Items.LanguageName)
    End Sub

    <Fact>
    Public Sub SaveLanguageIni_WritesLastUsed_AndAutoLoadSelectsThatLanguage()
        NewLanguageFile("de - German.lan", Word("k", "Yes", "Ja"))
        NewLanguageFile("en - English.lan", Word("k", "Yes", "Yes"))
        Dim Ini As String = Path.Combine(Folder.FullName, "language.ini")

        Using Writer As New clsLanguage2011
            Writer.DataBaseFolder = Folder.FullName
            Writer.IniFileName = Ini
            ' GetAvailableLanguages lists the language files in DataBaseFolder. Choosing German
            ' makes the ini record its code.
            Writer.SelectedLanguageItem = Writer.GetAvailableLanguages.First(Function(l) l.LanguageName = "German")
            ' SaveLanguageIni returns the path it wrote, here IniFileName as given.
            Assert.Equal(Ini, Writer.SaveLanguageIni())
        End Using
        ' The ini is read as UTF-16, and its first line is LAST USED= followed by the short code.
        Assert.Equal("LAST USED=de", File.ReadAllLines(Ini, System.Text.Encoding.Unicode)(0))

        Using Reader As New clsLanguage2011
            Reader.DataBaseFolder = Folder.FullName
            ' The selection can arrive after the IniFileName setter returns, so the loop polls for
            ' up to 10 seconds.
            Reader.AutoLoad = True
            Reader.IniFileName = Ini
            Dim Until As Date = Now.AddSeconds(10)
            While Reader.SelectedLanguageItem Is Nothing AndAlso Now < Until
                Threading.Thread.Sleep(50)
            End While
            Assert.NotNull(Reader.SelectedLanguageItem)
            Assert.Equal("de - German.lan", Reader.SelectedLanguageItem.File.Name)
            Assert.Equal("Ja", Reader.GetWord("k"))
        End Using
    End Sub

    <Fact>
    Public Sub GetWord_CreatesMissingKeyOnce_AndTwoArgumentFormKeepsValue()
        Using Lang As New clsLanguage2011
            ' With AutoSave False, the keys created below stay in memory only.
            Lang.AutoSave = False
            Lang.SelectedLanguageItem = NewLanguageFile("de - German.lan", Word("Main btnOk", "OK", "Gut"))

            Dim Value As String = Nothing
            Assert.True(Lang.GetWord("Main btnOk", Value, True))
            Assert.Equal("Gut", Value)

            ' A miss returns False and hands back the key itself. With the third argument True it
            ' adds one row, and the repeat finds that empty row, still returns False and adds no
            ' duplicate.
            Assert.False(Lang.GetWord("Main btnNew", Value, True))
            Assert.Equal("Main btnNew", Value)
            Assert.False(Lang.GetWord("Main btnNew", Value, True))
            Assert.Equal(1, Lang.SelectedLanguageItem.WordCollection.Where(Function(w) w.Key = "Main btnNew").Count)

            ' With False the miss adds nothing, so the count stays at the original key plus the
            ' one created above.
            Assert.False(Lang.GetWord("Main btnMissing", Value, False))
            Assert.Equal(2, Lang.SelectedLanguageItem.WordCollection.Count)

            ' A text starting with "|" is kept unchanged on a miss. After SetWord, the same call
            ' returns the translation.
            Dim Text As String = "|Cancel"
            Assert.False(Lang.GetWord("Main btnCancel", Text))
            Assert.Equal("|Cancel", Text)
            Assert.True(Lang.SetWord("Main btnCancel", "Abbrechen"))
            Assert.True(Lang.GetWord("Main btnCancel", Text))
            Assert.Equal("Abbrechen", Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetWord_UntranslatedRow_GivesEnglish_AndKeepsTextWhenAllEmpty()
        Using Lang As New clsLanguage2011
            Lang.AutoSave = False
            ' One row has only English and the other has nothing at all.
            Lang.SelectedLanguageItem = NewLanguageFile("de - German.lan", Word("Main btnOk", "OK", ""), Word("Main btnNew", "", ""))
            Dim Text As String = "|OK"
            ' An empty translation falls back to English and still counts as found.
            Assert.True(Lang.GetWord("Main btnOk", Text))
            Assert.Equal("OK", Text)
            Text = "|New"
            ' With every column empty, GetWord returns False and the caller's text is left as it
            ' was.
            Assert.False(Lang.GetWord("Main btnNew", Text))
            Assert.Equal("|New", Text)
        End Using
    End Sub

    <Fact>
    Public Sub ResxLanguage_SaveKeepsTheResx_AndBothReload()
        Dim Resx As String = Path.Combine(Folder.FullName, "de - German.resx")
        Dim Xml As String = "<root><data name=""k""><value>Ja</value><comment>Yes</comment></data></root>"
        File.WriteAllText(Resx, Xml)
        Dim Items As New clsWordItems
        Items.File = New FileInfo(Resx)
        Items.Load()
        Items.WordCollection(0).TranslatedLanguage = "Jawohl"
        ' Saving a list loaded from a resx writes a .lan with the same base name and leaves the
        ' resx unchanged, so each file reloads with its own value.
        Items.Save()
        Assert.Equal(Xml, File.ReadAllText(Resx))

        Assert.Equal("Ja", SavedWord(Resx, "k"))
        Assert.Equal("Jawohl", SavedWord(Path.Combine(Folder.FullName, "de - German.lan"), "k"))
    End Sub

    <Fact>
    Public Sub CreateNewLanguage_ForAnExistingName_KeepsItsWords()
        NewLanguageFile("de - German.lan", Word("k", "Yes", "Ja"))
        Using Lang As New clsLanguage2011
            Lang.DataBaseFolder = Folder.FullName
            ' The code "DE" comes back lowercased in the file name, and the existing file is
            ' reused with its words instead of being recreated.
            Dim fi As FileInfo = Lang.CreateNewLanguage("DE", "German")
            Assert.Equal("de - German.lan", fi.Name)
            Assert.Equal("Ja", SavedWord(fi.FullName, "k"))

            ' A name not yet present creates a new file, giving two languages in the folder.
            Dim NewFile As FileInfo = Lang.CreateNewLanguage("fr", "French")
            Assert.True(File.Exists(NewFile.FullName))
            Assert.Equal(2, Lang.GetAvailableLanguages.Count)
        End Using
    End Sub

    <Theory>
    <InlineData("Save", "", "Save", "Save", True)>
    <InlineData("", "Save", "Save", "Save", True)>
    <InlineData("Save", "Sichern", "Save", "Sichern", False)>
    Public Sub Merge_FillsEmptyFieldsBothWays(Mine As String, Theirs As String, MineAfter As String, TheirsAfter As String, Changed As Boolean)
        ' When one side's English is empty it takes the other's text and Merge returns True. When
        ' both hold text, neither changes and Merge returns False.
        Dim a As clsWordItem = Word("k", Mine, "")
        Dim b As clsWordItem = Word("k", Theirs, "")
        Assert.Equal(Changed, a.Merge(b))
        Assert.Equal(MineAfter, a.English)
        Assert.Equal(TheirsAfter, b.English)
    End Sub

    <Fact>
    Public Sub SetWord_OnAnExistingKey_IsSavedOnDispose()
        Using Lang As New clsLanguage2011
            Lang.DataBaseFolder = Folder.FullName
            Lang.IniFileName = Path.Combine(Folder.FullName, "language.ini")
            NewLanguageFile("de - German.lan", Word("k", "Yes", "Ja"))
            ' Single also asserts that the folder holds exactly one language file.
            Lang.SelectedLanguageItem = Lang.GetAvailableLanguages.Single
            ' Loading first puts k in memory, so SetWord finds an existing key instead of creating
            ' one.
            Lang.SelectedLanguageItem.Load()
            Assert.True(Lang.SetWord("k", "Jawohl"))
        End Using
        ' The file is read only after End Using, so the new value was written by Dispose.
        Assert.Equal("Jawohl", SavedWord(Path.Combine(Folder.FullName, "de - German.lan"), "k"))
    End Sub

    <Fact>
    Public Sub ReadKeysFromRegisteredControls_NewKeysAreSavedOnDispose()
        Using Lang As New clsLanguage2011
            Lang.DataBaseFolder = Folder.FullName
            Lang.IniFileName = Path.Combine(Folder.FullName, "language.ini")
            NewLanguageFile("de - German.lan", Word("k", "Yes", "Ja"))
            Lang.SelectedLanguageItem = Lang.GetAvailableLanguages.Single
            Lang.SelectedLanguageItem.Load()
            ' ReadKeys passes the list ByRef. Each handler adds the keys it uses, and keys not yet
            ' in the file become new rows.
            AddHandler Lang.ReadKeys, Sub(ByRef Keys As List(Of String)) Keys.Add("Main btnNew")
            Lang.ReadKeysFromRegisteredControls()
        End Using
        Dim Items As New clsWordItems
        Items.File = New FileInfo(Path.Combine(Folder.FullName, "de - German.lan"))
        Items.Load()
        ' The new key is appended after the existing one, in that order.
        Assert.Equal({"k", "Main btnNew"}, Items.WordCollection.Select(Function(w) w.Key).ToArray)
    End Sub

    <Fact>
    Public Sub LoadFromFile_LoadsTheWords_SoSetWordKeepsTheOthers()
        NewLanguageFile("de - German.lan", Word("k", "Yes", "Ja"), Word("n", "No", "Nein"))
        Using Lang As New clsLanguage2011
            Lang.AutoSave = False
            Lang.DataBaseFolder = Folder.FullName
            ' LoadFromFile takes a bare file name, resolves it against DataBaseFolder and loads
            ' its words, so SetWord on k leaves n in place.
            Lang.LoadFromFile("de - German.lan")
            Assert.True(Lang.SetWord("k", "Jawohl"))
            Assert.Equal("Jawohl", Lang.GetWord("k"))
            Assert.Equal("Nein", Lang.GetWord("n"))
        End Using
    End Sub

    <Fact>
    Public Sub IniFileName_AFolderWithoutSeparator_KeepsTheIniInThatFolder()
        Using Lang As New clsLanguage2011
            Lang.AutoSave = False
            Lang.DataBaseFolder = Folder.FullName
            ' IniFileName is a folder path without a trailing separator, yet SaveLanguageIni still
            ' puts language.ini inside that folder.
            Lang.IniFileName = Folder.FullName
            Lang.SelectedLanguageItem = NewLanguageFile("de - German.lan")
            Assert.Equal(Path.Combine(Folder.FullName, "language.ini"), Lang.SaveLanguageIni())
        End Using
    End Sub
End Class
