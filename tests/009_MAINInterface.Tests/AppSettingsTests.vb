Imports System.IO

''' <summary>
''' AppSettings stores keys in one settings file.
''' </summary>
Public Class AppSettingsTests

    ' A store that fails must not wipe the keys stored before.
    <Fact>
    Public Sub StoreSetting_FailingStore_KeepsTheOtherKeys()
        Dim Saved As FileInfo = MAINInterface.AppSettings.fiDocuments
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "appsettings-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        MAINInterface.AppSettings.fiDocuments = New FileInfo(Path.Combine(Dir, "IsolatedSettings.xml"))
        Try
            MAINInterface.AppSettings.StoreSetting("Language", "de")
            ' "(" is not allowed in an XML name, so this store fails.
            MAINInterface.AppSettings.StoreSetting("Size(1)", "10")

            Dim Value As String = Nothing
            Assert.True(MAINInterface.AppSettings.TryToRestoreSetting("Language", Value))
            Assert.Equal("de", Value)
        Finally
            MAINInterface.AppSettings.fiDocuments = Saved
            Directory.Delete(Dir, True)
        End Try
    End Sub

End Class
