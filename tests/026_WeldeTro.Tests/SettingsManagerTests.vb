''' <summary>
''' clsSettingsManager (026): its relay slots Property1..Property20 saved to and loaded from the
''' settings XML through clsFileIo, and the change rule IsDifferent.
''' </summary>
Public Class SettingsManagerTests
    Implements IDisposable

    Private ReadOnly Dir As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "weldetro-" & Guid.NewGuid().ToString("N")))

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dir.Delete(True)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub FileIo_SaveThenLoad_RestoresEachValueInItsType()
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, "SettingsManager.xml"))
        Dim stamp As New Date(2024, 3, 5, 12, 30, 15)
        Dim saved As New Dictionary(Of String, Object) From {
            {"Property1", True}, {"Property2", 42}, {"Property3", 2.5}, {"Property4", "C:\data\a.wav"},
            {"Property5", stamp}, {"Property6", Color.FromArgb(255, 10, 20, 30)}, {"Property7", CByte(200)}}
        Dim io As New clsFileIo
        io.Save(fi, "", saved)
        Assert.True(fi.Exists)

        ' Loading converts the stored text to the type of the value the slot holds now.
        Dim loaded As New Dictionary(Of String, Object) From {
            {"Property1", False}, {"Property2", 0}, {"Property3", 0.0}, {"Property4", "old"},
            {"Property5", Date.MinValue}, {"Property6", Color.Empty}, {"Property7", CByte(0)}}
        io.Load(fi, "", loaded)

        Assert.Equal(True, loaded("Property1"))
        Assert.Equal(42, loaded("Property2"))
        Assert.Equal(2.5, loaded("Property3"))
        Assert.Equal("C:\data\a.wav", loaded("Property4"))
        Assert.Equal(stamp, loaded("Property5"))
        Assert.Equal(Color.FromArgb(255, 10, 20, 30).ToArgb(), CType(loaded("Property6"), Color).ToArgb())
        Assert.Equal(CByte(200), loaded("Property7"))
    End Sub

    <Fact>
    Public Sub FileIo_Save_WritesListsAndDictionariesAsText()
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, "lists.xml"))
        Dim saved As New Dictionary(Of String, Object) From {
            {"Property1", New List(Of Integer) From {1, 2, 3}},
            {"Property2", New List(Of String) From {"a", "b"}}}
        Call New clsFileIo().Save(fi, "", saved)

        Dim x = XDocument.Load(fi.FullName).Root.Element("SettingsManager").Element("Property")
        Assert.Equal("1|2|3|", x.Attribute("Property1").Value)
        Assert.Equal("a|b|", x.Attribute("Property2").Value)
    End Sub

    <Fact>
    Public Sub DoLoad_AppliesTheSavedSlotsToThePlugin()
        ' SaveSetting/LoadSetting name WPF's MessageBox, which Mono cannot load; DoLoad runs the same
        ' LoadFileNow path (GetPlugins, clsFileIo.Load, SetPlugins).
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, "theme.xml"))
        Dim saved As New Dictionary(Of String, Object) From {{"Property1", 5}, {"Property2", "abc"}, {"Property3", True}, {"Property4", ""}}
        Call New clsFileIo().Save(fi, "", saved)

        Dim m As New clsSettingsManager With {.LoadDelayMilliSeconds = 0}
        m.Property1 = 0
        m.Property2 = ""
        m.Property3 = False
        m.Property4 = "kept"
        m.FileName = fi.FullName
        m.DoLoad = True

        Assert.Equal(5, m.Property1)
        Assert.Equal("abc", m.Property2)
        Assert.Equal(True, m.Property3)
        ' An empty String from the file never overwrites a slot.
        Assert.Equal("kept", m.Property4)
    End Sub

    <Fact>
    Public Sub DoLoad_WithPlainFileNameAndNoFolderSet_DoesNotThrow()
        ' A name without ":" goes into DataBaseFolder, which falls back to the data folder when unset.
        Dim m As New clsSettingsManager With {.LoadDelayMilliSeconds = 0}
        m.FileName = "missing-" & Guid.NewGuid().ToString("N") & ".xml"
        m.DoLoad = True
        Assert.True(m.DoLoad)
    End Sub

    <Fact>
    Public Sub DoSave_WhileNotConnected_IsClearedSoALaterSaveRequestCounts()
        ' Not connected and not running: the 200 ms save timer writes nothing and must clear DoSave.
        Dim m As New clsSettingsManager
        m.DoSave = True
        Dim frame As New System.Windows.Threading.DispatcherFrame
        Dim stopper As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(800)}
        AddHandler stopper.Tick, Sub() frame.Continue = False
        stopper.Start()
        System.Windows.Threading.Dispatcher.PushFrame(frame)
        stopper.Stop()
        Assert.False(m.DoSave)
    End Sub

    <Theory>
    <InlineData(Nothing, Nothing, 0)>
    <InlineData(1, 1, 0)>
    <InlineData("a", "a", 0)>
    <InlineData(1, "1", 1)>
    <InlineData("a", "b", 1)>
    <InlineData(1, Nothing, 1)>
    <InlineData(Nothing, 1, 1)>
    Public Sub Property1_AnnouncesOnlyChangedValues(first As Object, second As Object, expected As Integer)
        Dim m As New clsSettingsManager
        m.Property1 = first
        Dim count As Integer = 0
        AddHandler m.PropertyChanged, Sub(g As String) count += 1
        m.Property1 = second
        Assert.Equal(expected, count)
        Assert.Equal(second, m.Property1)
    End Sub

End Class
