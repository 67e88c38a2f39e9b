' Hosts a wizard window as a plugin and ties its toolbar, language texts, snapshot trigger,
' recording flag, settings manager and plugin list to the shared Application.cStatic object; it
' also supplies WPF value converters for the wizard's bindings. Changes to Connect, Run or
' ClipperVisible start a 1.5 s timer, and its tick starts a second 1.5 s timer that restores the
' saved toolbar visibility. When the plugin is both connected and running, the tick also
' initialises the window. The window is created lazily through WindowInstance, and code that must
' not create it checks _Window first. Every setter stores its backing field, then calls
' OnPropertyChanged with the plugin's Guid rather than a property name.
Option Explicit On
Imports System.Globalization
Imports System.Security.AccessControl
Imports System.Threading
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Data
Imports TB_Language_Editor.TB.SystemMain.Language
Imports System.ComponentModel
Imports System.Reflection
''' <summary>
''' Plugin built on the display template; other plugins are reached only through OnSendMessage
''' "Find" requests and reflection.
''' </summary>
Public Class clsWizard
  Inherits MAINInterface.TB.Projects.PluginManager.clsDspTemplate
  ''' <summary>
  ''' One-shot delay: the tick handler stops the timer before acting, so several changes arriving
  ''' close together lead to one delayed update.
  ''' </summary>
  Private WithEvents TmrConnectAndRun As New DispatcherTimer()
  ''' <summary>
  ''' One-shot delay, started from UpdateConnectAndRunNow, before the stored toolbar visibility is
  ''' read back.
  ''' </summary>
  Private WithEvents TmrUpdateToolbar As New DispatcherTimer()
  Private WithEvents cStatic As clsStatic 'Reference to static class
  Private _StatusMessage As String

  Public Sub New()
    ClassDescription = "Wizard"
    TmrConnectAndRun.Interval = TimeSpan.FromMilliseconds(1500)
    TmrUpdateToolbar.Interval = TimeSpan.FromMilliseconds(1500)
    ' Held WithEvents so that PropertyChanged and StatusMessage raised by the shared static object
    ' reach the handlers below.
    cStatic = Application.cStatic

  End Sub


  Public Overloads Property StatusMessage As String
    Set(value As String)
      ' VB string comparison treats Nothing and "" as equal, so switching between them raises no
      ' notification.
      If _StatusMessage <> value Then
        _StatusMessage = value
        OnPropertyChanged(Guid)
      End If
    End Set
    Get
      Return _StatusMessage
    End Get
  End Property


  Private WithEvents cLanguage As clsLanguage2011 'Reference to Language class 2011

  Public Overloads Property Language As ILanguage

    Set(value As ILanguage)
      ' Value must be Nothing or a clsLanguage2011; any other ILanguage implementation makes CType
      ' throw.
      If CType(value, clsLanguage2011) IsNot cLanguage Then 'Is it not the same language class as the one we are referencing 
        cLanguage = CType(value, clsLanguage2011) 'if not => reference the new language pack 

        ' Also published to the shared static object so that other code reads the same language
        ' pack.
        Application.cStatic.Language = DirectCast(value, clsLanguage2011)

        ' Init runs through WindowInstance, so this may create the window; failures are ignored so
        ' the notification below still goes out.
        Try
          WindowInstance.Init()
        Catch ex As Exception

        End Try
        OnPropertyChanged(Guid)    'Notify all Plugins about the new Language Pack
      End If
    End Set
    Get
      Return cLanguage
    End Get

  End Property


  ''' <summary>
  ''' Normal language switch: only words already in the pack are applied.
  ''' </summary>
  Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
    RefreshLanguage(Me.Language, False)
  End Sub

  ''' <summary>
  ''' Key-reading pass: passing True lets GetWord add any key used here that the pack does not have
  ''' yet.
  ''' </summary>
  Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
    RefreshLanguage(Language, True)
  End Sub

  ''' <summary>
  ''' Does nothing before Connect or before the window exists, because WindowInstance would
  ''' otherwise create it. When GetWord returns False, that control keeps its current text. Word is
  ''' reused for every key.
  ''' </summary>
  Private Sub RefreshLanguage(cLanguage As ILanguage, AutoGenerateIfNotAvailable As Boolean)
    If cLanguage Is Nothing Then Return
    If _Connect = False Then Return
    If _Window Is Nothing Then Return
    Dim Word As String = ""
    If Not cLanguage.GetWord("DSP-Wizard.txtWizardTitle", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.txtWizardTitle.Text = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.txtEasyScanTitle", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.txtEasyScanTitle.Text = Word
    End If

    If Not cLanguage.GetWord("DSP-Wizard.chkEdit", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.chkEdit.ToolTip = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.chkPlay", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.chkPlay.ToolTip = Word
      ' Both play buttons share one translated tooltip; the two stop buttons below work the same
      ' way.
      WindowInstance.chkPlay1.ToolTip = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.chkRecord", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.chkRecord.ToolTip = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.btnDelete", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.btnDelete.ToolTip = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.btnExplorer", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.btnExplorer.ToolTip = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.btnGetAdmin", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.btnGetAdmin.ToolTip = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.btnRefresh", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.btnRefresh.ToolTip = Word
    End If
    If Not cLanguage.GetWord("DSP-Wizard.btnStop", Word, AutoGenerateIfNotAvailable) Then
    Else
      WindowInstance.btnStop.ToolTip = Word
      WindowInstance.btnStop1.ToolTip = Word
    End If
  End Sub

  ''' <summary>
  ''' Held WithEvents so that RequestForLanguageRefresh from the window is handled here.
  ''' </summary>
  Private WithEvents _Window As MainWindow

  Public Property ToolbarVisible() As Boolean
    Get
      Return _ToolbarVisible
    End Get
    Set(value As Boolean)
      If _ToolbarVisible <> value Then
        _ToolbarVisible = value
        UpdateToolbarVisible()
        OnPropertyChanged(Guid)
      End If
    End Set
  End Property
  ''' <summary>
  ''' Writes the setting only when more than 30 s have passed since dtPluginRun. Example: the
  ''' connect timer ticks at t=1.5 s and resets dtPluginRun, and the restore tick follows about 1.5
  ''' s later; that restore is not written back. A user toggle a minute later is stored as "1" or
  ''' "0".
  ''' </summary>
  Private Sub UpdateToolbarVisible()
    If (DateTime.Now.Subtract(dtPluginRun).TotalSeconds > 30) Then
      Dim ValueAsString = "0"
      If _ToolbarVisible Then ValueAsString = "1"
      AppSettings.StoreSetting("clsWizerdToolbarVisible", ValueAsString)
    End If

    Try
      If _Window Is Nothing Then Return
      ' The change is queued on the toolbar's own dispatcher, because the setter can be called
      ' from threads other than the window's.
      _Window.ToolbarMini.Dispatcher.BeginInvoke(Sub()
                                                   If _ToolbarVisible Then
                                                     _Window.ToolbarMini.Visibility = Windows.Visibility.Visible
                                                   Else
                                                     _Window.ToolbarMini.Visibility = Windows.Visibility.Collapsed
                                                   End If
                                                 End Sub)
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Acts as a pulse. Setting it to True asks PagePlay to take a snapshot on its dispatcher, and a
  ''' background thread sets it back to False about 1 s later, so bindings see True and then False.
  ''' Setting True while it is already True does nothing.
  ''' </summary>
  Public Overloads Property TakeSnapshot As Boolean
    Get
      Return _TakeSnapshot
    End Get
    Set(value As Boolean)
      If _TakeSnapshot <> value Then
        _TakeSnapshot = value
        If _TakeSnapshot Then
          If Application.cStatic.PagePlay IsNot Nothing Then
            Try
              Application.cStatic.PagePlay.Dispatcher.BeginInvoke(Sub()
                                                                    Application.cStatic.PagePlay.TakeSnapshot()
                                                                  End Sub)
            Catch ex As Exception

            End Try
          End If
          Dim t1 = New Thread(AddressOf ThakeSnapshopOff)
          ' As a background thread it does not keep the process alive at shutdown.
          t1.IsBackground = True
          t1.Priority = ThreadPriority.Lowest
          t1.Start()
        End If

        OnPropertyChanged(Guid)
      End If
    End Set
  End Property
  Private Sub ThakeSnapshopOff()
    System.Threading.Thread.Sleep(1000)
    ' Resets through the property, so the False notification is raised on this worker thread.
    TakeSnapshot = False
  End Sub

  ''' <summary>
  ''' Start of the 30 s window in which toolbar changes are not saved; UpdateConnectAndRunNow moves
  ''' it forward.
  ''' </summary>
  Private dtPluginRun As DateTime = DateTime.Now
  Private _ToolbarVisible As Boolean = True
  Private _TakeSnapshot As Boolean
  Private _IsRecording As Boolean
  Private _ClipperVisible As Boolean
  Private _GuiInfoPanel As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
  Private _GuiMiniToolbar As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
  Private _SettingsManagerGuid As String

  Public Property IsRecording As Boolean
    Get
      Return _IsRecording
    End Get
    Set(value As Boolean)
      If _IsRecording <> value Then
        _IsRecording = value
        OnPropertyChanged(Guid)
      End If
    End Set
  End Property


  Public Property ClipperVisible As Boolean
    Get
      Return _ClipperVisible
    End Get
    Set(value As Boolean)
      If _ClipperVisible <> value Then
        _ClipperVisible = value
        UpdateConnectAndRun()
        OnPropertyChanged(Guid)
      End If
    End Set
  End Property

  Public Property GuiInfoPanel As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
    Get
      Return _GuiInfoPanel
    End Get
    Set(value As MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
      ' Nothing is ignored and the previous panel is kept, but SetPanel and the notification still
      ' run.
      If value IsNot Nothing Then _GuiInfoPanel = value
      SetPanel()
      OnPropertyChanged(Guid)
    End Set
  End Property

  ''' <summary>
  ''' Any read creates the window if it does not exist yet; RefreshLanguage checks _Window first to
  ''' avoid this.
  ''' </summary>
  Private ReadOnly Property WindowInstance As MainWindow
    Get
      If _Window Is Nothing Then
        _Window = New MainWindow()
      End If
      Return _Window
    End Get
  End Property


  Private Sub ucClip_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    Select Case e.PropertyName
      Case "ClipPercent"
    End Select
  End Sub

  Private Sub SetPanel()
    If _GuiInfoPanel Is Nothing = False Then
      ' The wizard grid is used only if the host has not already supplied a source element.
      If GuiInfoPanel.FrameWorkElementSource Is Nothing Then GuiInfoPanel.FrameWorkElementSource = WindowInstance.ChildGrid_Wizard
    End If
  End Sub

  Public Property GuiMiniToolbar As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
    Get
      If _GuiMiniToolbar Is Nothing Then GuiMiniToolbar = Nothing
      Return _GuiMiniToolbar
    End Get
    Set(value As MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
      ' Same as GuiInfoPanel: Nothing keeps the current object, but the setup below still runs.
      If value IsNot Nothing Then _GuiMiniToolbar = value
      SetPanelMiniToolbar()
      OnPropertyChanged(Guid)
    End Set
  End Property

  ''' <summary>
  ''' Unlike SetPanel, this always overwrites the source with MiniToolbarGrid, creating the info
  ''' object if needed, and then reapplies the current toolbar visibility.
  ''' </summary>
  Private Sub SetPanelMiniToolbar()
    If _GuiMiniToolbar Is Nothing Then
      _GuiMiniToolbar = New MAINInterface.TB.Projects.PluginManager.clsGuiInfo()
    End If
    _GuiMiniToolbar.FrameWorkElementSource = WindowInstance.MiniToolbarGrid
    UpdateToolbarVisible()
  End Sub

  Public Overrides Property Run As Boolean
    Get
      Return _Run
    End Get
    Set(value As Boolean)
      If _Run <> value Then
        _Run = value

        ' The host window's panel is switched right away; only window initialisation waits for the
        ' timer.
        Set3DPanel(value)

        UpdateConnectAndRun()
        OnPropertyChanged(Guid)
      End If
    End Set
  End Property

  Public Overrides Property Connect As Boolean
    Get
      Return MyBase.Connect
    End Get
    Set(value As Boolean)
      ' Schedules an update even when the value does not change.
      MyBase.Connect = value
      UpdateConnectAndRun()
    End Set
  End Property

  Private Sub UpdateConnectAndRun()
    ' Deferred: the real work happens in UpdateConnectAndRunNow when the timer ticks.
    TmrConnectAndRun.Start()
  End Sub
  Private Sub UpdateConnectAndRunNow()
    dtPluginRun = DateTime.Now

    ' Any connected tick schedules a toolbar restore; Init needs both Connect and Run.
    If _Connect Then TmrUpdateToolbar.Start()
    If _Connect And _Run Then
      WindowInstance.Init()
    End If
  End Sub

  Private Sub TmrConnectAndRun_Tick(sender As Object, e As EventArgs) Handles TmrConnectAndRun.Tick
    ' Stopping first makes the tick fire only once per start.
    TmrConnectAndRun.Stop()
    UpdateConnectAndRunNow()
  End Sub

  Public Property SettingsManagerGuid As String

    Set(value As String)
      If _SettingsManagerGuid <> value Then

        _SettingsManagerGuid = value
        If String.IsNullOrEmpty(_SettingsManagerGuid) = False Then
          Dim oPWM As MAINInterface.TB.Projects.PluginManager.IBase = Nothing
          ' The Find request fills oPWM ByRef with the plugin whose guid matches. If none is
          ' found, the shared settings manager stays unchanged; DirectCast throws if the plugin
          ' found is a different type.
          OnSendMessage(Me, "Find", "guid", _SettingsManagerGuid, oPWM)
          If Not oPWM Is Nothing Then Application.cStatic.SettingsManager = DirectCast(oPWM, WeldeTro.clsSettingsManager)
        Else
          ' An empty or Nothing guid clears the shared settings manager.
          Application.cStatic.SettingsManager = Nothing
        End If
        OnPropertyChanged(Guid)
      End If
    End Set

    Get
      Return _SettingsManagerGuid
    End Get
  End Property
  ''' <summary>
  ''' The getter joins the guids of the shared plugin list, each followed by ", ", so two plugins
  ''' give "a, b, ". The setter does not parse this format. It looks up one guid per assignment and
  ''' adds that plugin.
  ''' </summary>
  Public Property PluginGuids As String
    Get
      Dim strValue As String = ""
      Try
        If Application.cStatic.PluginList IsNot Nothing Then
          ' Any exception stops the loop and returns the text built so far.
          For Each itm In Application.cStatic.PluginList
            strValue += itm.Guid & ", "
          Next
        End If
      Catch ex As Exception
      End Try
      Return strValue
    End Get
    Set(value As String)
      If String.IsNullOrEmpty(value) = False Then

        Dim oPWM As MAINInterface.TB.Projects.PluginManager.IBase = Nothing
        OnSendMessage(Me, "Find", "guid", value, oPWM)
        If Not oPWM Is Nothing Then
          ' Each plugin is added only once; assigning the same guid again leaves the list
          ' unchanged.
          If Application.cStatic.PluginList.Contains(oPWM) = False Then
            Application.cStatic.PluginList.Add(oPWM)
          End If
        End If
      End If
      OnPropertyChanged(Guid)
    End Set
  End Property

  Private _AdminMode As Boolean
  Public Property AdminMode As Boolean
    Get
      Return _AdminMode
    End Get
    Set(value As Boolean)
      If _AdminMode <> value Then
        _AdminMode = value
        ' Mirrored into the shared static object for code that reads admin mode from there.
        Application.cStatic.AdminModeActive = _AdminMode
        OnPropertyChanged(Guid)
      End If
    End Set
  End Property

  Private Sub cStatic_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles cStatic.PropertyChanged
    ' Any property change on the shared object copies IsRecording; the setter ignores equal
    ' values, so a notification is raised only on a real change.
    IsRecording = cStatic.IsRecording
  End Sub

  Private Sub cStatic_StatusMessage(value As String) Handles cStatic.StatusMessage
    StatusMessage = value
  End Sub
  ''' <summary>
  ''' Host window's StretchMode before the wizard was shown, restored when Run becomes False.
  ''' </summary>
  Dim _MainWindowLastMode As Integer
  ''' <summary>
  ''' Uses reflection on the plugin titled "clsWindow" because its type is not referenced here. On
  ''' True, it saves StretchMode, sets 1, calls FindPanel("*wizard*") and sets 3. On False, it sets
  ''' 1, calls FindPanel("*main*") and restores the saved mode. Without a StretchMode property
  ''' nothing happens; without FindPanel, only the modes change.
  ''' </summary>
  Private Sub Set3DPanel(value As Boolean)

    Dim oPWM As MAINInterface.TB.Projects.PluginManager.IBase = Nothing
    OnSendMessage(Me, "Find", "Title", "clsWindow", oPWM)
    If oPWM Is Nothing = False Then

      If value Then
        Dim StretchModeProp As Reflection.PropertyInfo = oPWM.GetType.GetProperty("StretchMode")
        If StretchModeProp Is Nothing = False Then
          ' The saved mode must convert with CInt, or the exception leaves the Run setter after
          ' _Run was already changed.
          _MainWindowLastMode = CInt(StretchModeProp.GetValue(oPWM, Nothing))
          StretchModeProp.SetValue(oPWM, 1, Nothing)

          Dim FindPanelMethod As MethodInfo = oPWM.GetType.GetMethod("FindPanel")
          If FindPanelMethod Is Nothing = False Then
            FindPanelMethod.Invoke(oPWM, New Object() {"*wizard*"})
          End If

          StretchModeProp.SetValue(oPWM, 3, Nothing)
        End If
      Else
        Dim StretchModeProp As Reflection.PropertyInfo = oPWM.GetType.GetProperty("StretchMode")
        If StretchModeProp Is Nothing = False Then
          StretchModeProp.SetValue(oPWM, 1, Nothing)

          Dim FindPanelMethod As MethodInfo = oPWM.GetType.GetMethod("FindPanel")
          If FindPanelMethod Is Nothing = False Then
            FindPanelMethod.Invoke(oPWM, New Object() {"*main*"})
          End If

          StretchModeProp.SetValue(oPWM, _MainWindowLastMode, Nothing)
        End If
      End If

    End If
  End Sub
  Private Sub _Window_RequestForLanguageRefresh() Handles _Window.RequestForLanguageRefresh
    ' Refresh errors are swallowed so the window's request cannot raise an exception back into it.
    Try
      RefreshLanguage(cLanguage, False)
    Catch ex As Exception

    End Try
  End Sub

  Private Sub TmrUpdateToolbar_Tick(sender As Object, e As EventArgs) Handles TmrUpdateToolbar.Tick
    TmrUpdateToolbar.Stop()
    Dim bValue = "0"
    ' If nothing was stored, the current visibility is kept. A stored value other than "1" hides
    ' the toolbar.
    If AppSettings.TryToRestoreSetting("clsWizerdToolbarVisible", bValue) = True Then
      If bValue = "1" Then
        ' Set through the property, so the toolbar updates at once; inside the 30 s window the
        ' value is not written back.
        ToolbarVisible = True
      Else
        ToolbarVisible = False
      End If
    End If
  End Sub
End Class
''' <summary>
''' Maps ScriptRunningStateEnum to a button image: record for Default, next for Running and check
''' for Finished. Any other state returns Nothing, and a value that cannot be converted to the enum
''' throws.
''' </summary>
Public Class ScriptRunningImageConverter
  Implements IValueConverter
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
      As Object Implements IValueConverter.Convert
    Dim _State = CType(value, ScriptRunningStateEnum)
    Dim imgS As ImageSource = Nothing
    Select Case _State
      Case ScriptRunningStateEnum.Default
        imgS = New BitmapImage(MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/record.png"))
      Case ScriptRunningStateEnum.Running
        imgS = New BitmapImage(MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/appbar.next.rest.png"))
      Case ScriptRunningStateEnum.Finished
        imgS = New BitmapImage(MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/appbar.check.rest.png"))
    End Select
    Return imgS
  End Function
  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
      As Object Implements IValueConverter.ConvertBack
    Return New NotImplementedException()
  End Function
End Class
''' <summary>
''' Returns the camera image by default. For a Snapshot, it scans PropList: an entry containing
''' "#SYSTEM#|DelayMs" (case-sensitive) selects the timer image, and the first entry containing
''' "#event#" in any case becomes the value and ends the scan. An event value, including a plain
''' string, selects the diagram image, which overrides the timer image.
''' </summary>
Public Class SnapShotEventImageConverter
  Implements IValueConverter
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
      As Object Implements IValueConverter.Convert
    Dim TimerImg As Uri = MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/camera_Flush.png")
    If value Is Nothing = False Then
      Try

        If TypeOf (value) Is Snapshot Then
          With DirectCast(value, Snapshot)
            For Each itm In .PropList

              If String.IsNullOrEmpty(itm) = False Then
                If itm.ToString.Contains("#SYSTEM#|DelayMs") Then
                  TimerImg = MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/Timer.png")
                End If
              End If
              ' Entries after the first event entry are not checked for the delay marker.
              If itm.ToLower.Contains("#event#") Then
                value = itm
                Exit For
              End If
            Next
          End With
          ' No event entry was found; clearing the value keeps the Snapshot away from CStr below.
          If TypeOf (value) Is Snapshot Then value = Nothing
        End If
        If String.IsNullOrEmpty(CStr(value)) = False Then
          If value.ToString.ToLower.Contains("#event#") Then
            TimerImg = MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/Diagram.png")
          End If

        End If

      Catch ex As Exception

      End Try
    End If


    Return New BitmapImage(TimerImg)
  End Function
  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
      As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException()
  End Function
End Class
''' <summary>
''' Fully opaque when checked, slightly faded otherwise; converting back treats anything above 0.99
''' as checked, so 1 gives True and 0.9 gives False.
''' </summary>
Public Class CheckOpacityConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
    If CBool(value) = True Then
      Return 1
    Else
      Return 0.9
    End If
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    If CDbl(value) > 0.99 Then
      Return True
    Else
      Return False
    End If
  End Function
End Class
''' <summary>
''' True for any index of 0 or more, so a selector's -1 for "no selection" gives False.
''' </summary>
Public Class IndexAboveMinus
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
    If CInt(value) > -1 Then
      Return True
    Else
      Return False
    End If



  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException()
  End Function
End Class
''' <summary>
''' Inverts a Boolean in both directions, so two-way bindings keep the negation.
''' </summary>
Public Class NotBool
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
    Return Not CBool(value)
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return Not CBool(value)
  End Function
End Class
