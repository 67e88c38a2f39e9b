' Holds one language's word list, loaded from a file and identified by that file's name. Load
' resets WordCollection and reads either a semicolon-separated UTF-16 .lan file or a .resx file
' paired with an English .resx. It then copies the file's timestamps and raises Loaded. Save
' writes the list back as .lan through a temporary file, and SaveResx exports it as .resx. The
' GetWord overloads look words up by key, and the string overload loads the list on first use. Two
' instances are equal when their LanguageName matches.
Namespace TB.SystemMain.Language


    Public Class clsWordItems
        Public Event Loaded()

        ''' <summary>
        ''' Two Nothing operands are equal. For example, "de - German.lan" and "German.lan" both
        ''' yield "German", so those two instances compare equal.
        ''' </summary>
        Public Shared Operator <>(obj1 As clsWordItems, obj2 As clsWordItems) As Boolean
            If obj1 Is Nothing And obj2 IsNot Nothing Then
                Return True
            End If

            If obj1 IsNot Nothing And obj2 Is Nothing Then
                Return True
            End If

            If obj1 IsNot Nothing And obj2 IsNot Nothing Then
                If obj1.LanguageName <> obj2.LanguageName Then
                    Return True
                End If
            End If
            Return False
        End Operator

        ''' <summary>
        ''' Defined through &lt;&gt;, so the two operators can never disagree.
        ''' </summary>
        Public Shared Operator =(obj1 As clsWordItems, obj2 As clsWordItems) As Boolean
            Return Not (obj1 <> obj2)
        End Operator


        ''' <summary>
        ''' Stays Nothing until Load runs, and IsLoaded tests exactly that.
        ''' </summary>
        Public Property WordCollection As List(Of clsWordItem)
        Public Property Title As String
        Public Property File As IO.FileInfo
        Public Property LastWriteTime As DateTime
        Public Property CreateTime As DateTime

        Public ReadOnly Property LanguageName As String
            Get
                If File IsNot Nothing Then
                    Dim tmp As String = File.Name
                    ' From "de - German.lan" this gives "German". A name without " - " is kept
                    ' whole up to its extension; a name without a dot makes
                    ' Substring throw.
                    If tmp.Contains(" - ") Then tmp = tmp.Substring(tmp.IndexOf(" - ") + " - ".Length)
                    tmp = tmp.Substring(0, tmp.LastIndexOf("."))
                    Return tmp
                End If

                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Uses the last " - ", so "de - German.lan" gives "de" and "a - b - c.lan" gives "a - b".
        ''' A name without " - " is returned whole, extension included.
        ''' </summary>
        Public ReadOnly Property LanguageShortIndicator As String
            Get
                If File IsNot Nothing Then
                    Dim tmp As String = File.Name
                    If tmp.Contains(" - ") Then
                        tmp = tmp.Substring(0, tmp.LastIndexOf(" - "))
                    End If
                    Return tmp
                End If

                Return ""
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                If Me.WordCollection Is Nothing Then Return False Else Return True
            End Get
        End Property
        Public Sub Load()
            ' Refresh makes Exists and the timestamps read below reflect the disk now, not when
            ' the FileInfo was made.
            If File IsNot Nothing Then File.Refresh()
            ' The new list discards earlier items. A missing file still leaves an empty list, so
            ' IsLoaded becomes True.
            WordCollection = New List(Of clsWordItem)

            If File IsNot Nothing Then
                If File.Exists = True Then
                    ' Any extension other than .resx, in any case, is read as .lan.
                    If File.Extension.ToLower = ".resx" Then
                        LoadResx(File)
                    Else
                        LoadLan(File)
                    End If

                    ' A file yielding no items gets one blank item, so an existing file never
                    ' loads as empty.
                    If WordCollection.Count = 0 Then
                        WordCollection.Add(New clsWordItem())
                    End If
                End If
            End If

            If File IsNot Nothing Then
                Me.CreateTime = File.CreationTime
                Me.LastWriteTime = File.LastWriteTime
                Title = File.Name
            End If

            RaiseEvent Loaded()
        End Sub

        Private Sub LoadLan(fi As IO.FileInfo)
            Dim Header As String = ""

            Dim s As String

            Dim sr As New IO.StreamReader(File.FullName, System.Text.Encoding.Unicode)
            ' The header row that Save writes is skipped. Columns are matched to properties by
            ' position in reflection order, not by the header's names.
            Header = sr.ReadLine

            Do Until sr.EndOfStream = True
                s = sr.ReadLine
                ' sc is the column index and advances once per property, whether or not that
                ' property was set.
                Dim sc As Integer = 0
                Dim wi As New clsWordItem
                For Each pr In wi.GetType.GetProperties
                    Dim oldVal As Object = pr.GetValue(wi, Nothing)

                    Try
                        ' Lines with fewer columns than properties leave the remaining properties
                        ' at their defaults. Save ends every field with ";", so "k;e;" splits into
                        ' three parts, the last one empty.
                        If sc > s.Split(";").Length - 1 Then Exit Try
                        Dim NewVal As Object

                        Try
                            ' The property's current value is passed along with the column text.
                            ' Any conversion or SetValue failure is swallowed, and the property
                            ' keeps its default.
                            NewVal = MAINInterface.TB.Controls.modControls.StringToType(s.Split(";")(sc), oldVal)

                            If oldVal IsNot Nothing Then
                                If TypeOf (oldVal) Is DateTime Then
                                    ' A converted DateTime equal to the default value is replaced
                                    ' with the current UTC time.
                                    If CType(NewVal, DateTime) = Nothing Then
                                        NewVal = DateTime.UtcNow
                                    End If
                                End If
                            End If

                            pr.SetValue(wi, NewVal, Nothing)
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        ex = ex
                    End Try

                    sc += 1
                Next

                Dim WordItemOld As clsWordItem = Nothing
                ' A repeated key replaces the earlier item, and the newer item moves to the end of
                ' the list.
                If Me.GetWord(wi.Key, WordItemOld) = False Then
                    Me.WordCollection.Add(wi)
                Else
                    Me.WordCollection.Remove(WordItemOld)
                    Me.WordCollection.Add(wi)
                End If
            Loop
            sr.Close()

        End Sub

        Private Sub LoadResx(fi As IO.FileInfo)
            Dim fir As IO.FileInfo = fi
            Dim fiEn As IO.FileInfo = Nothing
            Dim fiBase As IO.FileInfo = Nothing

            ' The English source is picked by name: a file containing ".en." wins, otherwise a
            ' file with exactly one dot such as "Strings.resx", otherwise fi itself. If several
            ' files match, the last one in GetFiles order wins.
            For Each fic In fi.Directory.GetFiles("*.resx")
                If fic.Name.Contains(".en.") Then
                    fiEn = fic
                End If
                If fic.Name.Split(".").Length = 2 Then
                    fiBase = fic
                End If
            Next

            If fiBase IsNot Nothing Then fir = fiBase
            If fiEn IsNot Nothing Then fir = fiEn

            Dim RxEn As New Resources.ResXResourceReader(fir.FullName)
            Dim Rx As New Resources.ResXResourceReader(fi.FullName)
            ' Data nodes expose each entry's Comment. RxEn is left in plain mode, so its entries
            ' arrive as key and value pairs.
            Rx.UseResXDataNodes = True

            Dim istens As IDictionaryEnumerator = Rx.GetEnumerator
            While istens.MoveNext

                Dim ri As Resources.ResXDataNode = CType(istens.Value, Resources.ResXDataNode)
                Dim wi As New clsWordItem
                wi.Key = ri.Name
                wi.TranslatedLanguage = ri.GetValue(CType(Nothing, System.ComponentModel.Design.ITypeResolutionService))

                ' A resource comment counts as the English text. Otherwise the whole English file
                ' is scanned for each key, and the last matching entry wins.
                If (String.IsNullOrEmpty(ri.Comment) = False) Then
                    wi.English = ri.Comment
                Else
                    Dim itens As IDictionaryEnumerator = RxEn.GetEnumerator
                    While itens.MoveNext
                        Dim d As DictionaryEntry = itens.Current
                        If d.Key = wi.Key Then
                            wi.English = d.Value
                        End If
                    End While
                End If

                Dim WordItemOld As clsWordItem = Nothing
                If Me.GetWord(wi.Key, WordItemOld) = False Then
                    Me.WordCollection.Add(wi)
                Else
                    Me.WordCollection.Remove(WordItemOld)
                    Me.WordCollection.Add(wi)
                End If
            End While
            Try
                Rx.Close()
            Catch ex As Exception
            End Try
            Try
                RxEn.Close()
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Save()
            ' The list is written to a ".tmp" file beside the target and moved over the original
            ' only after writing finishes. If the old file cannot be deleted, an IOException is
            ' raised and the temporary file remains.
            MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(File.Directory)

            Dim fi As New IO.FileInfo(File.FullName + ".tmp")
            Dim sw As New IO.StreamWriter(fi.FullName, False, System.Text.Encoding.Unicode)
            Try

            ' When nothing was loaded, Load runs for its side effects and the list is then
            ' emptied, so only the header row is written.
            If Me.IsLoaded = False Then
                Me.Load()
                Me.WordCollection.Clear()
            End If

            Dim sb As System.Text.StringBuilder
            sb = New System.Text.StringBuilder

            ' The header and the rows use the same GetProperties order that LoadLan reads
            ' positionally, so any change to clsWordItem's properties affects both.
            For Each p In GetType(clsWordItem).GetProperties
                sb.Append(p.Name + ";")
            Next
            sw.WriteLine(sb.ToString)

            For Each wi In Me.WordCollection
                sb = New System.Text.StringBuilder
                For Each p In wi.GetType.GetProperties
                    Dim tmp As String = MAINInterface.TB.Controls.modControls.TypeToString(p.GetValue(wi, Nothing))
                    ' Nothing is written as an empty field, so every row has one field per
                    ' property.
                    If tmp Is Nothing Then
                        tmp = String.Empty
                    End If
                    sb.Append(tmp + ";")
                Next
                sw.WriteLine(sb.ToString)
            Next

            Finally
                sw.Close()
            End Try

            File.Refresh()
            If File.Exists = True Then
                Try
                    Me.File.Delete()
                Catch ex As Exception
                    Throw New IO.IOException("Could not delete file: " + ex.Message)
                End Try
            End If
            fi.MoveTo(File.FullName)

        End Sub
        Public Sub SaveResx()
            ' "de - German.lan" is exported as "resx\de - German.resx" under the same directory.
            Dim fiResx As New IO.FileInfo(IO.Path.Combine(IO.Path.Combine(File.Directory.FullName, "resx"), IO.Path.GetFileNameWithoutExtension(File.Name) + ".resx"))
            MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(fiResx.Directory)

            Dim RxOut As New Resources.ResXResourceWriter(fiResx.FullName)

            For Each wi In Me.WordCollection
                ' Empty keys are skipped before trimming. The key is then passed through
                ' TrimToChars with letters, digits, space, hyphen and underscore.
                If Not String.IsNullOrEmpty(wi.Key) Then
                    Dim Value As String = wi.TranslatedSuggestion
                    Dim Key As String = wi.Key
                    Key = MAINInterface.TB.String.modString.TrimToChars(Key, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789 -_".ToCharArray)

                    ' As in the string GetWord, a non-empty TranslatedLanguage takes priority over
                    ' TranslatedSuggestion.
                    If Not String.IsNullOrEmpty(wi.TranslatedLanguage) Then
                        Value = wi.TranslatedLanguage
                    End If

                    Dim rdn As New Resources.ResXDataNode(Key, Value)
                    ' The English text is stored as the node comment, which LoadResx reads back as
                    ' English.
                    rdn.Comment = wi.English
                    RxOut.AddResource(rdn)
                End If
            Next

            RxOut.Generate()
            RxOut.Close()

        End Sub

        Sub New()
            ' These placeholders are replaced by the file's times when Load finds a file.
            Me.CreateTime = DateTime.Now
            Me.LastWriteTime = DateTime.Now
        End Sub

        Public Function GetWord(ByVal Key As String, ByRef Value As clsWordItem) As Boolean
            Try
                ' This is a linear scan that returns the first item with the key. Value is left
                ' unchanged when nothing matches. Any exception, such as WordCollection being
                ' Nothing, gives False.
                For Each wi As clsWordItem In Me.WordCollection
                    If wi.Key = Key Then
                        Value = wi
                        Return True
                    End If
                Next
            Catch ex As Exception
            End Try

            Return False
        End Function
        ''' <summary>True when the key is present (ReadKeysFromRegisteredControls asks this).</summary>
        Public Function GetWord(ByVal Key As String) As Boolean
            ' A throwaway Nothing is passed as the ByRef target, so only the Boolean result is
            ' returned.
            Return Me.GetWord(Key, CType(Nothing, clsWordItem))
        End Function
        Public Function GetWord(ByVal Key As String, ByRef Value As String) As Boolean
            Dim WordItem As clsWordItem = Nothing

            ' The list is loaded on the first lookup. A missing file still counts as loaded, with
            ' an empty list.
            If Not Me.IsLoaded Then Me.Load()
            If Me.IsLoaded Then
                If Me.GetWord(Key, WordItem) Then
                    If Not String.IsNullOrEmpty(WordItem.TranslatedLanguage) Then
                        Value = WordItem.TranslatedLanguage
                    Else
                        Value = WordItem.TranslatedSuggestion
                    End If


                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Appends the full path when a file is set, otherwise the language name, which is then
        ''' empty.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Result As String
            Result = MyBase.ToString

            If File IsNot Nothing Then
                Result = Result + " [" + File.FullName + "]"
            Else
                Result = Result + " [" + Me.LanguageName + "]"
            End If

            Return Result
        End Function

    End Class
End Namespace
