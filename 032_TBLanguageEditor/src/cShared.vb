''' <summary>
''' Holds application-wide state as shared members: the language object, the unsaved-changes flag,
''' the hosted-instance switch, the main window and the navigable pages. The window and each page
''' are created on first access and then reused, so each navigation to a page returns the same
''' object with its earlier state.
''' </summary>
Public Class cShared
    ''' <summary>
    ''' Set False by save and load in MainWindow; when True, closing MainWindow asks for
    ''' confirmation.
    ''' </summary>
    Public Shared _ContentChanged As Boolean = False

    Public Shared cLang As TB.SystemMain.Language.clsLanguage2011

    ''' <summary>
    ''' When True, closing MainWindow hides it instead of disposing cLang.
    ''' </summary>
    Public Shared AsInstance As Boolean = False
    Public Shared Property WndAutoAll As WindowAutoTranslateAll

    Private Shared _WndMainWindow As MainWindow
    Public Shared Property WndMainWindow As MainWindow
        Get
            ' Creates a window only if none was set; the MainWindow constructor also assigns
            ' itself here.
            If _WndMainWindow Is Nothing Then _WndMainWindow = New MainWindow
            Return _WndMainWindow
        End Get
        Set(value As MainWindow)
            _WndMainWindow = value
        End Set
    End Property

    Public Shared NavigationService As System.Windows.Navigation.NavigationService
    Public Shared GoogleLanguage As String
    Public Shared ClipboardItems As TB.SystemMain.Language.clsWordItems


    Public Shared FirstSelectedIndex As Integer

#Region "Pages to navigate"
    Private Shared _PageTranslate As PageTranslate
    Public Shared ReadOnly Property PageTranslate As PageTranslate
        Get
            If _PageTranslate Is Nothing Then _PageTranslate = New PageTranslate
            Return _PageTranslate
        End Get

    End Property

    Private Shared _PageAutoTranslation As PageAutoTranslation
    Public Shared ReadOnly Property PageAutoTranslation As PageAutoTranslation
        Get
            If _PageAutoTranslation Is Nothing Then _PageAutoTranslation = New PageAutoTranslation

            Return _PageAutoTranslation
        End Get

    End Property

    Private Shared _PageNewLanguage As PageNewLanguage
    Public Shared ReadOnly Property PageNewLanguage As PageNewLanguage
        Get
            If _PageNewLanguage Is Nothing Then _PageNewLanguage = New PageNewLanguage

            Return _PageNewLanguage
        End Get

    End Property

    Private Shared _PageWelcome As PageWelcome
    Public Shared ReadOnly Property PageWelcome As PageWelcome
        Get
            If _PageWelcome Is Nothing Then _PageWelcome = New PageWelcome

            Return _PageWelcome
        End Get
    End Property

#End Region


End Class
