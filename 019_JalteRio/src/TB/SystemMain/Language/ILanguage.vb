Namespace TB.SystemMain.Language

    ''' <summary>
    ''' Kind of a clsWordItem; None = 0 is the value an unset field holds.
    ''' </summary>
    Public Enum WordKindEnum As Integer
        None = 0
        Text = 1
        Image = 2
    End Enum

    ''' <summary>
    ''' The language contract clsLanguage2011 implements (the members it names in its Implements
    ''' clauses; the interface keeps its own spelling LangageChanged).
    ''' </summary>
    Public Interface ILanguage
        Inherits IDisposable

        Function GetWord(Key As String) As String
        Function GetWord(Key As String, ByRef Result As String, CreateIfNotAvailable As Boolean) As Boolean
        Function SetWord(Key As String, Value As String) As Boolean
        Sub ReadKeysFromRegisteredControls()

        Event ReadKeys(ByRef KeyList As List(Of String))
        Event LangageChanged(NewLanguage As clsWordItems)
    End Interface

End Namespace
