' Holds one translatable entry: its key, English text, translation, suggestion, note, author and
' edit stamps. Clone copies an entry, and Merge fills the gaps between two entries in both
' directions.
Namespace TB.SystemMain.Language
Public Class clsWordItem
    Property Key As String = String.Empty
    Property English As String = String.Empty
    Property Note As String = String.Empty
    Property TranslatedLanguage As String = String.Empty
    Property TranslatedSuggestion As String = String.Empty
    ''' <summary>
    ''' Author and last editor default to the machine name, and the edit date to the current UTC
    ''' time, when the item is constructed.
    ''' </summary>
    Property Autor As String = My.Computer.Name
    Property LastEditedBy As String = My.Computer.Name
    Property LastEditedDate As DateTime = DateTime.UtcNow
    Property Extra As String = String.Empty
    Property WordKind As WordKindEnum = WordKindEnum.Text
    ''' <summary>
    ''' The copy gets Autor, the texts, Key and WordKind. LastEditedBy and LastEditedDate are not
    ''' copied, so the copy holds its own construction defaults.
    ''' </summary>
    Function Clone() As clsWordItem
        Dim _New As New clsWordItem
        _New.Autor = Autor
        _New.English = English
        _New.Extra = Extra
        _New.Key = Key
        _New.Note = Note
        _New.TranslatedLanguage = TranslatedLanguage
        _New.TranslatedSuggestion = TranslatedSuggestion
        _New.WordKind = WordKind
        Return _New
    End Function

    ''' <summary>
    ''' Each text field that is empty on one side takes the other side's value, filling item first
    ''' and then this instance; Key, WordKind and the edit stamps are never touched. Returns True
    ''' when any field changed, e.g. this Note "x" with item Note "" sets item.Note and returns
    ''' True.
    ''' </summary>
    Function Merge(ByRef item As clsWordItem) As Boolean
        Dim _RetVal As Boolean = False

        If Not String.IsNullOrEmpty(English) And String.IsNullOrEmpty(item.English) Then
            item.English = English
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(TranslatedLanguage) And String.IsNullOrEmpty(item.TranslatedLanguage) Then
            item.TranslatedLanguage = TranslatedLanguage
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(TranslatedSuggestion) And String.IsNullOrEmpty(item.TranslatedSuggestion) Then
            item.TranslatedSuggestion = TranslatedSuggestion
            _RetVal = True
        End If

        If Not String.IsNullOrEmpty(Note) And String.IsNullOrEmpty(item.Note) Then
            item.Note = Note
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(Autor) And String.IsNullOrEmpty(item.Autor) Then
            item.Autor = Autor
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(Extra) And String.IsNullOrEmpty(item.Extra) Then
            item.Extra = Extra
            _RetVal = True
        End If

        ' Fields filled only on this side were already copied to item above, so these checks fire
        ' only where item alone had a value.
        If Not String.IsNullOrEmpty(item.English) And String.IsNullOrEmpty(English) Then
            English = item.English
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(item.TranslatedLanguage) And String.IsNullOrEmpty(TranslatedLanguage) Then
            TranslatedLanguage = item.TranslatedLanguage
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(item.TranslatedSuggestion) And String.IsNullOrEmpty(TranslatedSuggestion) Then
            TranslatedSuggestion = item.TranslatedSuggestion
            _RetVal = True
        End If

        If Not String.IsNullOrEmpty(item.Note) And String.IsNullOrEmpty(Note) Then
            Note = item.Note
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(item.Autor) And String.IsNullOrEmpty(Autor) Then
            Autor = item.Autor
            _RetVal = True
        End If
        If Not String.IsNullOrEmpty(item.Extra) And String.IsNullOrEmpty(Extra) Then
            Extra = item.Extra
            _RetVal = True
        End If

        Return _RetVal
    End Function
End Class
End Namespace
