' Locates a UserManager*.sdf database file and rewrites the process's UserManagerEntities
' connection string so that its Data Source points at that file. Setup gets the file from
' GetDatabaseFile and splices its full path into a fixed Entity Framework connection string. It
' then replaces the entry in the shared ConfigurationManager.ConnectionStrings collection. The
' change lives only in memory, so Setup must run before anything reads UserManagerEntities.
' Failures are reported in message boxes rather than thrown.
Imports System.IO
Imports TormeFen.TB.FileSystem
Imports TormeFen.TB.SystemMain
Imports System.Configuration
Imports System.Reflection

Public Class ConnectionStringHelper

    Public Sub Setup()
        Dim MDB As System.IO.FileInfo = GetDatabaseFile()
        If MDB Is Nothing = False Then
            Dim strCon As String = "metadata=res://*/database.UserManager.csdl|res://*/database.UserManager.ssdl|res://*/database.UserManager.msl;provider=System.Data.SqlServerCe.4.0;provider connection string='Data Source=""C:\Daten Laptop\MIVEFEN\projects\F-SCANT3.0\Solution\Plugins\DSP - Usermanager\DSP - Usermanager\bin\Debug\database\UserManager.sdf"";Password=<DATABASE_PASSWORD>;Persist Security Info=True'"

            '#Replace DatabaseFilename in ConnectionString
            Dim search As String = "Data Source="""
            Dim pos As Integer = strCon.IndexOf(search)
            ' IndexOf returns -1 when the marker is missing, and the string is then left
            ' untouched; otherwise pos moves past the opening quote. For Data Source="X";… the
            ' prefix keeps the opening quote, the path replaces X, and the suffix starts at the
            ' closing quote.
            If pos > 0 Then
                pos = pos + search.Length
                Dim _to As Integer = strCon.IndexOf(ChrW(34), pos + 1)
                Dim result As String = strCon.Substring(0, pos) & MDB.FullName & strCon.Substring(_to)

                Try
                    Dim connstrings As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings

                    ' Make collection writeable
                    For Each field As FieldInfo In connstrings.GetType().BaseType.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
                        ' The loaded collection is read-only, so the private bReadOnly field on
                        ' its base type is cleared to let the Remove and Add below succeed instead
                        ' of throwing.
                        If field.Name = "bReadOnly" Then
                            Dim val As Boolean = CBool(field.GetValue(connstrings))
                            field.SetValue(connstrings, False)
                        End If
                    Next

                    ' Remove the settings
                    Dim item As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("UserManagerEntities")
                    If (Not item Is Nothing) Then
                        ConfigurationManager.ConnectionStrings.Remove(item)
                    End If

                    ' Add new values 
                    Dim newProvider As String = "System.Data.EntityClient"
                    Dim newItem As ConnectionStringSettings

                    ' The entry is re-added under the same name, so lookups of UserManagerEntities
                    ' get the rewritten string with the EntityClient provider.
                    newItem = New ConnectionStringSettings("UserManagerEntities", result, newProvider)
                    ConfigurationManager.ConnectionStrings.Add(newItem)

                Catch e As Exception
                    System.Windows.MessageBox.Show("#Error: Database connection could not be set" & vbCrLf & e.Message)
                End Try
            End If
        Else
            System.Windows.MessageBox.Show("#Error [87710]: Database not found")
        End If
    End Sub

    Private Function GetDatabaseFile() As FileInfo
        Dim MDB As FileInfo = Nothing
        Dim fiUserDir As New System.IO.DirectoryInfo(modSystem.DocumentPath)
        Dim FilesFound As New List(Of String)

        If fiUserDir.Exists Then
            FilesFound.AddRange(My.Computer.FileSystem.GetFiles(fiUserDir.FullName, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "UserManager*.sdf"))
        End If

        ' The application path is searched only when the documents path has no match. The first
        ' file found wins, and Nothing is returned when neither search finds one, which Setup
        ' reports as not found.
        If FilesFound.Count = 0 Then
            Dim fiUserDir2 As New System.IO.DirectoryInfo(modSystem.AppPath)
            If fiUserDir2.Exists Then
                FilesFound.AddRange(My.Computer.FileSystem.GetFiles(fiUserDir2.FullName, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "UserManager*.sdf"))
            End If
        End If

        If FilesFound.Count > 0 Then
            MDB = New IO.FileInfo(FilesFound(0))
        End If

        Return MDB
    End Function

End Class
