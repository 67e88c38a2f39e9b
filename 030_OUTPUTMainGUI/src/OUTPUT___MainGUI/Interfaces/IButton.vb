Namespace OUTPUT___MainGUI.Interfaces
    ''' <summary>
    ''' Implementers must be WPF elements, because the interface inherits IFrameworkInputElement.
    ''' </summary>
    Public Interface IButton
        Inherits System.Windows.IFrameworkInputElement
        Property TextUntranslated As String
        Property GroupName As String
        Property Color As System.Windows.Media.Color
        Property GuiInfoObject As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
        Property LanguageObject As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
        Property AdminEdit As Boolean
        Property FavoriteSelected As Boolean
        ''' <summary>Resets the value to the default value of the function</summary>
        Sub ResetValue()
        ''' <summary>Set the max width of the content container. Usable to simulate a WrapPanel</summary>
        ''' <param name="MaxWidth">Pass Double.NAN to use the width</param>
        Sub UpdateLayoutSize(MaxWidth As Double)
    End Interface
End Namespace

#If False Then ' InitializeEnum is built once, in 009 (MAINInterface.TB.Enumerations).
Namespace TB.Enumerations
    Module modEnumeration
        ''' <summary>
        ''' IsInitializing is 2, not between the other two states, so compare states for equality
        ''' and never by order.
        ''' </summary>
        Public Enum InitializeEnum As Byte
            NotInitialized = 0
            Initialized = 1
            IsInitializing = 2
        End Enum
    End Module
End Namespace
#End If
