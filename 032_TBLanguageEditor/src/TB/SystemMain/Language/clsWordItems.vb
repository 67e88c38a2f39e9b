' Represents one language file as a list of clsWordItem entries keyed by Key. Load reads either a
' .resx file or a semicolon-separated UTF-16 .lan file; in both cases a later entry with the same
' key replaces an earlier one, and Loaded is raised at the end. Save writes the list back as .lan
' with one column per clsWordItem property, in the order reflection returns them, which is the
' order LoadLan assigns them on read. SaveResx exports the list as a .resx file, and the string
' GetWord loads the list on its first lookup. Two instances compare equal when their LanguageName
' values match.
Namespace TB.SystemMain.Language
Public Class clsWordItems
    Event Loaded()


    ''' <summary>
    ''' Both Nothing gives False, since result keeps its default; exactly one Nothing gives True.
    ''' Otherwise only LanguageName is compared, so instances for different files with the same
    ''' language name count as equal.
    ''' </summary>
    Public Shared Operator <>(ByVal obj1 As clsWordItems,
                          ByVal obj2 As clsWordItems) As Boolean

        Dim result As Boolean

        If obj1 Is Nothing And Not obj2 Is Nothing Then
            result = True
        ElseIf Not obj1 Is Nothing And obj2 Is Nothing Then
            result = True
        ElseIf Not obj1 Is Nothing And Not obj2 Is Nothing Then
            If obj1.LanguageName <> obj2.LanguageName Then
                result = True
            End If
        End If

        Return result

    End Operator
    ''' <summary>
    ''' Defined through &lt;&gt; so the two operators always agree.
    ''' </summary>
    Public Shared Operator =(ByVal obj1 As clsWordItems,
                          ByVal obj2 As clsWordItems) As Boolean

        Return Not (obj1 <> obj2)

    End Operator

    Property WordCollection As List(Of clsWordItem)
    Property Title As String
    Property File As IO.FileInfo
    Property LastWriteTime As DateTime
    Property CreateTime As DateTime
    ''' <summary>
    ''' Text between the first " - " and the last dot, e.g. "de - German.lan" gives "German";
    ''' without " - " the name up to the last dot ("english.lan" gives "english").
    ''' </summary>
    ReadOnly Property LanguageName As String
        Get
            If File IsNot Nothing Then
                Dim _Name As String = File.Name
                If _Name.Contains(" - ") Then _Name = _Name.Substring(_Name.IndexOf(" - ") + " - ".Length)
                _Name = _Name.Substring(0, _Name.LastIndexOf("."))
                Return _Name
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the part of the file name before the last " - ", e.g. "de - German.lan" gives "de".
    ''' Without " - " the whole name, extension included, is returned, and "" when File is Nothing.
    ''' </summary>
    ReadOnly Property LanguageShortIndicator As String
        Get
            If File IsNot Nothing Then
                Dim _Name As String = File.Name
                If _Name.Contains(" - ") = True Then
                    _Name = _Name.Substring(0, _Name.LastIndexOf(" - "))
                End If
                Return _Name
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' True after any Load, even when the file does not exist, because Load always assigns a new
    ''' list.
    ''' </summary>
    ReadOnly Property IsLoaded As Boolean
        Get
            Return WordCollection IsNot Nothing
        End Get
    End Property

    Sub Load()
        If File IsNot Nothing Then
            ' Refresh updates the cached Exists flag and timestamps so they describe the file as
            ' it is now.
            File.Refresh()
        End If
        Me.WordCollection = New List(Of clsWordItem)

        If File IsNot Nothing AndAlso File.Exists Then
            If File.Extension.ToLower = ".resx" Then
                LoadResx(File)
            Else
                LoadLan(File)
            End If

            ' An existing file that yields no entries still gets one empty item, so the list is
            ' never empty after a file is loaded.
            If WordCollection.Count = 0 Then
                WordCollection.Add(New clsWordItem())
            End If

        End If

        ' Without a file, the timestamps set by the constructor stay.
        If File IsNot Nothing Then
            CreateTime = File.CreationTime
            LastWriteTime = File.LastWriteTime
            Title = File.Name
        End If

        RaiseEvent Loaded()
    End Sub
    Private Sub LoadLan(ByVal fi As IO.FileInfo)
        Dim _Line As String = ""
        Dim reader As New IO.StreamReader(Me.File.FullName, System.Text.Encoding.Unicode)
        ' The first line is the header of property names written by Save and is skipped.
        _Line = reader.ReadLine
        Dim _Item As clsWordItem
        Do
            If reader.EndOfStream Then Exit Do
            _Line = reader.ReadLine
            Dim i As Integer = 0
            _Item = New clsWordItem
            ' Fields are matched to properties by position: field i goes to the i-th property from
            ' GetProperties, and properties beyond the last field keep their defaults.
            Dim _Properties = _Item.GetType.GetProperties
            For Each pi In _Properties
                Dim _Value = pi.GetValue(_Item, Nothing)
                Try
                    If i <= _Line.Split(";").Length - 1 Then
                        Try
                            ' The property's current default value tells StringToType which type
                            ' to produce; a conversion error leaves the default in place.
                            Dim _Itm = MAINInterface.TB.Controls.modControls.StringToType(_Line.Split(";")(i), _Value)
                            If _Value IsNot Nothing Then
                                ' A date read back as Date.MinValue is replaced by the current UTC
                                ' time.
                                If TypeOf (_Value) Is DateTime AndAlso CDate(_Itm) = Date.MinValue Then _Itm = DateTime.UtcNow
                            End If
                            pi.SetValue(_Item, _Itm, Nothing)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                End Try
                i += 1
            Next
            Dim _OldItem As clsWordItem = Nothing
            ' A repeated key removes the earlier item and appends the new one, so the last line
            ' for a key wins and moves to the end.
            If GetWord(_Item.Key, _OldItem) = False Then
                WordCollection.Add(_Item)
            Else
                WordCollection.Remove(_OldItem)
                WordCollection.Add(_Item)
            End If
        Loop
        reader.Close()
    End Sub
    Private Sub LoadResx(ByVal fi As IO.FileInfo)
        Dim ResxFile As IO.FileInfo = fi
        Dim EnglishFileInfo As IO.FileInfo = Nothing
        Dim MainFileInfo As IO.FileInfo = Nothing
        ' Looks among the resx files in the same folder for one whose name contains ".en.", which
        ' then supplies English texts; when no candidate is chosen, ResxFile stays the loaded file
        ' itself.
        For Each _Info In fi.Directory.GetFiles("*.resx")
            If _Info.Name.Contains(".en.") Then
                EnglishFileInfo = _Info
            End If
            If _Info.Name.Split(".").Length = 1 Then
                MainFileInfo = _Info
            End If
        Next
        If Not MainFileInfo Is Nothing Then ResxFile = MainFileInfo
        If Not EnglishFileInfo Is Nothing Then ResxFile = EnglishFileInfo

        Dim _EnglishValues As Dictionary(Of String, String) = Nothing
        Dim _Item As clsWordItem
        ' Each resource becomes an item whose translation is the resource value; the comment, when
        ' present, is taken as the English text.
        For Each _Entry In ReadResxStrings(fi)
            _Item = New clsWordItem
            _Item.Key = _Entry(0)
            _Item.TranslatedLanguage = _Entry(1)
            If Not String.IsNullOrEmpty(_Entry(2)) Then
                _Item.English = _Entry(2)
            Else
                ' The English file is read at most once, and only when an entry lacks a comment.
                ' For example, key "Save" with no comment takes the value of "Save" in the English
                ' file, and stays without English when that key is missing there.
                If _EnglishValues Is Nothing Then
                    _EnglishValues = New Dictionary(Of String, String)
                    For Each _EnglishEntry In ReadResxStrings(ResxFile)
                        _EnglishValues(_EnglishEntry(0)) = _EnglishEntry(1)
                    Next
                End If
                Dim _English As String = Nothing
                If _EnglishValues.TryGetValue(_Item.Key, _English) Then
                    _Item.English = _English
                End If
            End If
            Dim _OldItem As clsWordItem = Nothing
            If GetWord(_Item.Key, _OldItem) = False Then
                WordCollection.Add(_Item)
            Else
                WordCollection.Remove(_OldItem)
                WordCollection.Add(_Item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns {name, value, comment} triples for the string resources in a resx file; a missing
    ''' value or comment is read as empty.
    ''' </summary>
    Private Shared Function ReadResxStrings(ByVal fi As IO.FileInfo) As List(Of String())
        Dim _Entries As New List(Of String())
        Dim _Settings As New System.Xml.XmlReaderSettings
        ' DTD processing is ignored and no resolver is set, so no external resources are fetched
        ' while the document loads.
        _Settings.DtdProcessing = System.Xml.DtdProcessing.Ignore
        _Settings.XmlResolver = Nothing
        Dim _Doc As New System.Xml.XmlDocument
        _Doc.XmlResolver = Nothing
        Using _Reader = System.Xml.XmlReader.Create(fi.FullName, _Settings)
            _Doc.Load(_Reader)
        End Using
        For Each _Node As System.Xml.XmlNode In _Doc.SelectNodes("/root/data")
            Dim _Element = TryCast(_Node, System.Xml.XmlElement)
            If _Element Is Nothing Then Continue For
            ' Entries carrying a mimetype are skipped. A type attribute is accepted only when its
            ' first comma-separated part is System.String, e.g. "System.String, mscorlib" passes.
            If Not String.IsNullOrEmpty(_Element.GetAttribute("mimetype")) Then Continue For
            Dim _TypeName As String = _Element.GetAttribute("type")
            If Not String.IsNullOrEmpty(_TypeName) AndAlso _TypeName.Split(","c)(0).Trim() <> "System.String" Then Continue For
            Dim _ValueNode = _Element.SelectSingleNode("value")
            Dim _CommentNode = _Element.SelectSingleNode("comment")
            Dim _Value As String = If(_ValueNode Is Nothing, String.Empty, _ValueNode.InnerText)
            Dim _Comment As String = If(_CommentNode Is Nothing, String.Empty, _CommentNode.InnerText)
            _Entries.Add(New String() {_Element.GetAttribute("name"), _Value, _Comment})
        Next
        Return _Entries
    End Function

    Sub Save()
        ' A language read from .resx is saved as the .lan beside it; the .resx stays as it is.
        If Me.File.Extension.ToLower = ".resx" Then Me.File = New IO.FileInfo(IO.Path.ChangeExtension(Me.File.FullName, ".lan"))
        MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(Me.File.Directory)
        ' Writes to a ".tmp" file beside the target first, so the existing file stays complete
        ' until the new content is fully written.
        Dim _TempFile As New IO.FileInfo(Me.File.FullName & ".tmp")
        Dim writer As New IO.StreamWriter(_TempFile.FullName, False, System.Text.Encoding.Unicode)
        ' When nothing has been loaded, Load creates the list and Clear empties it, so only the
        ' header line is written.
        If Not IsLoaded Then
            Load()
            WordCollection.Clear()
        End If
        Dim _Line As New System.Text.StringBuilder
        Dim _Item As clsWordItem
        ' The header line holds each property name followed by ";", which gives the column order
        ' LoadLan relies on.
        For Each pi In GetType(clsWordItem).GetProperties()
            _Line.Append(pi.Name & ";")
        Next
        writer.WriteLine(_Line.ToString)
        For Each _Item In WordCollection
            _Line = New System.Text.StringBuilder
            For Each pi In _Item.GetType.GetProperties
                Dim _Value = pi.GetValue(_Item, Nothing)
                Dim _StringValue As String = MAINInterface.TB.Controls.modControls.TypeToString(_Value)
                If _StringValue Is Nothing Then _StringValue = String.Empty
                _Line.Append(_StringValue & ";")
            Next
            writer.WriteLine(_Line.ToString)
        Next
        writer.Close()

        ' A failed delete is rethrown as IOException and leaves the .tmp file in place; otherwise
        ' the temp file is moved to the target name.
        If Me.File.Exists Then
            Try
                Me.File.Delete()
            Catch ex As Exception
                Throw New IO.IOException("Could not delete file: " & ex.Message)
            End Try
        End If
        _TempFile.MoveTo(Me.File.FullName)
    End Sub

    Sub SaveResx()
        ' The target is a "resx" subfolder of the language file's folder, keeping the same base
        ' name, e.g. "de - German.lan" becomes "resx\de - German.resx".
        Dim _File As New IO.FileInfo(IO.Path.Combine(IO.Path.Combine(File.Directory.FullName, "resx"), IO.Path.GetFileNameWithoutExtension(Me.File.Name) & ".resx"))
        MAINInterface.TB.FileSystem.modFileSystem.CreateDirectories(_File.Directory)
        Dim resx As New Resources.ResXResourceWriter(_File.FullName)

        For Each _Item In WordCollection
            If Not String.IsNullOrEmpty(_Item.Key) Then
                Dim _TranslatedString As String = _Item.TranslatedSuggestion
                Dim _ResourceName = _Item.Key
                ' The key is passed through TrimToChars with letters, digits, space, hyphen and
                ' underscore before it becomes the resource name.
                _ResourceName = MAINInterface.TB.String.modString.TrimToChars(_ResourceName, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789 -_".ToCharArray)

                ' The translation is used when present, otherwise the suggestion, which may itself
                ' be empty; the English text goes into the resource comment.
                If Not String.IsNullOrEmpty(_Item.TranslatedLanguage) Then
                    _TranslatedString = _Item.TranslatedLanguage
                End If

                Dim resxdatanode As New System.Resources.ResXDataNode(_ResourceName, _TranslatedString)
                resxdatanode.Comment = _Item.English
                resx.AddResource(resxdatanode)
            End If
        Next
        resx.Generate()
        resx.Close()
    End Sub

    Sub New()
        ' Local times serve until Load copies the file's own timestamps.
        Me.CreateTime = Date.Now
        Me.LastWriteTime = Date.Now
    End Sub

    ''' <summary>
    ''' Linear search that returns the first item with an equal Key; Value is left unchanged when
    ''' none matches. WordCollection must already be set, because For Each over Nothing throws.
    ''' </summary>
    Function GetWord(ByVal Key As String,
                     ByRef Value As clsWordItem) As Boolean

        Dim _RetVal As Boolean = False

        For Each _Item In WordCollection
            If _Item.Key = Key Then
                Value = _Item
                _RetVal = True
                Exit For
            End If
        Next

        Return _RetVal

    End Function
    ''' <summary>
    ''' Loads on first use; returns the translation, else the suggestion, else English; False when
    ''' all three are empty.
    ''' </summary>
    Function GetWord(ByVal Key As String,
                     ByRef Value As String) As Boolean

        Dim _RetVal As Boolean = False

        Dim _Item As clsWordItem = Nothing
        ' Value keeps its incoming content whenever the result is False.
        If IsLoaded = False Then Load()
        If IsLoaded Then
            _RetVal = GetWord(Key, _Item)

            If _RetVal Then
                If Not String.IsNullOrEmpty(_Item.TranslatedLanguage) Then
                    Value = _Item.TranslatedLanguage
                ElseIf Not String.IsNullOrEmpty(_Item.TranslatedSuggestion) Then
                    Value = _Item.TranslatedSuggestion
                ElseIf Not String.IsNullOrEmpty(_Item.English) Then
                    Value = _Item.English
                Else
                    _RetVal = False
                End If
            End If
        End If

        Return _RetVal

    End Function

    ''' <summary>
    ''' Appends the file path, or, without a file, the language name, which is then "", giving
    ''' "TB.SystemMain.Language.clsWordItems []".
    ''' </summary>
    Overrides Function ToString() As String
        Dim _RetVal As String = MyBase.ToString
        If Me.File IsNot Nothing Then
            _RetVal &= " [" & Me.File.FullName & "]"
        Else
            _RetVal &= " [" & Me.LanguageName & "]"
        End If

        Return _RetVal
    End Function
End Class
End Namespace
