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
        Return Icon.ExtractAssociatedIcon(Item.FullName).ToBitmap
    End Function

End Module
End Namespace
