' Imports semicolon-separated list files into a collection of SimpleDataViewModel items.
' ParseFromFile2000 reads the file into numbered data rows and also sets ListTitle and
' ListDescription from header rows. Load then turns each data row into an item with its positive
' frequencies and tags. Because parsing runs first, ListTitle is already known when the tags are
' added.
Imports System.IO
Imports FrequencyInterfaceLibrary
Imports INPUT___SimpleDatabase.TB.FileSystem.modFileSystem
Imports INPUT___SimpleDatabase.TB.Math

Public Class FileImportForOld

    Public ListTitle As String
    Public ListDescription As String

    Public Class File2000Info
        Public Index As Integer
        Public Title As String
        Public FrequenciesSemikolon As String
    End Class

    ''' <summary>
    ''' Returns True only if the whole file was processed. Any exception is swallowed and returns
    ''' False, and items added before the failure stay in the collection.
    ''' </summary>
    Public Function Load(fi As FileInfo, Items As ObjectModel.ObservableCollection(Of SimpleDataViewModel)) As Boolean
        If Items Is Nothing Then Items = New ObjectModel.ObservableCollection(Of SimpleDataViewModel)
        Dim Okay As Boolean
        Try
            Dim ScanItems = ParseFromFile2000(fi.FullName)

            For Each Item1 In ScanItems
                Dim ScanItem As File2000Info = Item1

                ' Titles are compared after trimming. A row whose title already exists is skipped,
                ' including a repeat within the same file, since new items are added as the loop
                ' runs.
                Dim ExistingItem = Items.Where(Function(it) it.Title.Trim = ScanItem.Title.Trim).FirstOrDefault
                If ExistingItem Is Nothing Then
                    Dim NewItem As New SimpleDataViewModel()
                    NewItem.Title = ScanItem.Title
                    ' FrequenciesSemikolon always ends with ";", so the split also yields a
                    ' trailing empty piece. Like any other piece, it is kept only if its converted
                    ' frequency is above zero.
                    For Each Frequency In ScanItem.FrequenciesSemikolon.Split(";")
                        Dim NewFreqeuncySet As New FrequencySet
                        NewFreqeuncySet.Frequency = kHzMhzToHz(Frequency)
                        If NewFreqeuncySet.Frequency > 0 Then
                            NewItem.FrequencyItems.Add(NewFreqeuncySet)
                        End If
                    Next

                    ' An item is added only if at least one frequency survived. It is tagged
                    ' "FILE", with the file name, and with ListTitle when a header set it.
                    If NewItem.FrequencyItems.Count > 0 Then
                        NewItem.AddTag("FILE")
                        NewItem.AddTag(fi.Name)
                        If Not String.IsNullOrEmpty(ListTitle) Then
                            NewItem.AddTag(ListTitle)
                        End If
                        Items.Add(NewItem)
                    End If
                End If

            Next

            Okay = True
        Catch ex As Exception
        End Try


        Return Okay
    End Function

    Private Function ParseFromFile2000(FileName As String) As List(Of File2000Info)
        Dim Lines As New List(Of File2000Info)
        Dim FileString As String = LoadStringFromFile(FileName)

        For Each zeile1 In FileString.Split(vbCrLf)

            Dim zeile As String = zeile1
            ' Lines of five characters or fewer are ignored as blank or too short.
            If Not String.IsNullOrEmpty(zeile) AndAlso zeile.Length > 5 Then
                Dim Index As Integer = -2
                Dim Title As String = ""
                Dim Frequency As String = ""

                ' Field 0 is the index, field 1 is the title, and all later fields are joined with
                ' ";". For example, "3;Name;728;880" gives Index 3, Title "Name" and "728;880;".
                For ipart = 0 To zeile.Split(";").Length - 1

                    If ipart = 0 Then
                        'Index bestimmen;

                        Index = CInt(myVal(zeile.Split(";")(ipart)))
                    ElseIf ipart = 1 Then
                        ''Titel festlegen;
                        Title = zeile.Split(";")(ipart)
                    Else
                        'Frequenzanteile hinzufügen,
                        ''An dieser stelle könnte auch irgendwas zwischen J : 0 0 0 0 ... stehen;

                        Frequency += zeile.Split(";")(ipart) & ";"

                    End If
                Next

                ' Positive indexes are data rows, and -1 marks a header row. The default of -2,
                ' zero and other negatives are discarded.
                If Index > 0 Then

                    Dim NextItem2000 As New File2000Info With {.Index = Index, .Title = Title, .FrequenciesSemikolon = Frequency}
                    Lines.Add(NextItem2000)
                ElseIf Index = -1 Then
                    'Kopfzeilen abspeichern 
                    If Title = "Title" Then
                        ' The header's remaining fields are joined with their semicolons removed.
                        ' The Replace call makes a single pass, so three spaces become two.
                        ListTitle = Frequency.Replace(";", "").Replace("  ", " ")
                    ElseIf Title = "Description" Then
                        ListDescription = Frequency.Replace(";", "").Replace("  ", " ")
                    End If
                End If
            End If


        Next


        Return Lines
    End Function

End Class
