Namespace My

    ''' <summary>
    ''' The toolbox's settings (application scope, overridable in the program's .config): the
    ''' addresses of the web services modWeb reads, whose defaults point at this machine.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Base of the user name and browser pages (ReadExternalUserName, ReadBrowser).</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/")>
        Public ReadOnly Property WebInfoUrl() As String
            Get
                Return CType(Me("WebInfoUrl"), String)
            End Get
        End Property

        ''' <summary>Base of the external IP page (ReadExternalIp).</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/")>
        Public ReadOnly Property IpServiceUrl() As String
            Get
                Return CType(Me("IpServiceUrl"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.MAINInterface.My.MySettings
            Get
                Return Global.MAINInterface.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
