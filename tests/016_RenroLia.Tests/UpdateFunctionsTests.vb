Imports RenroLia

Public Class UpdateFunctionsTests
    ''' <summary>Version strings of the update list: device form "V&lt;major&gt;.&lt;minor&gt;&lt;letters&gt;,&lt;build&gt;" and plain forms with letters.</summary>
    <Theory>
    <InlineData("V7.02FT,6044", "7.2.6044.0")>
    <InlineData("V1.5,20", "1.5.20.0")>
    <InlineData("1.2.3b", "1.2.3")>
    <InlineData("2.0.1.7", "2.0.1.7")>
    <InlineData("", "0.0.0.0")>
    <InlineData("beta", "0.0.0.0")>
    Public Sub VersionParser_ReadsDeviceAndPlainVersions(text As String, expected As String)
        Dim f As New clsUpdateFunctions()
        Assert.Equal(New Version(expected), f.VersionParser(text))
    End Sub
End Class
