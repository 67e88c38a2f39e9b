' Contract for toolbar buttons, which are WPF input elements; MainWindow sets group, colour,
' language, untranslated text, gui object and admin flag before adding one.
Imports MAINInterface.TB.Projects.PluginManager
Imports TB_Language_Editor.TB.SystemMain.Language
Public Interface IButton
    Inherits System.Windows.IFrameworkInputElement

    Property TextUntranslated As String
    Property GroupName As String
    Property Color As System.Windows.Media.Color

    Property GuiInfoObject As clsGuiInfo
    Property LanguageObject As clsLanguage2011
    Property AdminEdit As Boolean
    Sub ResetValue()


End Interface
