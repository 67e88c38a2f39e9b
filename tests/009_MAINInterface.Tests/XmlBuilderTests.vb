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

    ' A Modify with an empty key, or reading a file that holds a comment, must not leave the
    ' document open: later Modify calls of the same instance must still reach the file.
    <Fact>
    Public Sub Modify_AfterEmptyKeyOrCommentInFile_StillWritesTheFile()
        Dim Writer As New MAINInterface.clsXmlBuilder
        Dim Value As String = Nothing
        Assert.True(Writer.Modify(FileName, "frmMain", "txtName", "Text", "One"))
        Assert.False(Writer.Modify(FileName, "", "txtName", "Text", "Two"))
        Assert.True(Writer.Modify(FileName, "frmMain", "txtName", "Text", "Three"))
        Assert.True(New MAINInterface.clsXmlBuilder().ReadSingleValue(FileName, "frmMain", "txtName", "Text", Value))
        Assert.Equal("Three", Value)

        Dim Doc As New Xml.XmlDocument
        Doc.Load(FileName)
        Doc.DocumentElement.AppendChild(Doc.CreateComment("note"))
        Doc.Save(FileName)
        Assert.Contains("frmMain;txtName;Text;Three", Writer.GetFullFile(FileName))
        Assert.True(Writer.Modify(FileName, "frmMain", "txtName", "Text", "Four"))
        Assert.True(New MAINInterface.clsXmlBuilder().ReadSingleValue(FileName, "frmMain", "txtName", "Text", Value))
        Assert.Equal("Four", Value)
    End Sub

    ' A read that is not to write back its Accessed stamp must still release the document, so a
    ' Modify that follows saves its change to the file.
    <Fact>
    Public Sub Modify_AfterReadWithoutSavingTheStamp_WritesTheFile()
        Assert.True(New MAINInterface.clsXmlBuilder().Modify(FileName, "frmMain", "txtName", "Text", "One"))
        Dim Writer As New MAINInterface.clsXmlBuilder
        Writer.SaveModifyFlagAfterReadSingleValue = False
        Dim Value As String = Nothing
        Assert.True(Writer.ReadSingleValue(FileName, "frmMain", "txtName", "Text", Value))
        Assert.True(Writer.Modify(FileName, "frmMain", "txtName", "Text", "Two"))
        Assert.True(New MAINInterface.clsXmlBuilder().ReadSingleValue(FileName, "frmMain", "txtName", "Text", Value))
        Assert.Equal("Two", Value)
    End Sub

    ' Listing the file while a save session is open must not drop the session's changes.
    <Fact>
    Public Sub GetFullFile_DuringSaveSession_KeepsTheSessionChanges()
        Dim Writer As New MAINInterface.clsXmlBuilder
        Assert.True(Writer.Modify(FileName, "frmMain", "txtName", "Text", "One"))
        Assert.True(Writer.StartSaveSettings(FileName, False))
        Assert.True(Writer.Modify(FileName, "frmMain", "txtName", "Text", "Two"))
        Writer.GetFullFile(FileName)
        Writer.EndSaveSettings(FileName)

        Dim Value As String = Nothing
        Assert.True(New MAINInterface.clsXmlBuilder().ReadSingleValue(FileName, "frmMain", "txtName", "Text", Value))
        Assert.Equal("Two", Value)
    End Sub
End Class
