Imports MAINInterface.TB.Web

''' <summary>
''' The HTML text helpers of the toolbox (modWeb).
''' </summary>
Public Class WebTests

    <Theory>
    <InlineData("a & b")>
    <InlineData("&lt; stands for <")>
    <InlineData("Fish &amp; Chips")>
    Public Sub HtmlUrlDecode_RestoresWhatHtmlUrlEncodeMade(ByVal Text As String)
        Assert.Equal(Text, modWeb.HtmlUrlDecode(modWeb.HtmlUrlEncode(Text)))
    End Sub

    ' A local file read through its file URL comes back as it is and stays unchanged.
    <Fact>
    Public Sub ReadFileFromWebSite_LocalFile_ReadsItWithoutChangingIt()
        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath(), "web-" & Guid.NewGuid.ToString("N") & ".txt")
        Try
            IO.File.WriteAllText(FileName, "Online_Version=1.2;")
            Dim Data As Byte() = modWeb.ReadFileFromWebSite(New Uri(FileName).AbsoluteUri)
            Assert.Equal("Online_Version=1.2;", IO.File.ReadAllText(FileName))
            Assert.Equal("Online_Version=1.2;", Text.Encoding.UTF8.GetString(Data))
        Finally
            If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
        End Try
    End Sub

End Class
