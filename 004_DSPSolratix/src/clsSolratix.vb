' Wraps a frequency chart window as a DSP plugin: public properties hold the state and, while the
' plugin is connected, push it onto a lazily created MainWindow, mostly through its dispatcher.
' Changes to connection, run state, clipper visibility or the item collection do not touch the
' window directly; they start a 550 ms DispatcherTimer whose tick stops it and rebinds the chart,
' so several changes in quick succession are applied once. Language events relabel the window's
' controls and update the shared caption word. Events raised by the window, such as RandomActive,
' flow back into the plugin's properties.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports MAINInterface.TB.Projects
Imports MAINInterface.TB.Projects.PluginManager
Imports MAIN___Interface
Imports FrequencyInterfaceLibrary
Imports TB_Language_Editor.TB.SystemMain
Imports TB_Language_Editor.TB.SystemMain.Language
Imports System.Windows.Threading
Imports System.Windows

Public Class clsSolratix : Inherits clsDspTemplate
    ''' <summary>
    ''' Shared by every instance; RefreshLanguage replaces it with the translated word, so one
    ''' instance's language change affects all of them.
    ''' </summary>
    Public Shared FrequencyWord As String = "FREQUENCY"

    Public Sub New()
        ClassDescription = "frequency chart and selector"
        ' Sets the delay that UpdateConnectAndRun waits before UpdateConnectAndRunNow runs.
        TmrUpdateConnect.Interval = TimeSpan.FromMilliseconds(550)
    End Sub

    Public Overrides Property DataBaseFolder As String
        Get
            Return MyBase.DataBaseFolder
        End Get
        Set(value As String)
            MyBase.DataBaseFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the panel title as the window's settings key; does nothing until both window and panel
    ''' exist, and any exception is ignored.
    ''' </summary>
    Private Sub SetSettingsPathForMainWindow()
        Try
            If _Window IsNot Nothing Then
                If GuiInfoPanel IsNot Nothing Then
                    _Window.SettingsKey = GuiInfoPanel.Title
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region "Properties Language"

    Private WithEvents cLanguage As clsLanguage2011
    Public Property Language As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            ' The cast throws if value is an ILanguage that is not a clsLanguage2011; Nothing
            ' passes and, being assigned to a WithEvents field, detaches the language event
            ' handlers.
            If CType(value, clsLanguage2011) IsNot cLanguage Then
                cLanguage = CType(value, clsLanguage2011)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        RefreshLanguage(Language, False)
    End Sub

    ''' <summary>
    ''' Runs the refresh with auto-generation on, so missing keys can be created; KeyList itself is
    ''' not touched here.
    ''' </summary>
    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        RefreshLanguage(Language, True)
    End Sub

    ''' <summary>
    ''' Does nothing unless a language is given, the plugin is connected and the window already
    ''' exists. The parameter shadows the field: GetWord uses the argument, while
    ''' SetLanguageToControls always uses the field Me.cLanguage.
    ''' </summary>
    Private Sub RefreshLanguage(cLanguage As ILanguage, AutoGenerateIfNotAvailable As Boolean)
        If cLanguage IsNot Nothing Then
            If _Connect And _Window IsNot Nothing Then
                clsLanguageControlHelper.SetLanguageToControls("txtHitsLabel", Me.cLanguage, WindowInstance.ucChart1.txtHitsLabel, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("txtItemsLabel", Me.cLanguage, WindowInstance.ucChart1.txtItemsLabel, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("txtFrequenciesLabel", Me.cLanguage, WindowInstance.ucChart1.txtFrequenciesLabel, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("txtFrequencyCaption", Me.cLanguage, WindowInstance.ucChart1.txtFrequencyCaption, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("btnLockFrequencies", Me.cLanguage, WindowInstance.btnLockFrequencies, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("btnCalcClip", Me.cLanguage, WindowInstance.btnCalcClip, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("btnRandomFrequencies", Me.cLanguage, WindowInstance.btnRandomFrequencies, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("btnAutoScaleHoricontal", Me.cLanguage, WindowInstance.btnAutoScaleHoricontal, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("btnPrint", Me.cLanguage, WindowInstance.btnPrint, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("btnZoomVertical", Me.cLanguage, WindowInstance.btnZoomVertical, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("txtZoomVerticalCaption", Me.cLanguage, WindowInstance.txtZoomVerticalCaption, AutoGenerateIfNotAvailable)
                Dim taxt As String = FrequencyWord
                ' FrequencyWord changes only when the lookup succeeds with a non-empty word;
                ' otherwise the previous word stays.
                If cLanguage.GetWord("clsSolratix.Graph.Frequency", taxt, AutoGenerateIfNotAvailable) Then
                    If Not String.IsNullOrEmpty(taxt) Then
                        FrequencyWord = taxt
                    End If
                End If
                clsLanguageControlHelper.SetLanguageToControls("btnChartAsBar", Me.cLanguage, WindowInstance.btnChartAsBar, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("btnTrash", Me.cLanguage, WindowInstance.btnTrash, AutoGenerateIfNotAvailable)
                cLanguage.GetWord("clsSolratix.Graph.DeleteSolratixQuestion", WindowInstance.DeleteAllQuestionString, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("txtAutoClipTooltip", Me.cLanguage, WindowInstance.txtAutoClipTooltip, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("txtAutoClipSetup", Me.cLanguage, WindowInstance.txtAutoClipSetup, AutoGenerateIfNotAvailable)
                ' The rbAutoClip keys are applied to the matching txtAutoClip controls.
                clsLanguageControlHelper.SetLanguageToControls("rbAutoClipDevice", Me.cLanguage, WindowInstance.txtAutoClipDevice, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("rbAutoClipValue", Me.cLanguage, WindowInstance.txtAutoClipValue, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("rbAutoClipMinimum", Me.cLanguage, WindowInstance.txtAutoClipMinimum, AutoGenerateIfNotAvailable)
                clsLanguageControlHelper.SetLanguageToControls("rbAutoClipMaximum", Me.cLanguage, WindowInstance.txtAutoClipMaximum, AutoGenerateIfNotAvailable)
            End If
        End If

    End Sub
#End Region


    Private WithEvents _Window As MainWindow
    Private _ClipperVisible As Boolean
    Public Property ClipperVisible As Boolean
        Get
            Return _ClipperVisible
        End Get
        Set(value As Boolean)
            ' Only a real change schedules the delayed update and raises notification.
            If Not _ClipperVisible = value Then
                _ClipperVisible = value
                UpdateConnectAndRun()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _RandomActive As Boolean
    Public Property RandomActive As Boolean
        Get
            Return _RandomActive
        End Get
        Set(ByVal value As Boolean)
            If Not _RandomActive = value Then
                _RandomActive = value
                If _Window IsNot Nothing Then
                    ' Rebinds straight to the unfiltered collection, unlike UpdateConnectAndRunNow
                    ' which gives ucChart1 the zoom control's filtered items; failures while
                    ' rebinding are ignored so UpdateRandomActiv still runs.
                    If _Run And _Connect Then
                        Try
                            If _FrequencyItems IsNot WindowInstance.ucChart1.FrequencyItems Then
                                WindowInstance.ucChart1.FrequencyItems = _FrequencyItems
                                WindowInstance.ucChart1.ucChart1.FrequencyItems = _FrequencyItems
                                WindowInstance.ucZoomHorizontal1.FrequencyItems = _FrequencyItems
                            End If
                        Catch ex As Exception

                        End Try
                        WindowInstance.UpdateRandomActiv(_RandomActive)
                    End If
                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _GuiInfoPanel As clsGuiInfo
    Public Property GuiInfoPanel As clsGuiInfo
        Get
            Return _GuiInfoPanel
        End Get
        Set(value As clsGuiInfo)
            ' A Nothing value keeps the current panel, but SetPanel and the notification still
            ' run.
            If value IsNot Nothing Then
                _GuiInfoPanel = value
            End If
            SetPanel()
            OnPropertyChanged(Guid)
        End Set
    End Property

    Private _FrequencyItems As ObservableCollection(Of FrequencySet)

    Private ReadOnly Property WindowInstance As MainWindow
        Get
            ' Created on first use, so any path that reads this property, such as SetPanel,
            ' creates the window; the settings key and GraphGrid are set once at creation.
            If _Window Is Nothing Then
                _Window = New MainWindow()
                SetSettingsPathForMainWindow()
                GraphGrid = _Window.ucChart1
            End If
            Return _Window
        End Get
    End Property

    Private Sub ucClip_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "ClipPercent" Then
        End If
    End Sub

    Private Sub SetPanel()
        If _GuiInfoPanel IsNot Nothing Then
            ' An existing FrameWorkElementSource is kept; only an empty panel receives the
            ' window's child grid.
            If GuiInfoPanel.FrameWorkElementSource Is Nothing Then
                GuiInfoPanel.FrameWorkElementSource = WindowInstance.PublicChildGrid

            End If
        End If

    End Sub

    Public Overrides Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            If _Run <> value Then
                _Run = value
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
            ' Runs on every set, even an unchanged one, and while connected makes the chart
            ' visible and exposes it as GraphGrid before scheduling the update.
            MyBase.Connect = value

            If _Connect Then
                WindowInstance.ucChart1.Visibility = Visibility.Visible
                GraphGrid = WindowInstance.ucChart1
            End If
            UpdateConnectAndRun()
        End Set
    End Property

    Private Sub UpdateConnectAndRun()
        ' Only starts the timer; the tick stops it and calls UpdateConnectAndRunNow, so calls made
        ' before the tick end in one update.
        TmrUpdateConnect.Start()
    End Sub

    Private Sub UpdateConnectAndRunNow()
        If _Connect And _Run Then
            ' The zoom control gets the raw items first and the chart then takes the zoom's
            ' filtered view of them, so this order matters.
            WindowInstance.ucZoomHorizontal1.FrequencyItems = _FrequencyItems
            WindowInstance.ucChart1.FrequencyItems = WindowInstance.ucZoomHorizontal1.FrequencyItemsFiltered
            WindowInstance.ucChart1.ClipperVisible = ClipperVisible
            ' Self-assignment raises no notification because the values are equal, but each setter
            ' still re-sends its value to the chart through the dispatcher while connected.
            MinimumGraphFrequency = MinimumGraphFrequency
            MaximumGraphFrequency = MaximumGraphFrequency
            SetSettingsPathForMainWindow()
            WindowInstance.Restore()
        Else
            ' When stopped or disconnected the chart is emptied, but a window that was never
            ' created is not created here.
            If _Window IsNot Nothing Then
                WindowInstance.ucChart1.FrequencyItems = Nothing
            End If
        End If
    End Sub

    Public Property FrequencyItems As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItems
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            ' Compared by reference: replacing the collection schedules an update, while changes
            ' inside the same collection do not pass through this setter.
            If _FrequencyItems IsNot value Then
                _FrequencyItems = value
                UpdateConnectAndRun()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
#Region "Graph Properties"
    Private _ClipPercent As Double
    Public Property ClipPercent As Double
        Get
            Return _ClipPercent
        End Get
        Set(value As Double)
            ' Changes of 0.1 or less are ignored: from 50, setting 50.05 does nothing, setting
            ' 50.2 stores and sends it. The dispatched work clears the clipper's manual flag
            ' before applying the value; the Try covers only the BeginInvoke call, not that later
            ' work.
            If Math.Abs(_ClipPercent - value) > 0.1 Then
                _ClipPercent = value
                If Connect Then
                    Try
                        WindowInstance.Dispatcher.BeginInvoke(
                            Sub()
                                WindowInstance.ucChart1.ucCliper1.ManuallyValue = False
                                WindowInstance.ClipPercent = _ClipPercent
                            End Sub)
                    Catch ex As Exception

                    End Try
                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' History of recent values used for smoothing; it is not cleared when the maximum frequency
    ''' rises to 5000 or above.
    ''' </summary>
    Private _OldContactivityValuePercent As List(Of Double) = New List(Of Double)
    Private _ContactivityValuePercent As Double
    Public Property ContactivityValuePercent As Double
        Get
            Return _ContactivityValuePercent
        End Get
        Set(value As Double)
            If Not _ContactivityValuePercent = value Then
                _ContactivityValuePercent = value
                If Connect Then
                    Dim ContactivityValue As Double = _ContactivityValuePercent
                    ' Below 5000 the chart gets a moving average: after adding, the oldest entries
                    ' are dropped while the count is 20 or more, so at most 19 values remain.
                    ' Example: history 10 then 20 sends 15. At 5000 or above the raw value is
                    ' sent. A repeated equal value never enters the history because the setter
                    ' returns early.
                    If MaximumGraphFrequency < 5000 Then
                        _OldContactivityValuePercent.Add(_ContactivityValuePercent)
                        Do
                            If _OldContactivityValuePercent.Count >= 20 Then
                                _OldContactivityValuePercent.RemoveAt(0)
                            Else
                                Exit Do
                            End If
                        Loop
                        ContactivityValue = 0
                        For Each d As Double In _OldContactivityValuePercent
                            ContactivityValue += d
                        Next
                        ContactivityValue /= _OldContactivityValuePercent.Count
                    End If
                    ' Set directly rather than through the dispatcher, unlike the frequency and
                    ' clip setters.
                    WindowInstance.ucChart1.ContactivityValuePercent = ContactivityValue
                End If
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _MinimumGraphFrequency As Double
    Public Property MinimumGraphFrequency As Double
        Get
            Return _MinimumGraphFrequency
        End Get
        Set(value As Double)

            ' Notification only on a change, but the value is pushed to the chart on every set
            ' while connected, which UpdateConnectAndRunNow relies on.
            If Not _MinimumGraphFrequency = value Then
                _MinimumGraphFrequency = value
                OnPropertyChanged(Guid)
            End If
            If Connect Then
                Try
                    WindowInstance.Dispatcher.BeginInvoke(Sub()
                                                              WindowInstance.ucChart1.MinimumGraphFrequency = _MinimumGraphFrequency
                                                          End Sub)
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    Private _MaximumGraphFrequency As Double
    Public Property MaximumGraphFrequency As Double
        Get
            Return _MaximumGraphFrequency
        End Get
        Set(value As Double)
            ' Same rule as MinimumGraphFrequency: notify on change, push on every connected set.
            If Not _MaximumGraphFrequency = value Then
                _MaximumGraphFrequency = value
                OnPropertyChanged(Guid)
            End If
            If Connect Then
                Try
                    WindowInstance.Dispatcher.BeginInvoke(Sub()
                                                              WindowInstance.ucChart1.MaximumGraphFrequency = _MaximumGraphFrequency
                                                          End Sub)
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    Private _GraphGrid As FrameworkElement

    Public Property GraphGrid As FrameworkElement
        Get
            Return _GraphGrid
        End Get
        Set(value As FrameworkElement)
            ' No equality check, so every assignment raises notification.
            _GraphGrid = value
            OnPropertyChanged(Guid)
        End Set
    End Property

#End Region
    Private Sub _Window_RandomActive(sender As Object, value As Boolean) Handles _Window.RandomActive
        RandomActive = value
        ' Writes the window's ClipPercent back to itself so its setter runs again with the current
        ' value; errors are ignored.
        If value Then
            Try
                WindowInstance.ClipPercent = WindowInstance.ClipPercent
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private WithEvents TmrUpdateConnect As New DispatcherTimer
    Private Sub TmrUpdateConnect_Tick(sender As Object, e As EventArgs) Handles TmrUpdateConnect.Tick
        ' Stopping first makes the timer one-shot until UpdateConnectAndRun starts it again.
        TmrUpdateConnect.Stop()
        UpdateConnectAndRunNow()

    End Sub

End Class
