''' <summary>
''' ScriptItem (013): a wizard script and its ".scr" file.
''' </summary>
Public Class ScriptItemTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance and so its own folder under the temp path; the GUID in "N"
    ''' form keeps repeated or parallel runs from sharing files.
    ''' </summary>
    Private ReadOnly Dir As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "milalia-" & Guid.NewGuid().ToString("N")))

    ''' <summary>
    ''' Deletes the folder with everything saved into it; any exception is swallowed so that cleanup
    ''' cannot fail a test whose assertions passed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dir.Delete(True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Every step gets the same fixed timestamp including 250 ms, so the round trip below also
    ''' checks that milliseconds survive the file.
    ''' </summary>
    Private Shared Function NewStep(title As String, ParamArray lines As String()) As Snapshot
        Dim sn As New Snapshot With {.Title = title, .DateTime = New Date(2024, 3, 5, 12, 30, 15, 250)}
        For Each l In lines
            sn.PropList.Add(l)
        Next
        Return sn
    End Function

    <Fact>
    Public Sub SaveToFile_ThenLoadFromFile_RestoresTheScript()
        ' The description mixes a line break, angle brackets, an ampersand and quotes, and a later
        ' property line holds a semicolon, so the round trip covers text that must be escaped in
        ' the file.
        Dim script As New ScriptItem With {.Title = "Night scan", .Description = "first line" & vbCrLf & "second <line> & ""more""", .IconString = "iVBORw0KGgo="}
        script.SnapshotItems.Add(NewStep("START", "DSP - Timer|Interval=12:30", "Files|Path=C:\a;b"))
        script.SnapshotItems.Add(NewStep("Delay (2s)", "#SYSTEM#|DelayMs=2000"))
        script.SnapshotItems.Add(NewStep("GoTo 0", "#SYSTEM#|GotoKey=0"))
        script.SnapshotItems(1).Description = "wait"
        ' The Scripts subfolder does not exist yet, so a passing save together with fi.Exists
        ' shows that SaveToFile creates the missing folder.
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, "Scripts", "Night scan-1.scr"))

        Assert.True(script.SaveToFile(fi))
        Assert.False(script.SaveNeeded)
        Assert.True(fi.Exists)

        Dim loaded As New ScriptItem
        Assert.True(loaded.LoadFromFile(fi))
        Assert.Equal(script.Title, loaded.Title)
        Assert.Equal(script.Description, loaded.Description)
        Assert.Equal(script.IconString, loaded.IconString)
        Assert.Equal(3, loaded.SnapshotItems.Count)
        For i = 0 To 2
            ' NewStep sets no Id, so each loaded step's Id comes from its position in the list, 0
            ' to 2.
            Assert.Equal(i, loaded.SnapshotItems(i).Id)
            Assert.Equal(script.SnapshotItems(i).Title, loaded.SnapshotItems(i).Title)
            Assert.Equal(script.SnapshotItems(i).Description, loaded.SnapshotItems(i).Description)
            Assert.Equal(script.SnapshotItems(i).DateTime, loaded.SnapshotItems(i).DateTime)
            Assert.Equal(script.SnapshotItems(i).PropList.ToArray(), loaded.SnapshotItems(i).PropList.ToArray())
        Next
        Assert.Equal(-1, loaded.SnapshotIndex)
        Assert.False(loaded.SaveNeeded)
        Assert.Equal(fi.FullName, loaded.File.FullName)
    End Sub

    <Fact>
    Public Sub Edits_MarkTheScriptAsNeedingSave()
        Dim script As New ScriptItem
        script.SnapshotItems.Add(NewStep("START", "A|x=1"))
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, "s.scr"))
        script.SaveToFile(fi)

        script.SnapshotItems(0).Title = "Begin"
        Assert.True(script.SaveNeeded)
        ' Without an argument SaveToFile writes to the file of the previous save.
        Assert.True(script.SaveToFile())
        Assert.False(script.SaveNeeded)

        ' Inserting at the front shifts the old first step to Id 1 and marks the script unsaved
        ' again.
        script.SnapshotItems.Insert(0, NewStep("Message", "#SYSTEM#|Message=Hi"))
        Assert.True(script.SaveNeeded)
        Assert.Equal(1, script.SnapshotItems(1).Id)
    End Sub

    <Fact>
    Public Sub LoadFromFile_OfAnotherXmlOrMissingFile_ReturnsFalse()
        Dim other As New FileInfo(Path.Combine(Dir.FullName, "other.scr"))
        File.WriteAllText(other.FullName, "<Settings><Header/></Settings>")
        Dim script As New ScriptItem With {.Title = "kept"}
        ' A file whose root is not a script and a file that does not exist both return False and
        ' leave the already set title unchanged.
        Assert.False(script.LoadFromFile(other))
        Assert.False(script.LoadFromFile(New FileInfo(Path.Combine(Dir.FullName, "none.scr"))))
        Assert.Equal("kept", script.Title)
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheFile()
        Dim script As New ScriptItem
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, "d.scr"))
        script.SaveToFile(fi)
        script.Delete()
        Assert.False(File.Exists(fi.FullName))
    End Sub

End Class
