' Holds application-wide state in one object that implements INotifyPropertyChanged, so bindings
' follow its changes. Each property setter stores the new value and raises PropertyChanged with
' the property's name only when the value or reference actually changes; SelectedScriptIndex is
' the exception and notifies on every set. The script collection is also watched for item changes,
' and status text is passed to listeners through a separate event. Plain public fields hold shared
' services and pages and raise no notification.
Imports WeldeTro
Public Class clsStatic
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Shadows Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        ' make a copy to prevent race condition when called
        ' with property change being listened to
        Dim handler = Me.PropertyChangedEvent
        ' With no listeners attached, raising is skipped.
        If handler IsNot Nothing Then
            handler(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        End If
    End Sub
    ''' <summary>
    ''' Lets any part of the program push a status text to subscribers by calling OnStatusMessage.
    ''' </summary>
    Public Event StatusMessage(ByVal value As String)
    Public Sub OnStatusMessage(ByVal value As String)
        RaiseEvent StatusMessage(value)
    End Sub

    ''' <summary>
    ''' Declared WithEvents, so assigning a new collection through LScripts moves the
    ''' CollectionChanged handler to the new instance.
    ''' </summary>
    Private WithEvents _LScripts As New System.Collections.ObjectModel.ObservableCollection(Of ScriptItem)
    Public Property LScripts() As System.Collections.ObjectModel.ObservableCollection(Of ScriptItem)
        Get
            Return _LScripts
        End Get
        Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of ScriptItem))
            If (Not _LScripts Is value) Then
                _LScripts = value
                RaisePropertyChanged("LScripts")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Adding, removing or replacing scripts raises PropertyChanged with the name "ScriptItem", not
    ''' "LScripts", so listeners must watch for that name to follow item changes.
    ''' </summary>
    Private Sub _LScripts_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _LScripts.CollectionChanged
        RaisePropertyChanged("ScriptItem")
    End Sub
    Private _IsRecording As Boolean = False
    Public Property IsRecording() As Boolean
        Get
            Return _IsRecording
        End Get
        Set(ByVal value As Boolean)
            If (_IsRecording <> value) Then
                _IsRecording = value
                RaisePropertyChanged("IsRecording")
            End If
        End Set
    End Property
    Private _LEvents As New System.Collections.ObjectModel.ObservableCollection(Of clsEventItem)
    Public Property LEvents() As System.Collections.ObjectModel.ObservableCollection(Of clsEventItem)
        Get
            Return _LEvents
        End Get
        Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of clsEventItem))
            If (Not _LEvents Is value) Then
                _LEvents = value
                RaisePropertyChanged("LEvents")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at -1, which lies outside any valid index of the script list.
    ''' </summary>
    Private _SelectedScriptIndex As Integer = -1
    Public Property SelectedScriptIndex() As Integer
        Get
            Return _SelectedScriptIndex
        End Get
        Set(ByVal value As Integer)
            If (_SelectedScriptIndex <> value) Then
                _SelectedScriptIndex = value
            End If
            ' Notification is raised on every set, even when the value is unchanged, so bound
            ' views refresh each time the index is assigned.
            RaisePropertyChanged("SelectedScriptIndex")
        End Set
    End Property
    Private _SettingsManager As WeldeTro.clsSettingsManager = Nothing
    Public Property SettingsManager() As WeldeTro.clsSettingsManager
        Get
            Return _SettingsManager
        End Get
        Set(ByVal value As WeldeTro.clsSettingsManager)
            If (_SettingsManager IsNot value) Then
                _SettingsManager = value
                RaisePropertyChanged("SettingsManager")
            End If
        End Set
    End Property

    Private _AdminModeActive As Boolean = False
    Public Property AdminModeActive() As Boolean
        Get
            Return _AdminModeActive
        End Get
        Set(ByVal value As Boolean)
            If (_AdminModeActive <> value) Then
                _AdminModeActive = value
                RaisePropertyChanged("AdminModeActive")
            End If
        End Set
    End Property
    Private _IsRunning As Boolean = False
    ''' <summary>
    ''' True, if Player is running or loading files, creating huges structures or something like that
    ''' </summary>
    Public Property IsRunning() As Boolean
        Get
            Return _IsRunning
        End Get
        Set(ByVal value As Boolean)
            If (_IsRunning <> value) Then
                _IsRunning = value
                RaisePropertyChanged("IsRunning")
            End If
        End Set
    End Property

    Private _DetailViewActive As Boolean = False
    Public Property DetailViewActive() As Boolean
        Get
            Return _DetailViewActive
        End Get
        Set(ByVal value As Boolean)
            If (_DetailViewActive <> value) Then
                _DetailViewActive = value
                RaisePropertyChanged("DetailViewActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A single list instance for the object's whole lifetime: with no setter, plugins are added or
    ''' removed in place, and no PropertyChanged is raised for that.
    ''' </summary>
    Private _PluginList As New Generic.List(Of MAINInterface.TB.Projects.PluginManager.IBase)
    Public ReadOnly Property PluginList() As Generic.List(Of MAINInterface.TB.Projects.PluginManager.IBase)
        Get
            Return _PluginList
        End Get
    End Property

    Public Language As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
    Public NavigationService As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' Created along with the object; the other public fields stay Nothing until they are assigned
    ''' from elsewhere.
    ''' </summary>
    Public SystemPlugin As New SystemPlugin

    Public PagePlay As PagePlay

    Public Sub New()
    End Sub

End Class
