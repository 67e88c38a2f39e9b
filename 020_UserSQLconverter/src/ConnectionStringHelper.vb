Imports System.Configuration
Imports System.Reflection
Imports System.IO
Imports System.Windows
Imports User_SQL_converter.TB.SystemMain

Public Class ConnectionStringHelper

  ''' <summary> 
  ''' </summary> 
  Public Sub Setup()

    Dim databasefile As IO.FileInfo = GetDatabaseFile()

    If databasefile IsNot Nothing Then

      Dim ConnectStringForMigration As String = "metadata=res://*/SQL.UserManager.csdl|res://*/SQL.UserManager.ssdl|res://*/SQL.UserManager.msl;provider=System.Data.SqlServerCe.4.0;provider connection string='Data Source=""C:\Daten Laptop\MIVEFEN\projects\F-SCANT3.0\Solution\Plugins\DSP - Usermanager\DSP - Usermanager\bin\Debug\database\UserManager.sdf"";Password=YOUR_DATABASE_PASSWORD;Persist Security Info=True'"

      Dim searchstring As String = "Data Source="""
      Dim index As Integer = ConnectStringForMigration.IndexOf(searchstring)
      ' The path runs from just after Data Source=" to the next quote. In res, only the text
      ' between those two quotes becomes databasefile.FullName. If the marker is missing, nothing
      ' changes and no message appears.
      If index > 0 Then
        index += searchstring.Length

        Dim Position1 As Integer = index
        Dim Position2 As Integer = ConnectStringForMigration.IndexOf(""""c, index + 1)

        Dim res As String = ConnectStringForMigration.Substring(0, Position1) & databasefile.FullName & ConnectStringForMigration.Substring(Position2)

        Try
          Dim connectionStrings As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
          ' The runtime collection is read-only. Clearing the non-public bReadOnly field on its
          ' base type lets the Remove and Add below run without throwing.
          Dim fieldInfos As FieldInfo() = connectionStrings.[GetType]().BaseType.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
          Dim fi As FieldInfo
          Dim isReadOnly As Boolean
          For Each fi In fieldInfos
            If fi.Name = "bReadOnly" Then
              isReadOnly = CBool(fi.GetValue(connectionStrings))
              fi.SetValue(connectionStrings, False)
            End If
          Next
          ' Removing the old entry first keeps Add from failing on a duplicate name.
          Dim conStringSetting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("UserManagerEntities")
          If conStringSetting IsNot Nothing Then
            ConfigurationManager.ConnectionStrings.Remove(conStringSetting)
          End If

          Dim providerName As String = "System.Data.EntityClient"

          Dim NewConnectionStringSetting As ConnectionStringSettings = New ConnectionStringSettings("UserManagerEntities", res, providerName)

          ConfigurationManager.ConnectionStrings.Add(NewConnectionStringSetting)
        Catch ex As Exception
          MessageBox.Show("#Error: Database connection could not be set" & vbCrLf & ex.Message)
        End Try
      End If
    Else
      MessageBox.Show("#Error [87710]: Database not found")
    End If

  End Sub

  Public Function GetDatabaseFile() As IO.FileInfo

    Dim ProgrammDirectory As New DirectoryInfo(DocumentPath())


    ' A sibling folder of the document directory is searched first, including subfolders. The
    ' application path is searched only when that gives no match.
    Dim MainDirectory As New DirectoryInfo(Path.Combine({ProgrammDirectory.Parent.FullName & "\F-SCANT3 Main"}))

    Dim files As New List(Of String)

    If MainDirectory.Exists Then
      files.AddRange(My.Computer.FileSystem.GetFiles(MainDirectory.FullName, FileIO.SearchOption.SearchAllSubDirectories, "UserManager*.sdf"))
    End If

    If files.Count = 0 Then
      Dim AppDirectory As New DirectoryInfo(AppPath())
      If AppDirectory.Exists Then
        files.AddRange(My.Computer.FileSystem.GetFiles(AppDirectory.FullName, FileIO.SearchOption.SearchAllSubDirectories, "UserManager*.sdf"))
      End If
    End If

    If files.Count > 0 Then
      ' With several matches, the first one listed wins. Nothing means no database was found.
      Return New IO.FileInfo(files(0))
    Else
      Return Nothing
    End If

  End Function

End Class 'ConnectionStringHelper
