'------------------------------------------------------------------------------
' The part's own settings (My.Settings / My.MySettings.Default), written in the form the settings
' designer produces. LastFileboxIndex: the filter index last chosen in the save dialog (1 CSV,
' 2 plasma tube, 3 Quantum Harmony).
'------------------------------------------------------------------------------

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property LastFileboxIndex() As Integer
            Get
                Return CType(Me("LastFileboxIndex"), Integer)
            End Get
            Set(value As Integer)
                Me("LastFileboxIndex") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.OUTPUT___FileIo.My.MySettings
            Get
                Return Global.OUTPUT___FileIo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
