Imports System.Windows

Namespace OUTPUT___MainGUI.Controls
''' <summary>
''' Interaktionslogik für ucPasswordProtector.xaml
''' </summary>
Partial Public Class ucPasswordProtector
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Last Time when Is Protected is run and the Password is checked
    ''' </summary>
    Private _dtLastCheck As Date = Date.Now

    ''' <summary>
    ''' Last Time when the password is updated from the Password-Xml-File
    ''' </summary>
    Private _dtLastCheckFromFile As Date = Date.Now.Subtract(TimeSpan.FromDays(1))

    Public PwText As String = ""

    ''' <summary>
    ''' Timer to set IsProtected
    ''' </summary>
    WithEvents TmrIsProtected As Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' PropertyChanged Event
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Property Changed
    ''' </summary>
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Is Protected
    ''' </summary>
    Dim _IsProtected As Boolean = False
    Public Property IsProtected As Boolean
        Get
            Return _IsProtected
        End Get
        Set(value As Boolean)
            If _IsProtected = value Then Exit Property
            _IsProtected = value
            TmrIsProtected.Start()
            If _IsProtected = True Then
                Me.Visibility = Windows.Visibility.Visible
            Else
                Me.Visibility = Windows.Visibility.Collapsed
            End If
            RaisePropertyChanged("IsProtected")
        End Set
    End Property

    Private Sub btnOk_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOk.Click
        'update the password first
        TmrIsProtected_Tick(Nothing, Nothing)

        TmrIsProtected.Interval = TimeSpan.FromSeconds(5)
        TmrIsProtected.Start()

        'do not allow new input for a few seconds
        btnOk.IsEnabled = False
        txtPassword.IsEnabled = False
    End Sub

    Sub Generate(value As String)
        Dim FiPasswordFile As New System.IO.FileInfo(MAINInterface.clsHelper.SysFolder & "protection.xml")
        value = TB.String.modString.TB_Encode(value, 1)
        My.Computer.FileSystem.WriteAllText(FiPasswordFile.FullName, value, False, System.Text.Encoding.Unicode)

        UpdatePWFromFile()
    End Sub


    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Create a timer, sets the interval to 5 sec. 
        Me.TmrIsProtected = New Windows.Threading.DispatcherTimer
        Me.TmrIsProtected.Interval = TimeSpan.FromSeconds(5)
        Me.TmrIsProtected.Start()
        Me.Visibility = Windows.Visibility.Collapsed

        AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf Application_PowerModeChanged
    End Sub

    Sub UpdatePWFromFile()
        Try
            Dim FiPasswordFile As New System.IO.FileInfo(MAINInterface.clsHelper.SysFolder & "protection.xml")
            If FiPasswordFile.Exists Then
                Dim PwEncodedText As String = My.Computer.FileSystem.ReadAllText(FiPasswordFile.FullName, System.Text.Encoding.Unicode)
                If Not String.IsNullOrEmpty(PwEncodedText) Then
                    PwText = TB.String.modString.TB_Decode(PwEncodedText, 1)
                Else
                    PwText = ""
                End If
            Else
                TmrIsProtected.Stop()
            End If
        Catch ex As Exception
            'keep the last known password and read the file again on the next tick
            _dtLastCheckFromFile = Date.MinValue
        End Try
    End Sub

    Private Sub TmrIsProtected_Tick(sender As Object, e As EventArgs) Handles TmrIsProtected.Tick
        btnOk.IsEnabled = True
        txtPassword.IsEnabled = True
        TmrIsProtected.Interval = TimeSpan.FromSeconds(30)

        'update the pw all 5 minutes
        If Date.Now.Subtract(_dtLastCheckFromFile).TotalMinutes > 5 Then
            _dtLastCheckFromFile = Date.Now
            UpdatePWFromFile()
        End If

        Dim Isprot As Boolean = False
        If Not String.IsNullOrEmpty(PwText) Then
            If Not txtPassword.Password = PwText Then
                Isprot = True
            End If
        Else
            'allow access if no PW
        End If

        Me.IsProtected = Isprot
        _dtLastCheck = Date.Now
    End Sub

    Private Sub Application_PowerModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
        If e.Mode = Microsoft.Win32.PowerModes.Resume Or e.Mode = Microsoft.Win32.PowerModes.Suspend Then
            txtPassword.Password = ""
        End If
    End Sub

    Private Sub txtPassword_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtPassword.KeyDown
        If e.Key = Input.Key.Enter Then
            btnOk_Click(Nothing, Nothing)
        End If
    End Sub
End Class
End Namespace
