' Declares the word kinds and the contract of a language service: listing and creating languages,
' reading and writing words by key, and raising events when keys are gathered or the selected
' language changes.
Imports System.IO
Imports TB_Language_Editor.TB.SystemMain.Language.LanguageComponent
Imports TB_Language_Editor.TB.FileSystem

Namespace TB.SystemMain.Language

    ''' <summary>
    ''' None is 0, so an unset field of this type reads as None.
    ''' </summary>
    Public Enum WordKindEnum As Integer
        None = 0
        Text = 1
        Image = 2
    End Enum


    Public Interface ILanguage
        Inherits IDisposable

        Function GetAvailableLanguages() As List(Of clsWordItems)
        Function CreateNewLanguage(LanguageShortIndicator As String, LanguageName As String) As FileInfo
        Function GetWord(Key As String) As String
        ''' <summary>
        ''' CreateIfNotAvailable decides whether a missing key is added while looking it up.
        ''' </summary>
        Function GetWord(Key As String, ByRef Result As String, CreateIfNotAvailable As Boolean) As Boolean
        ''' <summary>
        ''' Without creating the key; Result keeps its value when the key is missing.
        ''' </summary>
        Function GetWord(Key As String, ByRef Result As String) As Boolean
        Function SetWord(Key As String, Value As String) As Boolean
        Sub ReadKeysFromRegisteredControls()


        ''' <summary>
        ''' KeyList is passed ByRef, so a handler may replace the list itself, not only add to it.
        ''' </summary>
        Event ReadKeys(ByRef KeyList As List(Of String))
        Event LangageChanged(NewLanguage As clsWordItems)

        Property SelectedLanguageItem As clsWordItems
        Property AutoLoad As Boolean
        Property DataBaseFolder As String
        Property IniFileName As String
        Property AutoSave As Boolean
    End Interface

End Namespace
