' Keeps the application's license state: a machine-derived user name, a stored password and a user
' code live in a dongle XML file, and an online request to My.Settings.LicenseServerUrl refreshes
' the code and the server time. Property setters persist their value and restart a short timer, so
' a burst of changes settles into one CheckLicenseNow. That method sets License from the clock
' check, myVal and the days left, then raises LicenseChanged. Register starts a second timer that
' sends the request, and the completion handler parses the response or falls back to a local
' 30-day code.
#Region "Imports"

Imports AlteTro.TB.SystemMain.modSystem
Imports AlteTro.TB.String.modString
Imports AlteTro.TB.Math.modMath
Imports AlteTro.TB.FileSystem.modFileSystem
Imports System.Net
Imports System.Windows.Threading

#End Region ' Imports

Public Class clsLicenserOnline
    ''' <summary>
    ''' Raised whenever License changes and again at the end of every CheckLicenseNow, so handlers
    ''' may see the same state twice in a row.
    ''' </summary>
    Public Event LicenseChanged(ByVal sender As Object, ByVal Success As LicenseEnum)

#Region "Properties"

    Public Enum LicenseEnum As Integer
        NotInitialized = 0
        Success = 1
        Denied = 2
        Demo = 3
        Expired = 4
        SystemError = 5
    End Enum

    ''' <summary>
    ''' Dongle file under DocumentPath() that persists UserName, Password and UserCode as XML
    ''' values.
    ''' </summary>
    Dim fiDongle As New IO.FileInfo(DocumentPath() & "dongle.dat")
    ''' <summary>
    ''' Debounce timer: each setter restarts it, so several changes in a row lead to one
    ''' CheckLicenseNow about 10 ms after the last change.
    ''' </summary>
    Private WithEvents TmrStartCheckLicenseCheck As DispatcherTimer
    Private WithEvents TmrWebsiteReader As DispatcherTimer
    Private WithEvents WC As WebClient
    ''' <summary>
    ''' Ticks of the last server time accepted by ParseWebContent, seeded from
    ''' My.Settings.LastUtcValue; a value of 0 fails the clock check and gives SystemError.
    ''' </summary>
    Private _LastServerUtc As Long
    Private cXml As New clsXmlBuilder
    Private _DaysLeft As Double

    Private _License As LicenseEnum = LicenseEnum.NotInitialized
    Private _UserName As String = ""
    Private _Password As String = ""
    Private _UserCode As String = ""
    Private _Ready As Boolean = False

#End Region ' Properties

