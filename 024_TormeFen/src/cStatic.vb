' Shared application state: the user database, two frequency set collections, navigation,
' language, the event relay and the page instances. Database and both collections are created
' lazily on first get, and Database also loads all users from their directory at that point. When
' AllowConnectToDatabase is False, each of these three getters returns Nothing, but objects
' already created stay in their backing fields.
Imports System.Collections.ObjectModel
Imports TormeFen.TB.SystemMain
Imports FrequencyInterfaceLibrary
Imports TormeFen.TB.FileSystem

Public Class cStatic

    Public Shared _Database As UserInfo2014ViewModelItems
    Public Shared ReadOnly Property Database As UserInfo2014ViewModelItems
        Get
            If AllowConnectToDatabase = False Then Return Nothing

            ' Only the first successful get runs LoadAllUsersFromDirectory. Later gets reuse the
            ' loaded instance until _Database is set back to Nothing.
            If _Database Is Nothing Then
                _Database = New UserInfo2014ViewModelItems
                _Database.LoadAllUsersFromDirectory()
            End If
            Return _Database
        End Get
    End Property
    Public Shared _FrequencyItemsApplication As ObservableCollection(Of FrequencySet)
    Public Shared Property FrequencyItemsApplication() As ObservableCollection(Of FrequencySet)
        Get
            If AllowConnectToDatabase = False Then Return Nothing
            If _FrequencyItemsApplication Is Nothing Then _FrequencyItemsApplication = New ObservableCollection(Of FrequencySet)
            Return _FrequencyItemsApplication
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            ' The setter ignores AllowConnectToDatabase. Assigning Nothing makes the next get
            ' return a new, empty collection.
            _FrequencyItemsApplication = value
        End Set
    End Property
    Public Shared _FrequencyItemsSolratix As ObservableCollection(Of FrequencySet)
    Public Shared Property FrequencyItemsSolratix() As ObservableCollection(Of FrequencySet)
        Get
            If AllowConnectToDatabase = False Then Return Nothing
            If _FrequencyItemsSolratix Is Nothing Then _FrequencyItemsSolratix = New ObservableCollection(Of FrequencySet)
            Return _FrequencyItemsSolratix
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            _FrequencyItemsSolratix = value
        End Set
    End Property
    Public Shared AllowConnectToDatabase As Boolean = True
    Public Shared NavigationService As System.Windows.Navigation.NavigationService
    Public Shared UserItemForDetailPage As UserInfo2014ViewModelItem
    Public Shared Language As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
    Public Shared LoadEventHelper As New LoadEventHelper
    ''' <summary>
    ''' The pages are built once, when cStatic is first used, and are shared after that.
    ''' </summary>
    Public Shared PageOverview As New PageOverview
    Public Shared PageFrequencySets As New PageFrequencySets
    Public Shared PageUserDetails As New PageUserDetails

End Class
