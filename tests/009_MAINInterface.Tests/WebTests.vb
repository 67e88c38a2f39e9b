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

End Class
