Imports MAINInterface
Imports AlteTro

''' <summary>
''' Keyword list save/load: SaveKeywords writes each entry with ValueDescription.Save, and
''' LoadKeywords reads the file back with GetFullFile and hands every line to AddValue, which takes
''' only "ValueDescription;key;property;value" lines (numbers and enums as numbers).
''' </summary>
Public Class KeywordFileTests

    <Fact>
    Public Sub SavedKeywordReadsBackAsTheLinesTheLoaderAccepts()
        Dim fi As New FileInfo(Path.Combine(Path.GetTempPath(), "022kw_" & Guid.NewGuid.ToString("N") & ".xml"))
        Try
            Dim vd As New ValueDescription With {.Key = "UV365", .Title = "UV365", .Value = 12.5, .FormatString = "0.0",
                .Interpreter = ValueDescription.InterpreterEnum.DecimalHex, .Direction = ValueDescription.DirectionEnum.InputOutput}
            vd.Save(fi, vd.Key)

            Dim Lines = New clsXmlBuilder().GetFullFile(fi.FullName).Where(Function(l) l.StartsWith("ValueDescription;")).ToList
            Assert.All(Lines, Sub(l) Assert.Equal(4, l.Split(";"c).Length))
            Assert.Contains("ValueDescription;UV365;Key;UV365", Lines)
            Assert.Contains("ValueDescription;UV365;Value;12.5", Lines)
            Assert.Contains("ValueDescription;UV365;FormatString;0.0", Lines)
            Assert.Contains("ValueDescription;UV365;Interpreter;2", Lines)
            Assert.Contains("ValueDescription;UV365;Direction;1", Lines)
        Finally
            For Each f In fi.Directory.GetFiles(Path.GetFileNameWithoutExtension(fi.Name) & "*")
                f.Delete()
            Next
        End Try
    End Sub
End Class
