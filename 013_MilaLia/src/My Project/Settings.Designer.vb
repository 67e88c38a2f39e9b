Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' User settings of the wizard: the title of the script played last, selected again when the
    ''' script list loads.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastUsedScriptTitle() As String
            Get
                Return CType(Me("LastUsedScriptTitle"), String)
            End Get
            Set(value As String)
                Me("LastUsedScriptTitle") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.MilaLia.My.MySettings
            Get
                Return Global.MilaLia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
