' Hosts a language editor window and one shared language object, both created on first use and
' stored in cShared. Setting DataBaseFolder, or setting Connect to True, can schedule a reload
' through a 1.5 second debounce timer. Setting DataBaseFolder first resolves a "language"
' subfolder and points the language object at it. Each timer tick reloads the language from its
' ini and refreshes the window's combobox. Run shows or hides the window, and closing the window
' sets Run to False. UpdateConverter turns empty or non-empty strings into red or green brushes.
Imports System.Windows.Threading
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Windows.Data

Public Class clsLanguageEditor
    Inherits clsDspTemplate

    ''' <summary>
    ''' Reentrancy flag: while a reload is running, a nested UpdateLanguageNow call returns at once.
    ''' </summary>
    Private _UpdateLanguageActive As Boolean
    Private WithEvents TmrUpdate As DispatcherTimer
    Private WithEvents _Window As MainWindow
    Private _IniFileName As String

    Public Sub New()
        Me._ClassDescription = "Manage languages in application"
        TmrUpdate = New DispatcherTimer
        ' The timer is not started here. Each UpdateLanguage call restarts it, so requests that
        ' arrive within 1500 ms of each other lead to a single reload.
        TmrUpdate.Interval = TimeSpan.FromMilliseconds(1500)
        ' This goes through the DataBaseFolder override, so a non-empty system folder already
        ' creates the language object and schedules a reload during construction.
        Me.DataBaseFolder = MAINInterface.clsHelper.SysFolder
    End Sub

    Private Function WindowInstance() As MainWindow
        ' A window is built again when none exists yet or when the old one is no longer loaded,
        ' for example after it was closed.
        If _Window Is Nothing OrElse Not _Window.IsLoaded Then
            _Window = New MainWindow
            _Window.AllowSaveIni = False
            cShared.AsInstance = True
            ' The window is shown below the bottom edge of the screen at 250x10 and hidden again,
            ' so it gets loaded without being seen. Its working size and original Top are restored
            ' afterwards.
            Dim old As Double = _Window.Top
            _Window.Top = My.Computer.Screen.Bounds.Height
            _Window.Width = 250
            _Window.Height = 10
            _Window.Show()
            _Window.Hide()
            _Window.Width = 250
            _Window.Height = 120
            _Window.Top = old
            cShared.WndMainWindow = _Window
            ' Update LanguageFile
            LanguageInstance()
        End If
        Return _Window
    End Function

    Private Function LanguageInstance() As TB.SystemMain.Language.clsLanguage2011
        If cShared.cLang Is Nothing Then
            cShared.cLang = New TB.SystemMain.Language.clsLanguage2011(True)
            cShared.cLang.AutoSave = False
            ' LanguageDataBase returns Nothing while no folder is set; the object is then created
            ' without a folder and no reload is scheduled.
            If LanguageDataBase() IsNot Nothing Then
                LanguageInstance().DataBaseFolder = LanguageDataBase.FullName
                cShared.cLang.DataBaseFolder = LanguageDataBase.FullName
                UpdateLanguage()
            End If
        End If
        Return cShared.cLang
    End Function

    Public Property Language() As TB.SystemMain.Language.ILanguage
        Get
            Return LanguageInstance()
        End Get
        Set(ByVal value As TB.SystemMain.Language.ILanguage)
            ' The compare is by reference, so only a different, non-null instance replaces the
            ' shared one and raises the change notification.
            If DirectCast(value, TB.SystemMain.Language.clsLanguage2011) IsNot cShared.cLang AndAlso value IsNot Nothing Then
                cShared.cLang = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Overrides Property Run() As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(ByVal value As Boolean)
            MyBase.Run = value
            If _Run Then
                ' force to my screen
                If WindowInstance.Top > My.Computer.Screen.Bounds.Height Then
                    WindowInstance.Top = 200
                    WindowInstance.Left = (My.Computer.Screen.Bounds.Width - WindowInstance.Width) / 2
                End If
                ' Top is passed through myTrim with bounds 0 and two thirds of the screen height,
                ' which is 720 on a 1080 screen.
                WindowInstance.Top = MAINInterface.TB.Math.modMath.myTrim(WindowInstance.Top, 0, My.Computer.Screen.Bounds.Height / 3 * 2)
                WindowInstance.Show()
                WindowInstance.Activate()
                ' Ini saving is only enabled after the window has been shown, because
                ' WindowInstance turns it off when it builds the window.
                WindowInstance.AllowSaveIni = True
            Else
                If WindowInstance IsNot Nothing AndAlso _Window.IsLoaded Then
                    WindowInstance.Hide()
                End If
            End If
        End Set
    End Property

    Public Property IniFileName() As String
        Get
            Return _IniFileName
        End Get
        Set(ByVal value As String)
            ' Only a real change is passed on to the language object; LanguageInstance creates
            ' that object if needed.
            If _IniFileName <> value Then
                _IniFileName = value
                LanguageInstance.IniFileName = _IniFileName
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Overrides Property DataBaseFolder() As String
        Get
            Return MyBase.DataBaseFolder
        End Get
        Set(ByVal value As String)
            ' A null or empty folder is still stored, but it triggers no reload.
            If _DataBaseFolder <> value Then
                _DataBaseFolder = value
                If Not String.IsNullOrEmpty(_DataBaseFolder) Then
                    If LanguageDataBase() IsNot Nothing Then
                        LanguageInstance.DataBaseFolder = LanguageDataBase().FullName
                        cShared.cLang.DataBaseFolder = LanguageDataBase().FullName
                        UpdateLanguage()
                    End If
                End If
            End If
        End Set
    End Property

    Private Function LanguageDataBase() As System.IO.DirectoryInfo
        Dim myPath As System.IO.DirectoryInfo = Nothing
        If Not String.IsNullOrEmpty(_DataBaseFolder) Then
            myPath = New System.IO.DirectoryInfo(_DataBaseFolder)
            ' Example: "C:\App\Sys" becomes "C:\App\Sys\language\". "C:\App\Language\" is kept as
            ' it is, because the check lowercases the path and trims a trailing backslash first.
            If Not myPath.FullName.ToLower.TrimEnd("\"c).EndsWith("language") Then myPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(myPath.FullName, "language\"))
        End If
        Return myPath
    End Function

    Private Sub UpdateLanguage()
        ' Stopping and then starting the timer restarts the full interval.
        TmrUpdate.Stop()
        TmrUpdate.Start()
    End Sub

    Private Sub UpdateLanguageNow()
        If _UpdateLanguageActive Then Exit Sub
        _UpdateLanguageActive = True
        Try
            LanguageInstance.LoadLanguageFromIni()
            WindowInstance.UpdateLanguageCombobox()
        Catch ex As Exception
            ' Errors are shown in a message box instead of leaving the timer tick; the flag below
            ' is still cleared.
            System.Windows.MessageBox.Show("Error in clsLanguageEditor.vb:UpdateLanguage: " & ex.Message)
        End Try
        _UpdateLanguageActive = False
    End Sub

    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            ' Only real changes are handled. Disconnecting just raises the notification.
            If _Connect <> value Then
                _Connect = value
                If _Connect Then
                    UpdateLanguage()
                Else
                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private Sub _Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles _Window.Closing
        ' After the close, the window is no longer loaded, so the next WindowInstance call builds
        ' a new one.
        Run = False
    End Sub

    Private Sub TmrUpdate_Tick(sender As Object, e As System.EventArgs) Handles TmrUpdate.Tick
        ' The timer is stopped first, so each scheduled request produces exactly one reload.
        TmrUpdate.Stop()
        UpdateLanguageNow()
    End Sub
End Class

''' <summary>
''' Binding converter: a non-empty string gives a light green brush, and Nothing or "" gives a light
''' red one.
''' </summary>
Public Class UpdateConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not String.IsNullOrEmpty(CStr(value)) Then
            Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 128, 255, 128))
        Else
            Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 180, 180))
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Maps back only from green: green returns Nothing, and any other colour returns "".
        Dim sBrush As System.Windows.Media.SolidColorBrush = DirectCast(value, System.Windows.Media.SolidColorBrush)
        If sBrush.Color = System.Windows.Media.Color.FromArgb(255, 128, 255, 128) Then
            Return Nothing
        Else
            Return ""
        End If
    End Function
End Class
