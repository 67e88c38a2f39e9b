Imports System.IO

Public Class XmlBuilderTests
    Implements IDisposable

    Private ReadOnly FileName As String = Path.Combine(Path.GetTempPath(), "xmlbuilder-" & Guid.NewGuid.ToString("N") & ".xml")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(FileName) Then File.Delete(FileName)
    End Sub

    ' Element names that XML forbids are stored changed ("A" before a leading digit, "_" for a
    ' space), and ReadSingleValue must find them under the names the caller wrote.
    <Theory>
    <InlineData("frmMain", "txtName", "Text")>
    <InlineData("3D View", "txt Name", "Back Color")>
    <InlineData("Main Form", "2nd Panel", "Text")>
    Public Sub Modify_ThenReadSingleValue_ReturnsTheValue(BaseKey As String, ControlName As String, AttributName As String)
        Dim Writer As New MAINInterface.clsXmlBuilder
        Assert.True(Writer.Modify(FileName, BaseKey, ControlName, AttributName, "Hello World"))
        Assert.True(Writer.Modify(FileName, BaseKey, ControlName, AttributName, "Changed"))

        Dim Value As String = Nothing
        Dim Reader As New MAINInterface.clsXmlBuilder
        Assert.True(Reader.ReadSingleValue(FileName, BaseKey, ControlName, AttributName, Value))
        Assert.Equal("Changed", Value)
        Assert.False(Reader.ReadSingleValue(FileName, BaseKey, ControlName, "Missing", Value, "default"))
        Assert.Equal("default", Value)
    End Sub
End Class