#Region "License"

    Private Sub TmrStartCheckLicenseCheck_Tick(sender As Object, e As EventArgs) Handles TmrStartCheckLicenseCheck.Tick
        TmrStartCheckLicenseCheck.Stop()
        CheckLicenseNow()
    End Sub

    ''' <summary> Is fired on start </summary>
    Private Sub CheckLicense()
        TmrStartCheckLicenseCheck.Stop()
        TmrStartCheckLicenseCheck.Start()
    End Sub
    Private Sub CheckLicenseNow()
        Dim UtcOk As Boolean = False
        If _LastServerUtc > DateTime.MinValue.Ticks Then
            Try
                Dim dateValue As New DateTime(_LastServerUtc)
                ' The local clock may lag the last server time by at most three days. With a
                ' server stamp of day 10, local day 8 passes (8 > 7) while local day 6 gives
                ' SystemError. New DateTime throws for ticks beyond DateTime.MaxValue, and the
                ' empty Catch turns that into a failed check.
                If DateTime.UtcNow > dateValue.Subtract(TimeSpan.FromDays(3.0)) Then
                    UtcOk = True
                End If
            Catch ex As Exception
            End Try
        End If

        _DaysLeft = GetDaysLeft()
        If UtcOk Then
            ' Denial wins over expiry: a code whose myVal is zero or less is refused whatever date
            ' it holds; otherwise the remaining days decide between Success and Expired.
            Dim value As Single = myVal(UserCode, True)
            If value <= 0 Then
                License = LicenseEnum.Denied
            Else
                If DaysLeft > 0 Then
                    License = LicenseEnum.Success
                Else
                    License = LicenseEnum.Expired
                End If
            End If
        Else
            'System error
            License = LicenseEnum.SystemError
        End If

        ' The first completed check flips Ready, whose setter schedules one more check; later
        ' checks leave Ready unchanged, so this does not loop.
        Ready = True
        RaiseEvent LicenseChanged(Me, License)
    End Sub


    Private Function GetDaysLeft() As Double
        Dim daysLeftDouble As Double = 0
        Dim validUntilTicks As Long = 0
        ' UserCode is read as the DateTime ticks of the expiry. A code that is not a whole number
        ' gives 0 days and therefore Expired, while a code 30 days ahead gives about 30.
        If Long.TryParse(UserCode, validUntilTicks) Then
            Dim validUntil As New DateTime(validUntilTicks)
            daysLeftDouble = validUntil.Subtract(DateTime.UtcNow).TotalDays
        End If
        Return daysLeftDouble
    End Function

    Public ReadOnly Property DaysLeft As Double
        Get
            Return _DaysLeft
        End Get
    End Property

    Public ReadOnly Property Licensed As Boolean
        Get
            ' Demo counts as licensed alongside Success, although CheckLicenseNow itself never
            ' assigns Demo.
            Return License = LicenseEnum.Demo Or License = LicenseEnum.Success
        End Get
    End Property

    Public Property License As LicenseEnum
        Get
            Return _License
        End Get
        Set(value As LicenseEnum)
            ' Equal values return early, so a repeated assignment changes neither DaysLeft nor
            ' raises the event.
            If _License = value Then Return
            _License = value

            Select Case _License
                Case LicenseEnum.Success, LicenseEnum.Demo
                    _DaysLeft = GetDaysLeft()
                Case Else
                    _DaysLeft = 0.0
            End Select
            RaiseEvent LicenseChanged(Me, _License)
        End Set
    End Property


#End Region ' License

#Region "Dongle Data"

    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            ' VB string equality treats Nothing as "", so assigning Nothing over an empty name
            ' returns here; otherwise the value is stored, written to the dongle file, and a check
            ' is scheduled.
            If _UserName = value Then Return
            _UserName = value
            If _UserName Is Nothing Then _UserName = ""

            cXml.Modify(fiDongle.FullName, "Dongle", "UserName", "Value", _UserName)
            CheckLicense()
        End Set
    End Property

    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            If _Password = value Then Return
            _Password = value
            If _Password Is Nothing Then _Password = ""

            ' Only this setter and UpdatePassword create the dongle folder. The constructor runs
            ' UpdatePassword first, so the folder exists before the UserCode and UserName setters
            ' write.
            CreateDirectories(fiDongle.Directory)
            cXml.Modify(fiDongle.FullName, "Dongle", "Password", "Value", _Password)
            CheckLicense()
        End Set
    End Property

    Public Property UserCode As String
        Get
            Return _UserCode
        End Get
        Set(value As String)
            If _UserCode = value Then Return
            _UserCode = value
            If _UserCode Is Nothing Then _UserCode = ""

            cXml.Modify(fiDongle.FullName, "Dongle", "UserCode", "Value", _UserCode)
            CheckLicense()
        End Set
    End Property

    Public Property Ready As Boolean
        Get
            Return _Ready
        End Get
        Set(value As Boolean)
            If _Ready = value Then Return
            _Ready = value

            CheckLicense()
        End Set
    End Property

#End Region ' Dongle Data

#Region "Register"

    ''' <summary>
    ''' Restarting the timer delays the request by 1 to 56 ms and collapses repeated calls into one
    ''' request.
    ''' </summary>
    Public Sub Register()
        TmrWebsiteReader.Stop()
        TmrWebsiteReader.Start()
    End Sub

    Private Sub TmrWebsiteReader_Tick(sender As Object, e As EventArgs) Handles TmrWebsiteReader.Tick
        TmrWebsiteReader.Stop()
        ' The WebClient is created once and reused; assigning the WithEvents field connects its
        ' DownloadStringCompleted event to the handler below.
        If WC Is Nothing Then WC = New WebClient
        Dim uriObject As New System.Uri(My.Settings.LicenseServerUrl & "?" _
                                        & "username=" & UserName &
                                        "&password=" & Password &
                                        "&application=" & ApplicationTitle() &
                                        "&version=" & ApplicationVersion() &
                                        "&computer=" & My.Computer.Name &
                                        "&utcnow=" & DateTime.UtcNow.Ticks.ToString)
        WC.DownloadStringAsync(uriObject)
    End Sub

    Private Sub WC_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs) Handles WC.DownloadStringCompleted
        ' A WebException only shows a message and leaves the license state alone. Any other error
        ' falls back to a local code 30 days from now, which the UserCode setter saves and checks.
        If TypeOf (e.Error) Is Net.WebException Then
            System.Windows.MessageBox.Show("Cannot connect to the license service" & vbNewLine & "Please make sure that your computer is connected to the internet or try again later.")
        Else
            If e IsNot Nothing AndAlso e.Error Is Nothing Then
                ParseWebContent(e.Result)
            Else
                'Local Try
                UserCode = DateTime.Now.AddDays(30).Ticks.ToString()
            End If
        End If
    End Sub

    Private Sub ParseWebContent(value As String)
        Dim readString As String = value

        ' Extract infos from the response
        Dim UtcCount As Long
        ' The server time is the text between the markers BC and R. It is kept and persisted only
        ' when within three days of local UTC: 2 days apart is accepted, while 4 days apart keeps
        ' the earlier stored value.
        If readString.Contains("BC") AndAlso readString.Contains("R") Then
            readString = ExtractStringFromString(readString, 0, "BC", "R")
            If Long.TryParse(readString, UtcCount) Then

                Dim dateValue As New DateTime(UtcCount)
                Dim diff As Long = DateTime.UtcNow.Subtract(dateValue).Ticks
                If Math.Abs(diff) < TimeSpan.FromDays(3.0).Ticks Then
                    _LastServerUtc = UtcCount
                    My.Settings.LastUtcValue = UtcCount
                    My.Settings.Save()
                Else
                    UtcCount = 0
                End If
            Else
                UtcCount = 0
            End If
        End If

        ' The new user code comes from the full response between AC and R; its setter saves it and
        ' schedules a check, in addition to the immediate check below.
        If value.Contains("AC") AndAlso value.Contains("R") Then
            readString = ExtractStringFromString(value, 0, "AC", "R")
            UserCode = readString
        End If

        CheckLicenseNow()
    End Sub

#End Region ' Register

#Region "Sub-Routines"

    Private Sub UpdateUserCode()
        Dim Result As String = ""
        ' Assigns through the property only when ReadSingleValue reports True; an unchanged value
        ' skips the file write and the check.
        If cXml.ReadSingleValue(fiDongle.FullName, "Dongle", "UserCode", "Value", Result, _UserCode) Then
            UserCode = Result
        End If
    End Sub

    Private Sub UpdateUserName()
        ' The user name is the MD5 hash of the computer name plus the OS name, so it stays the
        ' same on one machine and changes if either changes.
        Dim Result As String = My.Computer.Name & My.Computer.Info.OSFullName
        Result = MD5Hash(Result)
        UserName = Result
    End Sub

    Private Sub UpdatePassword()
        Dim Result As String = ""
        CreateDirectories(fiDongle.Directory)
        If cXml.ReadSingleValue(fiDongle.FullName, "Dongle", "Password", "Value", Result, _Password) Then
            Password = Result
        End If

        ' An empty or missing password is replaced by "TB", the current UTC ticks and "E", and the
        ' setter writes it to the dongle file.
        If String.IsNullOrEmpty(Password) Then Password = GenerateNewPassword()
    End Sub

    Private Function GenerateNewPassword() As String
        Return "TB" & DateTime.UtcNow.Ticks.ToString & "E"
    End Function

#End Region ' Sub-Routines

    Public Sub New()
        _LastServerUtc = My.Settings.LastUtcValue

        ' Timers are created before the Update calls because every setter those calls reach
        ' restarts TmrStartCheckLicenseCheck; their ticks run on the dispatcher of the
        ' constructing thread.
        TmrStartCheckLicenseCheck = New DispatcherTimer
        TmrStartCheckLicenseCheck.Interval = TimeSpan.FromMilliseconds(10)

        TmrWebsiteReader = New DispatcherTimer
        ' Rnd returns values from 0 up to but not including 1, so the delay lies between 1 and
        ' just under 56 ms.
        TmrWebsiteReader.Interval = TimeSpan.FromMilliseconds(1 + Rnd() * 55)

        UpdatePassword()
        UpdateUserCode()
        UpdateUserName()
    End Sub

End Class
