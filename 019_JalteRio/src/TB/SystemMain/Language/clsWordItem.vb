' Holds one translation entry: a key with English text, translation, suggestion, note, author and
' extra fields. New entries start with empty strings, the machine name as author and editor, and
' the current UTC time. Clone copies the content fields but keeps the new instance's editor and
' date. Merge fills empty fields in both directions.
Namespace TB.SystemMain.Language

#Region "Wordsitem"

    Public Class clsWordItem

#Region "Properties"

        Public Property Key As String
        Public Property English As String
        Public Property Note As String
        Public Property TranslatedLanguage As String
        Public Property TranslatedSuggestion As String
        Public Property Autor As String
        Public Property LastEditedBy As String
        Public Property LastEditedDate As DateTime
        Public Property Extra As String
        ''' <summary>
        ''' Defaults to Text.
        ''' </summary>
        Public Property WordKind As WordKindEnum

#End Region

#Region "Constructor"

        Public Sub New()
            Me.Key = String.Empty
            Me.English = String.Empty
            Me.Note = String.Empty
            Me.TranslatedLanguage = String.Empty
            Me.TranslatedSuggestion = String.Empty
            ' The machine name, not a user name, is recorded.
            Me.Autor = My.Computer.Name
            Me.LastEditedBy = My.Computer.Name
            Me.Extra = String.Empty
            ' Stored in UTC.
            Me.LastEditedDate = Date.UtcNow
            Me.WordKind = WordKindEnum.Text
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' LastEditedBy and LastEditedDate are not copied. The clone gets the current machine name
        ''' and UTC time from its constructor.
        ''' </summary>
        Public Function Clone() As clsWordItem
            Dim tmp As New clsWordItem

            tmp.Autor = Autor
            tmp.English = English
            tmp.Extra = Extra
            tmp.Key = Key
            tmp.Note = Note
            tmp.TranslatedLanguage = TranslatedLanguage
            tmp.TranslatedSuggestion = TranslatedSuggestion
            tmp.WordKind = WordKind

            Return tmp
        End Function

        ''' <summary>
        ''' In a first pass, each of six fields is copied from Me into item where item's field is
        ''' empty; in a second pass, the other way round. Fields set on both sides are never
        ''' overwritten, and Key, WordKind and the edit fields are untouched. Returns True if any
        ''' field was copied. Example: Me.Note "a" and item.Note "" make item.Note "a" and return
        ''' True.
        ''' </summary>
        Public Function Merge(ByRef item As clsWordItem) As Boolean
            Dim ModiFied As Boolean = False

            If Not String.IsNullOrEmpty(Me.English) And
                String.IsNullOrEmpty(item.English) Then
                item.English = Me.English
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(Me.TranslatedLanguage) And
                String.IsNullOrEmpty(item.TranslatedLanguage) Then
                item.TranslatedLanguage = Me.TranslatedLanguage
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(Me.TranslatedSuggestion) And
                 String.IsNullOrEmpty(item.TranslatedSuggestion) Then
                item.TranslatedSuggestion = Me.TranslatedSuggestion
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(Me.Note) And
                String.IsNullOrEmpty(item.Note) Then
                item.Note = Me.Note
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(Me.Autor) And
                String.IsNullOrEmpty(item.Autor) Then
                item.Autor = Me.Autor
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(Me.Extra) And
                String.IsNullOrEmpty(item.Extra) Then
                item.Extra = Me.Extra
                ModiFied = True
            End If

            'Es könnte sein, dass es im anderen item weitere Datenbestände hat
            If Not String.IsNullOrEmpty(item.English) And
                String.IsNullOrEmpty(Me.English) Then
                Me.English = item.English
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(item.TranslatedLanguage) And
                String.IsNullOrEmpty(Me.TranslatedLanguage) Then
                Me.TranslatedLanguage = item.TranslatedLanguage
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(item.TranslatedSuggestion) And
                 String.IsNullOrEmpty(Me.TranslatedSuggestion) Then
                Me.TranslatedSuggestion = item.TranslatedSuggestion
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(item.Note) And
                String.IsNullOrEmpty(Me.Note) Then
                Me.Note = item.Note
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(item.Autor) And
                String.IsNullOrEmpty(Me.Autor) Then
                Me.Autor = item.Autor
                ModiFied = True
            End If
            If Not String.IsNullOrEmpty(item.Extra) And
                String.IsNullOrEmpty(Me.Extra) Then
                Me.Extra = item.Extra
                ModiFied = True
            End If

            Return ModiFied
        End Function

#End Region

    End Class

#End Region

End Namespace
