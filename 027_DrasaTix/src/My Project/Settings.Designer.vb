Option Strict On
Option Explicit On

' My.Settings for this part: the settings class itself is MySettings (MySettings.Designer.vb, root
' namespace); the windows reach it as My.Settings, the plugin as MySettings.Default, one instance.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.DrasaTix.MySettings
            Get
                Return Global.DrasaTix.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
