Imports System.IO

Namespace TB.FileSystem
''' <summary>
''' File system helpers of the toolbox, shared by every part through MAINInterface.
''' </summary>
Public Module modFileSystem

    ''' <summary>Creates the folder with every missing parent folder.</summary>
    Public Sub CreateDirectories(ByVal Folder As DirectoryInfo)
        If Folder IsNot Nothing AndAlso Not Folder.Exists Then Directory.CreateDirectory(Folder.FullName)
    End Sub

    ''' <summary>
    ''' Reads Key from [Section] of an ini file ("Key=Value" lines; section and key compared without
    ''' case). A missing file, section or key gives DefaultValue.
    ''' </summary>
    Public Function IniFileReadSingleValue(ByVal FileName As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        If Not File.Exists(FileName) Then Return DefaultValue
        Dim InSection As Boolean = False
        For Each Line As String In File.ReadAllLines(FileName, System.Text.Encoding.Default)
            Dim L As String = Line.Trim
            If L.StartsWith("[") AndAlso L.EndsWith("]") Then
                InSection = String.Equals(L.Substring(1, L.Length - 2).Trim, Section, StringComparison.OrdinalIgnoreCase)
            ElseIf InSection AndAlso L.Contains("=") Then
                If String.Equals(L.Substring(0, L.IndexOf("=")).Trim, Key, StringComparison.OrdinalIgnoreCase) Then
                    Return L.Substring(L.IndexOf("=") + 1).Trim
                End If
            End If
        Next
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Writes Key=Value into [Section] of an ini file; creates the file, the section or the key
    ''' when missing, otherwise replaces the value in place.
    ''' </summary>
    Public Function IniFileModifyValue(ByVal FileName As String, ByVal Section As String, ByVal Key As String, ByVal Value As String) As Boolean
        Dim Lines As New List(Of String)
        If File.Exists(FileName) Then Lines.AddRange(File.ReadAllLines(FileName, System.Text.Encoding.Default))
        Dim SectionIndex As Integer = -1
        Dim InsertAt As Integer = -1
        For i As Integer = 0 To Lines.Count - 1
            Dim L As String = Lines(i).Trim
            If L.StartsWith("[") AndAlso L.EndsWith("]") Then
                If SectionIndex >= 0 Then Exit For
                If String.Equals(L.Substring(1, L.Length - 2).Trim, Section, StringComparison.OrdinalIgnoreCase) Then SectionIndex = i : InsertAt = i + 1
            ElseIf SectionIndex >= 0 Then
                If L.Contains("=") AndAlso String.Equals(L.Substring(0, L.IndexOf("=")).Trim, Key, StringComparison.OrdinalIgnoreCase) Then
                    Lines(i) = Key & "=" & Value
                    File.WriteAllLines(FileName, Lines, System.Text.Encoding.Default)
                    Return True
                End If
                If L.Length > 0 Then InsertAt = i + 1
            End If
        Next
        If SectionIndex < 0 Then
            Lines.Add("[" & Section & "]")
            InsertAt = Lines.Count
        End If
        Lines.Insert(InsertAt, Key & "=" & Value)
        File.WriteAllLines(FileName, Lines, System.Text.Encoding.Default)
        Return True
    End Function

    ''' <summary>
    ''' The file's full path, shortened in the middle with "..." until it fits MaxWidth pixels in
    ''' the given font (Nothing: the default control font).
    ''' </summary>
    Public Function TrimPath(ByVal Item As FileSystemInfo, ByVal Font As Font, ByVal MaxWidth As Integer) As String
        If Font Is Nothing Then Font = Control.DefaultFont
        Dim Text As String = Item.FullName
        If TextRenderer.MeasureText(Text, Font).Width <= MaxWidth Then Return Text
        Dim Head As Integer = Text.Length \ 2
        Dim Tail As Integer = Text.Length - Head
        Do While Head > 0 AndAlso Tail > 0
            Dim Candidate As String = Text.Substring(0, Head) & "..." & Text.Substring(Text.Length - Tail)
            If TextRenderer.MeasureText(Candidate, Font).Width <= MaxWidth Then Return Candidate
            If Head >= Tail Then Head -= 1 Else Tail -= 1
        Loop
        Return "..." & Item.Name
    End Function

    ''' <summary>The shell icon of a file as a bitmap.</summary>
    Public Function ImageFromAssociatedFile(ByVal Item As FileInfo) As Image
        Using ico As Icon = Icon.ExtractAssociatedIcon(Item.FullName)
            Return ico.ToBitmap
        End Using
    End Function

    ''' <summary>
    ''' Registers the file extension (".trm") for the current user so that opening such a file starts
    ''' the running program with the file as its argument.
    ''' </summary>
    Public Sub FileAssociationRegister(ByVal Extension As String)
        If Not Extension.StartsWith(".") Then Extension = "." & Extension
        Dim ExePath As String = Process.GetCurrentProcess().MainModule.FileName
        Dim ProgId As String = Path.GetFileNameWithoutExtension(ExePath) & Extension
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Classes\" & Extension)
            k.SetValue("", ProgId)
        End Using
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Classes\" & ProgId & "\shell\open\command")
            k.SetValue("", """" & ExePath & """ ""%1""")
        End Using
    End Sub

    ''' <summary>Where CreateShortCutFile puts a shortcut.</summary>
    Public Enum ShortCutEnum
        toStartMenuProgramsFolder = 0
        toDesktop = 1
    End Enum

    ''' <summary>
    ''' Replaces the folder keywords of setup texts. Each folder ends with "\":
    ''' %ProgramFiles%, %CurrentDirectory% (the program's folder, AppPath), %UserDocumentDirectory%
    ''' (the user's documents) and %UserAllDocumentDirectory% (the documents of all users).
    ''' Example: "%ProgramFiles%MyApp" gives "C:\Program Files\MyApp".
    ''' </summary>
    Public Function GetFileByKeyWordReplacer(ByVal Text As String) As String
        If Text Is Nothing Then Return Text
        Text = Text.Replace("%ProgramFiles%", WithBackslash(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)))
        Text = Text.Replace("%CurrentDirectory%", MAINInterface.TB.SystemMain.modSystem.AppPath())
        Text = Text.Replace("%UserDocumentDirectory%", WithBackslash(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)))
        Text = Text.Replace("%UserAllDocumentDirectory%", WithBackslash(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)))
        Return Text
    End Function

    Private Function WithBackslash(ByVal Folder As String) As String
        If Not Folder.EndsWith("\") Then Folder &= "\"
        Return Folder
    End Function

    ''' <summary>
    ''' Creates a Windows shortcut (.lnk, through the WScript.Shell object) to the file in the start
    ''' menu programs folder or on the desktop, of all users or of the current user. Name is the
    ''' shortcut's name (the file name without extension when empty). Returns the shortcut file.
    ''' </summary>
    Public Function CreateShortCutFile(ByVal Target As FileInfo, ByVal Name As String, ByVal Kind As ShortCutEnum, ByVal Description As String, ByVal AllUsers As Boolean) As FileInfo
        Dim Folder As Environment.SpecialFolder
        If Kind = ShortCutEnum.toDesktop Then
            Folder = If(AllUsers, Environment.SpecialFolder.CommonDesktopDirectory, Environment.SpecialFolder.DesktopDirectory)
        Else
            Folder = If(AllUsers, Environment.SpecialFolder.CommonPrograms, Environment.SpecialFolder.Programs)
        End If
        If String.IsNullOrEmpty(Name) Then Name = Path.GetFileNameWithoutExtension(Target.Name)
        Dim fiLink As New FileInfo(Path.Combine(Environment.GetFolderPath(Folder), Name & ".lnk"))
        Dim Shell As Object = CreateObject("WScript.Shell")
        Dim Link As Object = Shell.CreateShortcut(fiLink.FullName)
        Link.TargetPath = Target.FullName
        Link.WorkingDirectory = Target.DirectoryName
        Link.Description = If(Description, "")
        Link.IconLocation = Target.FullName & ",0"
        Link.Save()
        fiLink.Refresh()
        Return fiLink
    End Function

    Public Function CreateShortCutFile(ByVal Target As FileInfo, ByVal Name As String, ByVal Kind As ShortCutEnum, ByVal AllUsers As Boolean) As FileInfo
        Return CreateShortCutFile(Target, Name, Kind, "", AllUsers)
    End Function

    ''' <summary>The MD5 hash of the file's content as lower-case hex ("" when it can't be read).</summary>
    Public Function GetMD5Hash(ByVal fi As FileInfo) As String
        Try
            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create(), fs As FileStream = fi.OpenRead()
                Return BitConverter.ToString(md5.ComputeHash(fs)).Replace("-", "").ToLowerInvariant()
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes the text to the file (replacing it). With OverWrite False an existing file is only
    ''' replaced after the user agrees. Returns False for an empty name or a refusal.
    ''' </summary>
    Public Function SaveFile(ByVal FileName As String, ByVal NewData As String, Optional ByVal OverWrite As Boolean = True) As Boolean
        If FileName = "" Then Return False
        If OverWrite = False AndAlso File.Exists(FileName) Then
            If MsgBox("File already exists. Overwrite file?" & vbNewLine & FileName, MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False
        End If
        File.WriteAllText(FileName, NewData)
        Return True
    End Function

    ''' <summary>The whole text of a file (UTF-8 unless a byte order mark says otherwise); "" when it does not exist.</summary>
    Public Function LoadStringFromFile(ByVal FileName As String) As String
        If Not File.Exists(FileName) Then Return ""
        Using Reader As New StreamReader(FileName, System.Text.Encoding.UTF8, True)
            Return Reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>Packs the folder SourceFolder (with its subfolders) into the zip file ZipFileName, replacing that file.</summary>
    Public Sub ZipFile(ByVal SourceFolder As String, ByVal ZipFileName As String)
        If File.Exists(ZipFileName) Then File.Delete(ZipFileName)
        System.IO.Compression.ZipFile.CreateFromDirectory(SourceFolder, ZipFileName)
    End Sub

    ''' <summary>Unpacks the zip file ZipFileName into DestinationFolder; files already there are overwritten.</summary>
    Public Sub UnZip(ByVal ZipFileName As String, ByVal DestinationFolder As String)
        Dim Root As String = Path.GetFullPath(DestinationFolder)
        Using Archive = System.IO.Compression.ZipFile.OpenRead(ZipFileName)
            For Each Entry In Archive.Entries
                Dim Target As String = Path.GetFullPath(Path.Combine(Root, Entry.FullName.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar)))
                If String.IsNullOrEmpty(Entry.Name) Then
                    Directory.CreateDirectory(Target)
                Else
                    Directory.CreateDirectory(Path.GetDirectoryName(Target))
                    System.IO.Compression.ZipFileExtensions.ExtractToFile(Entry, Target, True)
                End If
            Next
        End Using
    End Sub

End Module
End Namespace
