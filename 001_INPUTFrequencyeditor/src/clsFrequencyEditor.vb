' Plugs a frequency chart-and-selector window into the host's plugin framework as an input
' template, and supplies WPF converters that render frequencies as fixed-width text. The plugin
' creates one MainWindow on demand and hands its child grid to the host's GUI info panel. It feeds
' the window the upstream FrequencySet collection only while both Connect and Run are true. When
' the window reports a change to its full item list, that list is pushed back out through
' FrequencyItems, at most once per five seconds. Events from the attached language object relabel
' the window's controls.
Imports System.Globalization
Imports FrequencyInterfaceLibrary
Imports MAINInterface.TB.Projects

''' <summary>
''' Input plugin whose state (language, panel, run/connect flags, item list) drives one lazily
''' created MainWindow.
''' </summary>
Public Class clsFrequencyEditor
    Inherits MAINInterface.TB.Projects.PluginManager.clsInputTemplate

    Public Sub New()
        ClassDescription = "frequency chart and selector"
    End Sub
    ''' <summary>
    ''' Declared WithEvents, so assigning a new language object moves the LanguageChanged and
    ''' ReadKeys handlers below onto it.
    ''' </summary>
    Private WithEvents cLanguage As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
    Public Property Language As TB_Language_Editor.TB.SystemMain.Language.ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As TB_Language_Editor.TB.SystemMain.Language.ILanguage)
            ' The setter requires a clsLanguage2011 or Nothing, because DirectCast raises
            ' InvalidCastException for any other ILanguage implementation. Reassigning the same
            ' instance returns before any change notification.
            If DirectCast(value, TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011) Is cLanguage Then Return
            cLanguage = DirectCast(value, TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011)
            OnPropertyChanged(Guid)
        End Set
    End Property
    ''' <summary>
    ''' A language switch relabels the controls without the auto-generate flag.
    ''' </summary>
    Private Sub cLanguage_LangageChanged(NewLanguage As TB_Language_Editor.TB.SystemMain.Language.clsWordItems) Handles cLanguage.LanguageChanged
        RefreshLanguage(False)
    End Sub

    ''' <summary>
    ''' A key-read request relabels the controls with the auto-generate flag set; KeyList itself is
    ''' not touched here.
    ''' </summary>
    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        RefreshLanguage(True)
    End Sub

    ''' <summary>
    ''' Does nothing until a language is attached, the plugin is connected and the window already
    ''' exists. It tests _Window rather than WindowInstance, so relabelling never creates the
    ''' window. Each control is looked up under a key equal to its own name.
    ''' </summary>
    Private Sub RefreshLanguage(AutoGenerateIfNotAvailable As Boolean)
        If cLanguage Is Nothing Then Return
        If _Connect = False Then Return
        If _Window Is Nothing Then Return

        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnPrint", cLanguage, WindowInstance.btnPrint, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtItemsTotal", cLanguage, WindowInstance.txtItemsTotal, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtItemsVisible", cLanguage, WindowInstance.txtItemsVisible, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtItemsSelected", cLanguage, WindowInstance.txtItemsSelected, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtAutoUpdate", cLanguage, WindowInstance.txtAutoUpdate, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtMoreItemsInExtendedView", cLanguage, WindowInstance.txtMoreItemsInExtendedView, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("chkShowAll", cLanguage, WindowInstance.chkShowAll, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnToggleBigView", cLanguage, WindowInstance.btnToggleBigView, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnToggleTextPad", cLanguage, WindowInstance.btnToggleTextPad, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnAdd", cLanguage, WindowInstance.btnAdd, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnRemove", cLanguage, WindowInstance.btnRemove, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnClear", cLanguage, WindowInstance.btnClear, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtRunOnCollectionChange", cLanguage, WindowInstance.txtRunOnCollectionChange, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("cmbAmplitude", cLanguage, WindowInstance.cmbAmplitude, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("cmbEnvelope", cLanguage, WindowInstance.cmbEnvelope, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("cmbFrequency", cLanguage, WindowInstance.cmbFrequency, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("cmbTime", cLanguage, WindowInstance.cmbTime, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("cmbWobble", cLanguage, WindowInstance.cmbWobble, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("cmbMeasureValue", cLanguage, WindowInstance.cmbMeasureValue, AutoGenerateIfNotAvailable)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("cmbWaveForm", cLanguage, WindowInstance.cmbWaveForm, AutoGenerateIfNotAvailable)
    End Sub

    ''' <summary>
    ''' Backing field for WindowInstance; members that must not create the window test this field
    ''' directly.
    ''' </summary>
    Private WithEvents _Window As MainWindow
    Private _GuiInfoPanel As PluginManager.clsGuiInfo

    ''' <summary>
    ''' Passing Nothing keeps the current panel, but SetPanel and the change notification still run.
    ''' </summary>
    Public Property GuiInfoPanel As PluginManager.clsGuiInfo
        Get
            Return _GuiInfoPanel
        End Get
        Set(value As PluginManager.clsGuiInfo)
            If value IsNot Nothing Then
                _GuiInfoPanel = value
            End If
            SetPanel()
            OnPropertyChanged(Guid)
        End Set
    End Property

    ''' <summary>
    ''' Creates the window on first access, so every caller of this property may construct it as a
    ''' side effect.
    ''' </summary>
    Private ReadOnly Property WindowInstance As MainWindow
        Get
            If _Window Is Nothing Then _Window = New MainWindow
            Return _Window
        End Get
    End Property
    ''' <summary>
    ''' Fills FrameWorkElementSource only when it is empty, so a source the host already set is
    ''' kept. Calling this creates the window if it does not exist yet.
    ''' </summary>
    Private Sub SetPanel()
        If _GuiInfoPanel Is Nothing Then Return
        If GuiInfoPanel.FrameWorkElementSource Is Nothing Then GuiInfoPanel.FrameWorkElementSource = WindowInstance.PublicChildGrid
    End Sub
    ''' <summary>
    ''' Setting the current value returns early. A real change re-evaluates whether the window
    ''' should receive the items and then raises change notification.
    ''' </summary>
    Public Overrides Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            If _Run = value Then Return
            _Run = value
            UpdateConnectAndRun()
            OnPropertyChanged(Guid)
        End Set
    End Property

    ''' <summary>
    ''' Storage is left to the base class. A connect also makes the child grid visible through the
    ''' window's dispatcher, and any exception from that is swallowed.
    ''' </summary>
    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            MyBase.Connect = value
            If _Connect Then
                Try
                    WindowInstance.Dispatcher.BeginInvoke(Sub()
                                                              WindowInstance.PublicChildGrid.Visibility = Windows.Visibility.Visible
                                                          End Sub)
                Catch ex As Exception

                End Try
            End If
            ' Runs on both connect and disconnect, so disconnecting clears the window's list.
            UpdateConnectAndRun()
        End Set
    End Property

    ''' <summary>
    ''' The window shows the upstream list only when both flags are set; that list may itself be
    ''' Nothing. Otherwise the window's list is cleared, but only if the window already exists, so
    ''' turning Run or Connect off never creates it.
    ''' </summary>
    Private Sub UpdateConnectAndRun()
        If _Connect And _Run Then
            WindowInstance.FrequencyItemsAll = _FrequencyItems
        ElseIf _Window IsNot Nothing Then
            WindowInstance.FrequencyItemsAll = Nothing
        End If
    End Sub

    Private _FrequencyItems As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    ''' <summary>
    ''' Assigning the same collection instance is a no-op. Any other assignment re-feeds the window
    ''' and raises change notification.
    ''' </summary>
    Public Property FrequencyItems As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return _FrequencyItems
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If _FrequencyItems Is value Then Return
            _FrequencyItems = value
            UpdateConnectAndRun()
            OnPropertyChanged(Guid)
            Return
        End Set
    End Property

    ''' <summary>
    ''' Forwards the window's request for its run control to the host as a "Find" message by title
    ''' "Run program", passing the item along with it.
    ''' </summary>
    Private Sub _Window_GetRunButton(ByRef item As JalraBex.clsNumericUpDownSingle) Handles _Window.GetRunButton
        OnSendMessage(Me, "Find", "Title", "Run program", item)
    End Sub

    ''' <summary>
    ''' Starts 30 seconds in the future, which delays the first back-submission. Example: an
    ''' instance created at t=0 ignores list changes at t=20 (difference -10) and accepts one at
    ''' t=36 (difference 6 &gt; 5).
    ''' </summary>
    Private _dtLastBackSubmit As Date = Date.Now.AddSeconds(30)
    Private Sub _Window_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _Window.PropertyChanged
        Select Case e.PropertyName
            Case "FrequencyItemsAll"
                ' Throttle: a change is handled only if more than five seconds have passed since
                ' the last handled one. The stamp is updated before FrequencyItems is reassigned,
                ' so a list change that this reassignment makes the window raise is ignored.
                If Date.Now.Subtract(_dtLastBackSubmit).TotalSeconds > 5 Then
                    _dtLastBackSubmit = Date.Now
                    Dim all = _Window.FrequencyItemsAll
                    ' Without an upstream list the window's own list is handed on as the output.
                    Dim OutputItems = If(_FrequencyItems, all)
                    ' Clearing the field first lets the FrequencyItems setter pass its
                    ' same-reference check. Example: if the field holds list A, OutputItems is A;
                    ' after clearing, the setter compares A against Nothing, stores A again,
                    ' re-feeds the window and notifies the host.
                    _FrequencyItems = Nothing
                    FrequencyItems = OutputItems
                End If
                Return
            Case "FrequencyItems"
                Dim items = _Window.FrequencyItems
                Return
        End Select
    End Sub

End Class
''' <summary>
''' One-way converter that produces text. A Double gives one line and an ObservableCollection of
''' FrequencySet gives one line per item's Frequency. Any other value gives an empty string.
''' </summary>
Public Class FrequencySetEditorConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim s As New Text.StringBuilder
        Try
            If TypeOf value Is Double Then
                ' The custom format pads to eight integer digits and two decimals, e.g. 440.5
                ' becomes "00000440.50". Larger values keep all their digits. The culture argument
                ' is ignored, so the decimal separator follows the current culture.
                s.AppendLine(String.Format("{0:00000000.00}", CType(value, Double)))
            ElseIf TypeOf value Is System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet) Then
                Dim col As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
                col = value
                For Each item In col
                    s.AppendLine(String.Format("{0:00000000.00}", item.Frequency))
                Next
            End If
        Catch ex As Exception

        End Try
        Return s.ToString
    End Function

    ''' <summary>
    ''' Converting back is not supported and yields Nothing.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
''' <summary>
''' Multi-binding variant that formats the same way but reads only the third bound value.
''' </summary>
Public Class TextSetMultiBindingConverter
    Implements System.Windows.Data.IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim s As New Text.StringBuilder
        Try
            ' With fewer than three bound values the index fails, the exception is caught and an
            ' empty string is returned.
            Dim value As Object = values(2)
            If TypeOf value Is Double Then
                s.AppendLine(String.Format("{0:00000000.00}", CType(value, Double)))
            ElseIf TypeOf value Is System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet) Then
                Dim col As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
                col = value
                For Each item In col
                    s.AppendLine(String.Format("{0:00000000.00}", item.Frequency))
                Next
            End If
        Catch ex As Exception

        End Try
        Return s.ToString

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
''' <summary>
''' Returns the value unchanged in both directions, so placing it in a binding does not alter the
''' bound data.
''' </summary>
Public Class DebugConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return value

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function
End Class
