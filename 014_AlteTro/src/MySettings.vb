' Holds the application's per-user settings on top of ApplicationSettingsBase: window placement,
' remembered load and save paths, a splitter distance, the selected plugin tab, a clean-shutdown
' flag, a time value and two server addresses. Callers go through the shared Default instance.
' Each getter reads the base class's named value and converts it to the property's type, and each
' setter stores the value back under the same name. Where a DefaultSettingValue is declared, its
' text is converted to the property type and used until a user value exists. Changes stay in
' memory until the base class's Save is called.
Imports System
Imports System.Configuration
Imports System.Runtime.CompilerServices

<Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "14.0.0.0")>
<Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
Partial Friend NotInheritable Class MySettings
    Inherits System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the one shared instance so several threads can use it. The instance is
    ''' created when the class is first used, so every caller reads and writes the same values.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property


    ''' <summary>
    ''' LastStart is the only setting here with no DefaultSettingValue attribute.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    Public Property LastStart() As Date
        Get
            ' The key string must equal the property name, because the base class registers each
            ' setting under its property's name. Renaming one without the other breaks the lookup,
            ' and this holds for every property below.
            Return CDate(Me.Item("LastStart"))
        End Get
        Set(value As Date)
            Me.Item("LastStart") = value
        End Set
    End Property


    ''' <summary>
    ''' This and the other Init* path settings default to an empty string, which they return until a
    ''' path has been stored.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitDirectoryLoad() As String
        Get
            Return CStr(Item("InitDirectoryLoad"))
        End Get
        Set(value As String)
            Item("InitDirectoryLoad") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitDirectorySave() As String
        Get
            Return CStr(Item("InitDirectorySave"))
        End Get
        Set(value As String)
            Item("InitDirectorySave") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitFileLoad() As String
        Get
            Return CStr(Item("InitFileLoad"))
        End Get
        Set(value As String)
            Item("InitFileLoad") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitFileSave() As String
        Get
            Return CStr(Item("InitFileSave"))
        End Get
        Set(value As String)
            Item("InitFileSave") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("0")>
    Public Property DistanceForSplitter() As Double
        Get
            Return CDbl(Item("DistanceForSplitter"))
        End Get
        Set(value As Double)
            Item("DistanceForSplitter") = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to -1, which is not a valid zero-based index.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("-1")>
    Public Property PluginTab() As Integer
        Get
            Return CInt(Item("PluginTab"))
        End Get
        Set(value As Integer)
            Item("PluginTab") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitFileReplacerLoad() As String
        Get
            Return CStr(Item("InitFileReplacerLoad"))
        End Get
        Set(value As String)
            Item("InitFileReplacerLoad") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitFileReplacerSave() As String
        Get
            Return CStr(Item("InitFileReplacerSave"))
        End Get
        Set(value As String)
            Item("InitFileReplacerSave") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitFileLoadAll() As String
        Get
            Return CStr(Item("InitFileLoadAll"))
        End Get
        Set(value As String)
            Item("InitFileLoadAll") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitFileSaveAll() As String
        Get
            Return CStr(Item("InitFileSaveAll"))
        End Get
        Set(value As String)
            Item("InitFileSaveAll") = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so the flag reads True when nothing has been saved for the user yet.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("True")>
    Public Property ApplicationClosedSuccessfully() As Boolean
        Get
            Return CBool(Item("ApplicationClosedSuccessfully"))
        End Get
        Set(value As Boolean)
            Item("ApplicationClosedSuccessfully") = value
        End Set
    End Property

    ''' <summary>
    ''' When no value has been stored, the default text "0" is converted through CLng to 0.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("0")>
    Public Property LastUtcValue() As Long
        Get
            Return CLng(Item("LastUtcValue"))
        End Get
        Set(value As Long)
            Item("LastUtcValue") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("")>
    Public Property InitFileMotLoad() As String
        Get
            Return CStr(Item("InitFileMotLoad"))
        End Get
        Set(value As String)
            Item("InitFileMotLoad") = value
        End Set
    End Property

    ''' <summary>
    ''' Me(name) calls the same default Item indexer as Item(name) above, so both forms read and
    ''' write the same stored values.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("100")>
    Public Property WindowTop() As Double
        Get
            Return CDbl(Me("WindowTop"))
        End Get
        Set(value As Double)
            Me("WindowTop") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("100")>
    Public Property WindowLeft() As Double
        Get
            Return CDbl(Me("WindowLeft"))
        End Get
        Set(value As Double)
            Me("WindowLeft") = value
        End Set
    End Property

    ''' <summary>
    ''' The declared defaults place the window at 100,100 with a size of 850 by 720.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("850")>
    Public Property WindowWidth() As Double
        Get
            Return CDbl(Me("WindowWidth"))
        End Get
        Set(value As Double)
            Me("WindowWidth") = value
        End Set
    End Property

    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("720")>
    Public Property WindowHeight() As Double
        Get
            Return CDbl(Me("WindowHeight"))
        End Get
        Set(value As Double)
            Me("WindowHeight") = value
        End Set
    End Property

    ''' <summary>
    ''' The default text "Normal" is converted by name to WindowState.Normal, and the getter's CType
    ''' unboxes the stored enum value.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("Normal")>
    Public Property WindowState() As System.Windows.WindowState
        Get
            Return CType(Me("WindowState"), System.Windows.WindowState)
        End Get
        Set(value As System.Windows.WindowState)
            Me("WindowState") = value
        End Set
    End Property

    ''' <summary>
    ''' The licence service the licence page registers with (query appended: username, password,
    ''' application, version, computer, utcnow). Points at this machine by default.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("http://127.0.0.1/licenser.aspx")>
    Public Property LicenseServerUrl() As String
        Get
            Return CStr(Me("LicenseServerUrl"))
        End Get
        Set(value As String)
            Me("LicenseServerUrl") = value
        End Set
    End Property

    ''' <summary>
    ''' The device server that stores and returns device titles and settings (query appended:
    ''' deviceid, devicetitle, tick). Points at this machine by default.
    ''' </summary>
    <UserScopedSetting()>
    <DebuggerNonUserCode()>
    <DefaultSettingValue("http://127.0.0.1/apps/hyperterminal/GetDevice.aspx")>
    Public Property DeviceServerUrl() As String
        Get
            Return CStr(Me("DeviceServerUrl"))
        End Get
        Set(value As String)
            Me("DeviceServerUrl") = value
        End Set
    End Property
End Class
