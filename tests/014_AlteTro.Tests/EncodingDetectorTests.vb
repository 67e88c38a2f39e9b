''' <summary>clsTextEncodingDetector: the encoding a file's byte order mark names.</summary>
Public Class EncodingDetectorTests

    <Theory>
    <InlineData(New Byte() {&HEF, &HBB, &HBF, &H41}, 65001)>
    <InlineData(New Byte() {&HFF, &HFE, &H41, 0}, 1200)>
    <InlineData(New Byte() {&HFE, &HFF, 0, &H41}, 1201)>
    <InlineData(New Byte() {&HFF, &HFE, 0, 0}, 12000)>
    <InlineData(New Byte() {0, 0, &HFE, &HFF}, 12001)>
    Public Sub GetFileEncoding_FromBom(Bom As Byte(), CodePage As Integer)
        Dim f As String = Path.GetTempFileName
        Try
            File.WriteAllBytes(f, Bom)
            Assert.Equal(CodePage, clsTextEncodingDetector.GetFileEncoding(New FileInfo(f)).CodePage)
        Finally
            File.Delete(f)
        End Try
    End Sub

    ' Only a chunk that starts with another byte order mark breaks the encoding; text after the
    ' mark does not.
    <Fact>
    Public Sub ConsistantEncoding_TextAfterTheBom_IsConsistent()
        Dim f As String = Path.GetTempFileName
        Try
            File.WriteAllBytes(f, New Byte() {&HEF, &HBB, &HBF, &H41, &H42, &H43, &H44, &H45})
            Assert.True(clsTextEncodingDetector.ConsistantEncoding(f))
            File.WriteAllBytes(f, New Byte() {&HEF, &HBB, &HBF, &H41, &HFF, &HFE, &H43, &H44})
            Assert.False(clsTextEncodingDetector.ConsistantEncoding(f))
        Finally
            File.Delete(f)
        End Try
    End Sub

    ' The converted copy is written beside the source, and the source is closed afterwards.
    <Fact>
    Public Sub ConvertEncoding_WritesTheCopyAndReleasesTheSource()
        Dim f As String = Path.GetTempFileName
        Dim Copy As String = f.Substring(0, f.Length - 4) & "_" & Text.Encoding.UTF8.EncodingName & ".txt"
        Try
            File.WriteAllText(f, "Line" & vbCrLf, Text.Encoding.Unicode)
            clsTextEncodingDetector.ConvertEncoding(f, Text.Encoding.UTF8)
            Assert.Equal("Line" & Environment.NewLine, File.ReadAllText(Copy, Text.Encoding.UTF8))
            Using fs As New FileStream(f, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
        Finally
            File.Delete(f)
            File.Delete(Copy)
        End Try
    End Sub

End Class
