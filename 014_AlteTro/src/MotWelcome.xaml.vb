' Welcome page holding the shared auto-start choice that MotSendToDevice reads when it loads. The
' checkbox handler copies the box into DoAutoStart. A one-second timer, started in Init and
' stopped on unload, writes DoAutoStart back into the box, so other instances' changes show up
' within a second. Init runs on both Initialized and Loaded.
Imports System.Windows.Threading
Imports System.ComponentModel

Public Class MotWelcome
    Implements INotifyPropertyChanged


    Private _IsInitialized As Boolean
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private WithEvents TmrReady As DispatcherTimer
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    Public Shared Property IsReady As Boolean = False

    Public Shared DoAutoStart As Boolean

    Private Sub chkAutoRun_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        DoAutoStart = chkAutoRunMot.IsChecked
    End Sub

    Private Sub MotWelcome_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Init()
    End Sub

    Private Sub MotWelcome_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Init()
    End Sub

    Private Sub MotWelcome_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        TmrReady.Stop()
    End Sub

    Private Sub Init()
        IsReady = True
        chkAutoRunMot.IsChecked = DoAutoStart
        TmrReady.Start()
    End Sub

    ''' <summary>
    ''' The timer is created before InitializeComponent because Initialized, raised when that call
    ''' finishes loading, runs Init, which starts the timer.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        TmrReady = New DispatcherTimer
        InitializeComponent()
        TmrReady.Interval = TimeSpan.FromSeconds(1)
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub TmrReady_Tick(sender As Object, e As EventArgs) Handles TmrReady.Tick
        chkAutoRunMot.IsChecked = DoAutoStart
    End Sub
End Class
