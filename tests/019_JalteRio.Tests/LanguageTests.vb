' Exercises the editor's language files on disk. Each test makes a fresh temp folder, writes "de -
' German.lan" there with clsWordItems.Save, and drives clsLanguage2011 against that folder. It
' then reads the file back with a new clsWordItems to see what was stored. clsLanguage2011 gets
' DataBaseFolder and IniFileName before any load. Dispose is called before the reread, because the
' autosave tests expect the changes to be on disk by then. Each folder is deleted recursively in a
' Finally block, even when an assert fails.
Imports JalteRio.TB.SystemMain.Language

''' <summary>
''' The language files of the editor (clsWordItems, clsLanguage2011): names, saving and autosave.
''' </summary>
Public Class LanguageTests

    ''' <summary>
    ''' The "N" format gives 32 hex digits with no dashes, so each test gets a folder that no other
    ''' run shares.
    ''' </summary>
    Private Shared Function NewFolder() As IO.DirectoryInfo
        Dim Folder As New IO.DirectoryInfo(IO.Path.Combine(IO.Path.GetTempPath, "LanguageTests_" & System.Guid.NewGuid.ToString("N")))
        Folder.Create()
        Return Folder
    End Function

    ' Saves "de - German.lan" in Folder with the given key and translation pairs.
    Private Shared Function SaveWords(Folder As IO.DirectoryInfo, ParamArray KeysAndWords() As String) As clsWordItems
        ' The pairs are read two at a time: element i is the key and i+1 is its translation, so
        ' callers must pass an even count.
        Dim Items As New clsWordItems With {.File = New IO.FileInfo(IO.Path.Combine(Folder.FullName, "de - German.lan")),
                                            .WordCollection = New List(Of clsWordItem)}
        For i As Integer = 0 To KeysAndWords.Length - 1 Step 2
            Items.WordCollection.Add(New clsWordItem With {.Key = KeysAndWords(i), .TranslatedLanguage = KeysAndWords(i + 1)})
        Next
        Items.Save()
        Return Items
    End Function

    Private Shared Function NewLanguage(Folder As IO.DirectoryInfo) As clsLanguage2011
        Dim Language As New clsLanguage2011
        Language.DataBaseFolder = Folder.FullName
        Language.IniFileName = IO.Path.Combine(Folder.FullName, "language.ini")
        Return Language
    End Function

    ' Reads Key back from the file that Items was saved to; the key must be there.
    Private Shared Function SavedWord(Items As clsWordItems, Key As String) As String
        ' Only File is set on a fresh object, so the word comes from the file on disk and not from
        ' the list that Items still holds in memory.
        Dim Reread As New clsWordItems With {.File = New IO.FileInfo(Items.File.FullName)}
        Dim Value As String = Nothing
        ' GetWord returns its success as a Boolean and the word through the ByRef argument; the
        ' assert makes a missing key fail the test instead of returning Nothing.
        Assert.True(Reread.GetWord(Key, Value))
        Return Value
    End Function

    <Fact>
    Public Sub LanguageName_OfAFileWithoutSeparator_IsItsWholeName()
        ' Neither name contains " - ", so the whole name without its extension is expected as
        ' LanguageName, and the two different names must compare unequal through the <> operator.
        Dim En As New clsWordItems With {.File = New IO.FileInfo(IO.Path.Combine(IO.Path.GetTempPath, "English.lan"))}
        Dim De As New clsWordItems With {.File = New IO.FileInfo(IO.Path.Combine(IO.Path.GetTempPath, "Deutsch.lan"))}
        Assert.Equal("English", En.LanguageName)
        Assert.True(En <> De)
    End Sub

    <Fact>
    Public Sub Save_TwiceOnANewFile_ReplacesItAgain()
        Dim Folder As IO.DirectoryInfo = NewFolder()
        Try
            Dim Items As clsWordItems = SaveWords(Folder, "Hello", "Hallo")
            ' The first Save created the file; this second Save must overwrite it, so the reread
            ' gives "Guten Tag" and not "Hallo".
            Items.WordCollection(0).TranslatedLanguage = "Guten Tag"
            Items.Save()

            Assert.Equal("Guten Tag", SavedWord(Items, "Hello"))
        Finally
            Folder.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub SetWord_OnAnExistingKey_IsAutosaved()
        Dim Folder As IO.DirectoryInfo = NewFolder()
        Try
            Dim Items As clsWordItems = SaveWords(Folder, "Hello", "Hallo")

            Dim Language As clsLanguage2011 = NewLanguage(Folder)
            ' This test loads by full path; the next one passes only the file name, which must be
            ' found inside DataBaseFolder.
            Language.LoadFromFile(Items.File.FullName)
            Assert.True(Language.SetWord("Hello", "Guten Tag"))
            Language.Dispose()

            Assert.Equal("Guten Tag", SavedWord(Items, "Hello"))
        Finally
            Folder.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub LoadFromFile_LoadsTheWords_SoSetWordKeepsTheOthers()
        Dim Folder As IO.DirectoryInfo = NewFolder()
        Try
            Dim Items As clsWordItems = SaveWords(Folder, "Hello", "Hallo", "No", "Nein")

            Dim Language As clsLanguage2011 = NewLanguage(Folder)
            ' Only the file name is given. After SetWord the untouched "No" entry must still be in
            ' the file, so the load has to have read every word and not just the key being set.
            Language.LoadFromFile("de - German.lan")
            Assert.True(Language.SetWord("Hello", "Guten Tag"))
            Language.Dispose()

            Assert.Equal("Guten Tag", SavedWord(Items, "Hello"))
            Assert.Equal("Nein", SavedWord(Items, "No"))
        Finally
            Folder.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub ReadKeysFromRegisteredControls_NewKeysAreSavedOnDispose()
        Dim Folder As IO.DirectoryInfo = NewFolder()
        Try
            Dim Items As clsWordItems = SaveWords(Folder, "Hello", "Hallo")

            Dim Language As clsLanguage2011 = NewLanguage(Folder)
            ' Single fails unless the folder holds exactly one language, the file SaveWords wrote.
            Language.SelectedLanguageItem = Language.GetAvailableLanguages.Single
            Language.SelectedLanguageItem.Load()
            ' The handler appends a key that the file does not have yet, in the way the registered
            ' controls report their keys.
            AddHandler Language.ReadKeys, Sub(ByRef Keys As List(Of String)) Keys.Add("Main btnNew")
            Language.ReadKeysFromRegisteredControls()
            Language.Dispose()

            Dim Reread As New clsWordItems With {.File = New IO.FileInfo(Items.File.FullName)}
            Reread.Load()
            ' The existing key comes first and the new key is appended after it, both kept in the
            ' saved file.
            Assert.Equal({"Hello", "Main btnNew"}, Reread.WordCollection.Select(Function(w) w.Key).ToArray)
        Finally
            Folder.Delete(True)
        End Try
    End Sub

End Class
