' Shows a window where the user requests a new web unlock code for this device. On load it fills
' in the saved device code and email, and logs in to the remote service on a low-priority
' background thread. When that login attempt ends, it reveals the generate button through the
' dispatcher. Generating a code checks the email, derives a code from the computer name, saves the
' settings and sends a message carrying the device details under the logged-in user's id. OK
' raises CodeValue with the entered text and hides the window rather than closing it.
Imports System.Threading
Imports DrasaTix.ServiceReference1
Imports TB.ComponentModel

Partial Class WebUnlock
    Public Event CodeValue(W As String)

    Private WithEvents _Service As ServiceTBPMClient

    ''' <summary>
    ''' The client is created on first access over basic HTTP, using the address from settings; if
    ''' creation throws, the field stays Nothing and the next access tries again.
    ''' </summary>
    Private ReadOnly Property ServiceInstance As ServiceTBPMClient
        Get
            If _Service Is Nothing Then
                Try
                    _Service = New ServiceTBPMClient(New System.ServiceModel.BasicHttpBinding, New System.ServiceModel.EndpointAddress(My.Settings.ServiceTBPMAddress))
                Catch ex As Exception

                End Try
            End If
            Return _Service
        End Get
    End Property


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private _User As User
    Private _Issue As Issue

    Private Sub WebUnlock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        txtWebComCode.Text = My.Settings.WebDeviceCode

        Dim ts As New ThreadStart(AddressOf LoginAsync)
        Dim t As New Thread(ts)

        ' The button stays hidden until the background login attempt has ended, so no click can
        ' read _User while that attempt is still running.
        btnGenerateNewCode.Visibility = Visibility.Collapsed

        ' As a background thread it does not keep the process alive when the application exits.
        t.IsBackground = True
        t.Priority = ThreadPriority.BelowNormal
        t.Start()

        txtDevice.Text = My.Computer.Name
        txtUserEmail.Text = My.Settings.UserEmail

    End Sub


    ''' <summary>
    ''' Runs on the worker thread, so the button is changed only through Dispatcher.Invoke; the
    ''' button is revealed whether or not the login succeeded.
    ''' </summary>
    Private Sub LoginAsync()
        Try
            _User = ServiceInstance.LoginUser("FSLicense", "<password>")
        Catch ex As Exception

        End Try
        Dispatcher.Invoke(New Action(Sub()
                                         btnGenerateNewCode.Visibility = Visibility.Visible
                                     End Sub))

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        RaiseEvent CodeValue(txtCode.Text)
        Me.Hide()
    End Sub

    ''' <summary>
    ''' While the window is visible, closing is cancelled and turned into a hide, so the same
    ''' instance can be shown again.
    ''' </summary>
    Private Sub WndCodeInput_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Me.Visibility = Visibility.Visible Then
            e.Cancel = True
            Me.Hide()
        End If

    End Sub


    Private Sub btnGenerateNewCode_Click(sender As Object, e As RoutedEventArgs) Handles btnGenerateNewCode.Click

        If String.IsNullOrEmpty(txtUserEmail.Text) OrElse txtUserEmail.Text.Contains("@") = False Then
            MessageBox.Show("Email required")
            Return
        End If

        ' The length is capped at 12 and multiplied by 17, so a name of "PC1" gives 51 and any
        ' name of 12 or more characters gives 204.
        Dim len As Integer = CInt(Math.Min(12, My.Computer.Name.Length))

        txtWebComCode.Text = (len * 17).ToString("0")

        ' The settings are saved before the service call, so the code and email persist even if
        ' sending the message fails.
        My.Settings.UserEmail = txtUserEmail.Text
        My.Settings.WebDeviceCode = txtWebComCode.Text
        My.Settings.Save()

        Try
            Dim m As New Message

            m.Title = "F-SCANT"
            ' If the login failed, _User is Nothing; this line then throws, and the outer Catch
            ' skips the send.
            m.UserSet_Id = _User.Id
            m.MessageContent = "Computer: " & My.Computer.Name & ", txtDevice: " & txtWebComCode.Text & ", OS: " & My.Computer.Info.OSFullName & ", Date: " & DateTime.Now.ToString & ", Email: " & txtUserEmail.Text

            Try
                ServiceInstance.AddMessageName(m, 417, DateTime.Now, _User)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try

    End Sub
End Class
