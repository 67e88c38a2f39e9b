' Shows the license data and state held by the shared license object, and lets the user register
' this computer or pass their license string to a payment page, a mail client or the clipboard.
' Loading the page and every LicenseChanged event both run UpdateLicenseFields. A register click
' writes the password and a user code into the license object and calls Register, and the
' LicenseChanged reply refreshes the fields and clears the wait cursor. The constructor attaches
' handlers to the shared license and navigation objects, and the first Navigating event detaches
' them.
Imports WPFSpark
Imports System.Windows
Imports System.Windows.Input
Imports AlteTro.TB.String
Imports AlteTro.TB.Web.WPF

Public Class PageLicensing
#Region "Premium user"
    ''' <summary>
    ''' Defaults to False and is copied from the license object at the end of each
    ''' UpdateLicenseFields call, so bindings to Licensed follow the license state.
    ''' </summary>
    Public Shared ReadOnly LicensedProperty As DependencyProperty = DependencyProperty.Register("Licensed", GetType(Boolean), GetType(PageLicensing), New FrameworkPropertyMetadata(False))
    Public Property Licensed() As Boolean
        Get
            Return GetValue(LicensedProperty)
        End Get
        Set(value As Boolean)
            SetValue(LicensedProperty, value)
        End Set
    End Property
#End Region

#Region "Initialisation"
    Private Sub PageLicensing_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdateLicenseFields()
    End Sub
    ''' <summary>
    ''' Re-enabling the register button here undoes the disable in btnRegisterComputerNow_Click once
    ''' the LicenseChanged reply arrives.
    ''' </summary>
    Private Sub UpdateLicenseFields()
        txtUserName.Text = TBHApplication.cLicense.UserName
        txtPassword.Text = TBHApplication.cLicense.Password
        btnRegisterComputerNow.IsEnabled = True
        Select Case TBHApplication.cLicense.License
            ' Demo counts as registered for the tick image, though txtState shows it differently
            ' below.
            Case clsLicenserOnline.LicenseEnum.Success, clsLicenserOnline.LicenseEnum.Demo
                imgRegisteredSuccessfully.Visibility = Windows.Visibility.Visible
            Case Else
                imgRegisteredSuccessfully.Visibility = Windows.Visibility.Collapsed
        End Select

        ' Example: DaysLeft 12 gives "12 days left", while 30 or more leaves the text empty;
        ' negative values also pass the test and are shown.
        If TBHApplication.cLicense.DaysLeft < 30 Then
            txtDaysLeft.Text = TBHApplication.cLicense.DaysLeft.ToString("0") & " days left"
        Else
            txtDaysLeft.Text = ""
        End If

        ' A license value not listed here leaves txtState with its previous text.
        Select Case TBHApplication.cLicense.License()
            Case clsLicenserOnline.LicenseEnum.Demo
                txtState.Text = "DEMO"
            Case clsLicenserOnline.LicenseEnum.Denied
                txtState.Text = "DENIED"
            Case clsLicenserOnline.LicenseEnum.Expired
                txtState.Text = "EXPIRED"
            Case clsLicenserOnline.LicenseEnum.NotInitialized
                txtState.Text = "Not Initialized"
            Case clsLicenserOnline.LicenseEnum.Success
                txtState.Text = "REGISTERED"
            Case clsLicenserOnline.LicenseEnum.SystemError
                txtState.Text = "LICENSE UPDATE NEEDED - PLEASE CLICK REGISTER"
        End Select
        Licensed = TBHApplication.cLicense.Licensed()
    End Sub
    Private Sub cLicense_LicenseChanged(sender As Object, Success As clsLicenserOnline.LicenseEnum)
        UpdateLicenseFields()
        ' Clears the wait cursor set by the register click.
        Me.Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Example: password "abc" and user "joe" give "BCabcE" in short form and "BCabcEACjoeE" in
    ''' long form; the texts are inserted as typed, with no escaping.
    ''' </summary>
    Private Function GetLicenseStringForUser(ShortData As Boolean) As String
        Dim str As String
        str = "BC" & txtPassword.Text & "E"
        If ShortData = False Then
            str = str & "AC" & txtUserName.Text & "E"
        End If
        Return str
    End Function
    Private Sub btnBuyNow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBuyNow.Click
        MessageBox.Show("You need to enter the following line as subject message: " & vbCrLf & vbCrLf & GetLicenseStringForUser(True))
        txtSubject.Text = GetLicenseStringForUser(True)
        txtSubject.Visibility = Windows.Visibility.Visible
        Dim u As String
        ' The short string is appended to the query unescaped, so characters such as "&" in the
        ' password would split it.
        u = "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID&item_number=" & GetLicenseStringForUser(True)

        Process.Start(u)
    End Sub


    Private Sub txtPassword_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtPassword.TextChanged
    End Sub
    Private Sub txtUserName_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtUserName.PreviewKeyDown
        ' Cancelling every key in the preview stage stops typing; the box is filled only by
        ' UpdateLicenseFields.
        e.Handled = True 'UserName cannot be changed manually
    End Sub
    Private Sub btnRegisterComputerNow_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRegisterComputerNow.Click
        ' The wait cursor stays until cLicense_LicenseChanged resets it.
        Me.Cursor = Cursors.Wait
        TBHApplication.cLicense.Password = txtPassword.Text
        ' The user code is the tick count of the moment 30 days from now, written as a decimal
        ' string.
        TBHApplication.cLicense.UserCode = (Date.Now.AddDays(30)).Ticks.ToString
        TBHApplication.cLicense.Ready = False
        btnRegisterComputerNow.IsEnabled = False
        TBHApplication.cLicense.Register()
    End Sub
    Private Sub btnEmail_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnEmail.Click
        Dim u As String
        ' Only spaces are percent-encoded, so other special characters in the title or license
        ' string reach the mail client as they are.
        u = "mailto:license@vendor.example?subject=License for " & TB.SystemMain.modSystem.ApplicationTitle() & "&body=" & GetLicenseStringForUser(False)
        u = u.Replace(" ", "%20")

        Process.Start(u)
    End Sub


    Private Sub btnClipboard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClipboard.Click
        Dim str As String
        str = GetLicenseStringForUser(False)
        Clipboard.Clear()
        Clipboard.SetText(str)
        MessageBox.Show("data stored in clipboard" & vbCrLf & vbCrLf & str)
    End Sub
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler TBHApplication.cLicense.LicenseChanged, AddressOf cLicense_LicenseChanged
        ' These shared objects outlive the page, so the handlers are removed in App_Navigating to
        ' stop a departed page from reacting.
        AddHandler TBHApplication.NavigationService.Navigating, AddressOf App_Navigating
    End Sub
    Private Sub App_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Runs on any Navigating event of the shared service, even one later cancelled, after
        ' which this page no longer receives license updates.
        RemoveHandler TBHApplication.cLicense.LicenseChanged, AddressOf cLicense_LicenseChanged
        RemoveHandler TBHApplication.NavigationService.Navigating, AddressOf App_Navigating
    End Sub

    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        TBHApplication.NavigationService.Navigate(TB.Web.WPF.modWeb.GetNavigationUri("Pages/PageWelcome.xaml"))
    End Sub
#End Region

End Class
