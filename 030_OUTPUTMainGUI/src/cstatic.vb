' Holds the current language object. Every assignment to Language, even of the same object, raises
' LanguageClassChanged so listeners can rebind.
Imports TB_Language_Editor.TB.SystemMain.Language

Public Class cStatic
    Public Event LanguageClassChanged(NewLanguage As clsLanguage2011)

    Private cLanguage As clsLanguage2011
    Public Property Language As clsLanguage2011
        Set(value As clsLanguage2011)
            cLanguage = value
            RaiseEvent LanguageClassChanged(cLanguage)
        End Set
        Get
            Return cLanguage
        End Get
    End Property


End Class
