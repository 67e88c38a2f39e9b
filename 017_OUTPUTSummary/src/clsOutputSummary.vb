' Holds the data for a summary window and keeps that window's button captions translated. The data
' is user info, three frequency-set collections, a graph element and a result string. Each data
' property keeps its value in a Shared field, so every instance reads and writes the same values.
' Setters call OnPropertyChanged with the Guid only when the value actually changes. The window is
' created lazily on first use, and its clear-all request empties the data before sending a clear
' message to SimpleDatabase.
Imports System.ComponentModel
Imports System.Windows
Imports TB_Language_Editor
Imports TB_Language_Editor.TB.SystemMain.Language
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Collections.ObjectModel
Imports FrequencyInterfaceLibrary
Imports TormeFen

Public Class clsOutputSummary
    Inherits clsOutputTemplate

#Region "Global variables"
    Public Shared fiSolratixGraph As IO.FileInfo
    ''' <summary>
    ''' Set by the Language setter, so it holds the language most recently assigned on any instance.
    ''' </summary>
    Public Shared LanguageItem As clsLanguage2011
#End Region

#Region "Language & Translation"
    Private WithEvents cLanguage As clsLanguage2011
    Public Property Language As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            ' DirectCast throws if the value is some other ILanguage type. Nothing passes the
            ' cast, and it detaches the handlers if a language was set.
            If DirectCast(value, clsLanguage2011) IsNot cLanguage Then
                cLanguage = DirectCast(value, clsLanguage2011)
                LanguageItem = cLanguage
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        Call RefreshLanguage()
    End Sub

    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        ' Passing True lets captions be generated for keys that are not yet available; KeyList
        ' itself is not touched here.
        Call RefreshLanguage(True)
    End Sub

    Private Sub RefreshLanguage(Optional AutoGenerateIfNotAvailable As Boolean = False)
        ' Tests _Window rather than WindowInstance so that a language event never creates the
        ' window. And evaluates both sides, unlike AndAlso.
        If cLanguage IsNot Nothing AndAlso (_Connect And _Window IsNot Nothing) Then
            ' The first argument is the language key and need not match the control name; for
            ' example, "btnClearAll" is applied to btnClear.
            clsLanguageControlHelper.SetLanguageToControls("btnClearAll", cLanguage, WindowInstance.btnClear, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnConfiguration", cLanguage, WindowInstance.btnConfiguration, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnPrint", cLanguage, WindowInstance.btnPrint, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnSummary1", cLanguage, WindowInstance.btnSummary1, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnSummary2", cLanguage, WindowInstance.btnSummary2, AutoGenerateIfNotAvailable)
            clsLanguageControlHelper.SetLanguageToControls("btnSaveHtml", cLanguage, WindowInstance.btnSaveHtml, AutoGenerateIfNotAvailable)
        End If
    End Sub


#End Region

    Public Sub New()
        ClassDescription = "Create summary information of several panels"
    End Sub

#Region "Printing"

    Private WithEvents _Window As MainWindow
    Private _GuiInfoPanel As clsGuiInfo
    Public Property GuiInfoPanel As clsGuiInfo
        Get
            Return _GuiInfoPanel
        End Get
        Set(value As clsGuiInfo)
            ' Nothing is ignored and the previous panel is kept, but SetPanel and the change
            ' notification still run.
            If value IsNot Nothing Then _GuiInfoPanel = value
            SetPanel()
            OnPropertyChanged(Guid)
        End Set
    End Property
    Private ReadOnly Property WindowInstance As MainWindow
        Get
            If _Window Is Nothing Then _Window = New MainWindow
            Return _Window
        End Get
    End Property

    Private Sub SetPanel()
        ' Fills only an empty source, so a source assigned elsewhere is kept. Reading
        ' WindowInstance here creates the window if it does not exist yet.
        If _GuiInfoPanel IsNot Nothing AndAlso GuiInfoPanel.FrameWorkElementSource Is Nothing Then
            GuiInfoPanel.FrameWorkElementSource = WindowInstance.OutputSummary_ChildGrid
        End If
    End Sub

#End Region

    Public Overrides Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            ' Notifies only on a real change, so assigning the current value again raises nothing.
            If _Run <> value Then
                _Run = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Property ApplicationFrequencyItems As ObservableCollection(Of FrequencySet)
        Get
            Return _ApplicationFrequencyItems
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            ' Compares references, so a different collection with identical contents still counts
            ' as a change, while edits inside the same collection raise nothing here.
            If Not _ApplicationFrequencyItems Is value Then
                _ApplicationFrequencyItems = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shared backing field for ApplicationFrequencyItems; the same pattern holds for the fields
    ''' below.
    ''' </summary>
    Public Shared _ApplicationFrequencyItems As ObservableCollection(Of FrequencySet)
    Public Property SolratixFrequencyItems As ObservableCollection(Of FrequencySet)
        Get
            Return _SolratixFrequencyItems
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If Not _SolratixFrequencyItems Is value Then
                _SolratixFrequencyItems = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Public Shared _SolratixFrequencyItems As ObservableCollection(Of FrequencySet)
    Public Property DatabaseFrequencyItems As ObservableCollection(Of FrequencySet)
        Get
            Return _DatabaseFrequencyItems
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If Not _DatabaseFrequencyItems Is value Then
                _DatabaseFrequencyItems = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Public Shared _DatabaseFrequencyItems As ObservableCollection(Of FrequencySet)
    Public Property UserInfo As UserInfo2014ViewModelItem
        Get
            Return _UserInfo
        End Get
        Set(value As UserInfo2014ViewModelItem)
            If Not _UserInfo Is value Then
                _UserInfo = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Public Shared _UserInfo As UserInfo2014ViewModelItem

    Public Property GraphGrid As FrameworkElement
        Get
            Return _GraphGrid
        End Get
        Set(value As FrameworkElement)
            If Not _GraphGrid Is value Then
                _GraphGrid = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Public Shared _GraphGrid As FrameworkElement

    Public Property EapResultValues As String
        Get
            Return _EapResultValues
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as "", so setting Nothing when the value is ""
            ' raises no notification.
            If _EapResultValues <> value Then
                _EapResultValues = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Public Shared _EapResultValues As String = ""


    Private Sub _Window_RequestForClearAll() Handles _Window.RequestForClearAll
        ' A fresh object differs by reference, so the setter raises a notification. The
        ' collections below are cleared in place, keep their references, and raise no property
        ' notification.
        If UserInfo IsNot Nothing Then UserInfo = New UserInfo2014ViewModelItem
        If ApplicationFrequencyItems IsNot Nothing Then
            ApplicationFrequencyItems.Clear()
        End If
        If SolratixFrequencyItems IsNot Nothing Then
            SolratixFrequencyItems.Clear()
        End If
        If DatabaseFrequencyItems IsNot Nothing Then
            DatabaseFrequencyItems.Clear()
        End If
        ' Sent after the local data is cleared, whether or not any of it was present.
        OnSendMessage(Me, "SimpleDatabase", "Clear", "1", Nothing)
    End Sub

End Class
