Namespace My

    ''' <summary>
    ''' My.Settings for the part's settings class MySettings (MySettings.vb, in the root namespace).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.AlteTro.MySettings
            Get
                Return Global.AlteTro.MySettings.Default
            End Get
        End Property
    End Module

    ''' <summary>My.MySettings.Default: the same settings instance as My.Settings.</summary>
    Friend NotInheritable Class MySettings
        Friend Shared ReadOnly Property [Default]() As Global.AlteTro.MySettings
            Get
                Return Global.AlteTro.MySettings.Default
            End Get
        End Property
    End Class

End Namespace
