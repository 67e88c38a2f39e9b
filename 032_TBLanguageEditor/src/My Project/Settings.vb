Namespace My

    ''' <summary>
    ''' The part's settings (application scope, overridable in the program's .config). The
    ''' translation services the editor was written for are retired; their addresses are settings
    ''' whose defaults point at this machine.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Translate request with an appId query (PageAutoTranslation without key.txt).</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/v2/Http.svc/Translate")>
        Public ReadOnly Property TranslatorUrl() As String
            Get
                Return CType(Me("TranslatorUrl"), String)
            End Get
        End Property

        ''' <summary>Base of the keyed service: "Translate()" (with key.txt) and "GetLanguagesForTranslation".</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/Bing/MicrosoftTranslator/")>
        Public ReadOnly Property TranslatorServiceUrl() As String
            Get
                Return CType(Me("TranslatorServiceUrl"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.TB_Language_Editor.My.MySettings
            Get
                Return Global.TB_Language_Editor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
