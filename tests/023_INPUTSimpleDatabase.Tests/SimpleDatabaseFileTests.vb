Imports System.Reflection

''' <summary>
''' The WPF-free parts of 023 INPUT - SimpleDatabase that load under Mono: the .ft3 writer
''' (XmlFactory) read back through the toolbox reader, and the "Frequency list 2000" parser.
''' SimpleDataViewModel(s), the filter/search, the device string and the range detection hold WPF
''' types (Color, CollectionViewSource, a Page) and cannot be loaded here.
''' </summary>
Public Class SimpleDatabaseFileTests
    Implements IDisposable

    Private ReadOnly Dir As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sdb-tests-" & Guid.NewGuid.ToString("N")))

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dir.Delete(True)
        Catch
        End Try
    End Sub

    ''' <summary>Writes a database the way SimpleDataViewModels.Save does: item rows and the item count.</summary>
    Private Function WriteDatabase(Name As String) As FileInfo
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, Name))
        Using xf As New XmlFactory(fi, True)
            xf.Modify("SimpleDataViewModel0", "Main", "Title", "Liver")
            xf.Modify("SimpleDataViewModel0", "Main", "StatisticCountLocal", "1")
            xf.Modify("SimpleDataViewModel0", "FrequencyItems0", "Frequency", "NzI3")
            xf.Modify("SimpleDataViewModel1", "Main", "Title", "Heart")
            xf.Modify("SimpleDataViewModel1", "Main", "StatisticCountLocal", "4")
            xf.Modify("MainInfo", "Database", "ItemCount", "2")
        End Using
        fi.Refresh()
        Return fi
    End Function

    <Fact>
    Public Sub Ft3_WrittenRowsReadBackAsItemSectionNameValue()
        Dim fi = WriteDatabase("db.ft3")
        Dim Rows = New clsXmlBuilder().GetFullFile(fi.FullName, True)
        Assert.Contains("SimpleDataViewModel0;Main;Title;Liver", Rows)
        Assert.Contains("SimpleDataViewModel0;FrequencyItems0;Frequency;NzI3", Rows)
        Assert.Contains("SimpleDataViewModel1;Main;Title;Heart", Rows)
        Dim Count As String = ""
        Assert.True(New clsXmlBuilder().ReadSingleValue(fi.FullName, "MainInfo", "Database", "ItemCount", Count))
        Assert.Equal("2", Count)
    End Sub

    <Fact>
    Public Sub Ft3_KeysStartingWithADigitOrHoldingSpacesAreMadeXmlNames()
        Dim fi As New FileInfo(Path.Combine(Dir.FullName, "keys.ft3"))
        Using xf As New XmlFactory(fi, True)
            Assert.True(xf.Modify("1 Item", "Main", "Sub Title", "x"))
        End Using
        Assert.Contains("A1_Item;Main;Sub_Title;x", New clsXmlBuilder().GetFullFile(fi.FullName, True))
    End Sub

    ''' <summary>
    ''' The Load button writes only the changed use counts (PageDatabaseView2014.UpdateOutputFrequencyItemsNow):
    ''' the rest of the database must stay in the file.
    ''' </summary>
    <Fact>
    Public Sub StatisticUpdate_OnAnExistingDatabase_KeepsEveryOtherRow()
        Dim fiDatabase = WriteDatabase("F-SCANT database 2014.ft3")
        Using xf As New XmlFactory(fiDatabase, Overwrite:=Not IO.File.Exists(fiDatabase.FullName))
            xf.Modify("SimpleDataViewModel1", "Main", "StatisticCountLocal", "5")
        End Using
        Dim Rows = New clsXmlBuilder().GetFullFile(fiDatabase.FullName, True)
        Assert.Contains("SimpleDataViewModel1;Main;StatisticCountLocal;5", Rows)
        Assert.Contains("SimpleDataViewModel0;Main;Title;Liver", Rows)
        Assert.Contains("SimpleDataViewModel0;FrequencyItems0;Frequency;NzI3", Rows)
        Assert.Contains("SimpleDataViewModel1;Main;Title;Heart", Rows)
        Assert.DoesNotContain("SimpleDataViewModel1;Main;StatisticCountLocal;4", Rows)
    End Sub

    ''' <summary>Runs the private parser of the old "Frequency list 2000" text format.</summary>
    Private Shared Function Parse(Import As FileImportForOld, Text As String, Dir As DirectoryInfo) As IList
        Dim FileName = Path.Combine(Dir.FullName, "list2000.txt")
        File.WriteAllText(FileName, Text)
        Dim m = GetType(FileImportForOld).GetMethod("ParseFromFile2000", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return DirectCast(m.Invoke(Import, New Object() {FileName}), IList)
    End Function

    <Fact>
    Public Sub OldFormat_RecordsAndHeaderLines()
        Dim Import As New FileImportForOld
        Dim Lines = Parse(Import, "-1;Title;My  List" & vbCrLf &
                                  "-1;Description;Old;list" & vbCrLf &
                                  "3;Airport;118.1;121.5" & vbCrLf &
                                  "0;Ignored;1;2" & vbCrLf &
                                  "7;Harbour;156.8" & vbCrLf, Dir)
        Assert.Equal("My List", Import.ListTitle)
        Assert.Equal("Oldlist", Import.ListDescription)
        Assert.Equal(2, Lines.Count)
        Dim First = DirectCast(Lines(0), FileImportForOld.File2000Info)
        Assert.Equal(3, First.Index)
        Assert.Equal("Airport", First.Title)
        Assert.Equal("118.1;121.5;", First.FrequenciesSemikolon)
        Dim Second = DirectCast(Lines(1), FileImportForOld.File2000Info)
        Assert.Equal(7, Second.Index)
        Assert.Equal("Harbour", Second.Title)
        Assert.Equal("156.8;", Second.FrequenciesSemikolon)
    End Sub

End Class
