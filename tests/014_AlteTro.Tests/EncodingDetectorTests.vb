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

End Class
