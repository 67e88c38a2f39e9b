' Decides every few seconds whether the application is licensed. It uses a device serial with a
' list of device unlock codes, or, when no serial is stored, a web device code with one web user
' code. Connecting reloads the codes from application settings and takes in a pending code file.
' Running starts a timer whose ticks call CalcNow, which compares codes against the square of a
' reference number plus 15 and writes LicenseOk. That setter then shows or hides the matching
' unlock window, whose CodeValue events feed new codes back and recheck at once.
Option Infer On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Animation


Public Class clsLicenseManager
    Inherits MAINInterface.TB.Projects.PluginManager.clsDspTemplate


    ''' <summary>
    ''' Starts one day in the past so the first failed check already exceeds the 30 second gap and
    ''' shows an unlock window immediately.
    ''' </summary>
    Dim CheckDateOk As Date = Date.Now.Subtract(TimeSpan.FromDays(1))
    ''' <summary>
    ''' Each tick runs CalcNow; LicenseCheckWindow sets the interval to 10 s while unlicensed and 30
    ''' s once licensed.
    ''' </summary>
    WithEvents TmrCheck As New System.Windows.Threading.DispatcherTimer

    Dim WithEvents WndCodeInputDevice As WndCodeInput
    Dim WithEvents WndCodeInputWeb As WebUnlock


    Dim StartDate As Date = Date.Now
    ''' <summary>
    ''' Grace period measured from StartDate, during which the LicenseOk setter turns every value
    ''' into true.
    ''' </summary>
    Dim tsInitTime As TimeSpan = TimeSpan.FromMinutes(10)


#Region "Language"

    Private WithEvents cLanguage As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011

    Private Sub cLanguage_LangageChanged(NewLanguage As TB_Language_Editor.TB.SystemMain.Language.clsWordItems) Handles cLanguage.LanguageChanged
        RefreshLanguage(False)
    End Sub

    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        RefreshLanguage(True)
    End Sub
    Public Property Language As TB_Language_Editor.TB.SystemMain.Language.ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As TB_Language_Editor.TB.SystemMain.Language.ILanguage)
            If cLanguage Is value Then Exit Property
            cLanguage = value
            OnPropertyChanged(Guid)
        End Set
    End Property

    ''' <summary>
    ''' Creates both unlock windows if needed and applies translated texts to them; does nothing
    ''' until a language is set and the manager is connected. When a title lookup fails, the window
    ''' keeps its current title.
    ''' </summary>
    Private Sub RefreshLanguage(AutoGenerateIfNotAvailable As Boolean)


        If cLanguage Is Nothing Then Exit Sub
        If Not _Connect Then Exit Sub


        If WndCodeInputWeb Is Nothing Then WndCodeInputWeb = New WebUnlock
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtUnlockSoftwareLabel", cLanguage, WndCodeInputWeb.txtUnlockSoftwareLabel, AutoGenerateIfNotAvailable)

        Dim TextValue = WndCodeInputWeb.Title
        If Not cLanguage.GetWord("DSP - LIcenseManager:clsLIcense:WndCodeInputWnd:Title", TextValue, AutoGenerateIfNotAvailable) Then TextValue = WndCodeInputWeb.Title
        WndCodeInputWeb.Title = TextValue


        If WndCodeInputDevice Is Nothing Then WndCodeInputDevice = New WndCodeInput
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtHardwareUnlockLabel", cLanguage, WndCodeInputDevice.txtHardwareUnlockLabel, AutoGenerateIfNotAvailable)

        TextValue = WndCodeInputDevice.Title
        If Not cLanguage.GetWord("DSP - LIcenseManager:clsLIcense:WndCodeInputDevice:Title", TextValue, AutoGenerateIfNotAvailable) Then TextValue = WndCodeInputDevice.Title
        WndCodeInputDevice.Title = TextValue

    End Sub


#End Region


    Sub New()
        ClassDescription = "lorsatro license manager"
        TmrCheck.Interval = TimeSpan.FromSeconds(10)
    End Sub

#Region "Connect/Run"

    Private _UseLargeLicense As Boolean = False
    Public Property UseLargeLicense() As Boolean
        Get
            Return _UseLargeLicense
        End Get
        Set(ByVal value As Boolean)
            If _UseLargeLicense = value Then Exit Property
            _UseLargeLicense = value
            OnPropertyChanged(Guid)
        End Set
    End Property


    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            MyBase.Connect = value

            If _Connect Then
                ' Resetting StartDate restarts the ten-minute grace period and the 30 second delay
                ' of the large-license rule on every connect.
                StartDate = Date.Now

                Try
                    ' Most setters skip empty values, so a blank setting leaves a known serial or
                    ' code in place; any error here is swallowed and connecting still completes.
                    MySettings.Default.Reload()
                    DeviceSerial = MySettings.Default.DeviceSerial
                    DeviceUserCode = MySettings.Default.DeviceUserCode
                    WebDeviceCode = MySettings.Default.WebDeviceCode
                    WebUserCode = MySettings.Default.WebUserCode

                    ' Runs after the settings are loaded, so a code from the file is appended to
                    ' the stored list rather than overwritten by it.
                    ReadDeviceUserCodeFromFile()

                Catch ex As Exception

                End Try

            End If


        End Set
    End Property

    ''' <summary>
    ''' Takes in a one-shot code file from the document folder: reads it as UTF-16 and filters it
    ''' with the digit set. When 2 to 998 characters remain, it appends them, saves the settings and
    ''' deletes the file, so the same code is not appended on the next connect. Errors are
    ''' swallowed.
    ''' </summary>
    Private Sub ReadDeviceUserCodeFromFile()
        Dim FI As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "FCODE.txt")
        If Not FI.Exists Then Exit Sub
        Try
            Dim S As String = My.Computer.FileSystem.ReadAllText(FI.FullName, System.Text.Encoding.Unicode)
            S = TB.String.modString.TrimToChars(S, "0123456789")

            If Not String.IsNullOrEmpty(S) Then

                If S.Length > 1 AndAlso S.Length < 999 Then
                    AppendDeviceUserCode(S)

                    MySettings.Default.Save()

                    Try
                        FI.Delete()
                    Catch ex As Exception

                    End Try

                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the semicolon-separated list, e.g. "111" plus "222" gives "111;222;" and an empty
    ''' list plus "222" gives "222;"; the setter then keeps only the newest 500 characters.
    ''' </summary>
    Private Sub AppendDeviceUserCode(ByVal W As String)
        Dim S As String = _DeviceUserCode
        If String.IsNullOrEmpty(S) Then S = ""
        If S.Length > 0 And Not S.EndsWith(";") Then
            S &= ";"
        End If
        DeviceUserCode = S & W & ";"
    End Sub

    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            MyBase.Run = value
            ' Stopping sets LicenseOk false, which during the grace period is still forced true,
            ' and runs LicenseCheckWindow either way.
            If _Run Then
                TmrCheck.Start()
            Else
                TmrCheck.Stop()
                LicenseOk = False
            End If

        End Set
    End Property


#End Region

    Private _WebDeviceCode As String
    Public Property WebDeviceCode() As String
        Get
            Return _WebDeviceCode
        End Get
        Set(ByVal value As String)
            If _WebDeviceCode = value Then Exit Property
            _WebDeviceCode = value
            OnPropertyChanged(Guid)
        End Set
    End Property

    Private _DeviceSerial As String
    Public Property DeviceSerial() As String
        Get
            Return _DeviceSerial
        End Get
        Set(ByVal value As String)
            ' Empty values are ignored so a blank setting never erases a known serial; a non-empty
            ' serial switches CalcNow and LicenseCheckWindow to the device path.
            If String.IsNullOrEmpty(value) Then Exit Property
            If _DeviceSerial = value Then Exit Property
            _DeviceSerial = value

            If Not String.IsNullOrEmpty(value) Then
                Try
                    MySettings.Default.DeviceSerial = _DeviceSerial
                    MySettings.Default.Save()
                Catch ex As Exception

                End Try
            End If

            OnPropertyChanged(Guid)
        End Set
    End Property

    Private _DeviceUserCode As String
    Public Property DeviceUserCode() As String
        Get
            Return _DeviceUserCode
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then Exit Property
            ' Keeps the newest 500 characters, so the oldest codes drop out first.
            If value.Length > 500 Then value = value.Substring(value.Length - 500)

            If _DeviceUserCode = value Then Exit Property
            If String.IsNullOrEmpty(value) Then Exit Property

            _DeviceUserCode = value

            Try
                MySettings.Default.DeviceUserCode = _DeviceUserCode
                MySettings.Default.Save()
            Catch ex As Exception

            End Try
            OnPropertyChanged(Guid)

        End Set
    End Property

    Private _WebUserCode As String
    Public Property WebUserCode() As String
        Get
            Return _WebUserCode
        End Get
        Set(ByVal value As String)
            If _WebUserCode = value Then Exit Property

            If Not String.IsNullOrEmpty(value) Then

                _WebUserCode = value

                Try
                    MySettings.Default.WebUserCode = _WebUserCode
                    MySettings.Default.Save()
                Catch ex As Exception

                End Try
            End If

            OnPropertyChanged(Guid)
        End Set
    End Property
    Private _DeviceName As String
    Public Property DeviceName() As String
        Get
            Return _DeviceName
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then Exit Property
            If _DeviceName = value Then Exit Property
            _DeviceName = value
            OnPropertyChanged(Guid)
        End Set
    End Property

    Private _LicenseOk As Boolean

    Public Property LicenseOk() As Boolean
        Get
            Return _LicenseOk
        End Get
        Set(ByVal value As Boolean)

            ' Within ten minutes of connecting, a failed check still yields true, e.g. at minute
            ' 4. LicenseCheckWindow runs on every set, even when the value is unchanged, so
            ' windows and timer interval follow each check.
            If Date.Now.Subtract(StartDate).TotalMinutes < tsInitTime.TotalMinutes Then value = True
            If _LicenseOk <> value Then
                _LicenseOk = value
                OnPropertyChanged(Guid)
            End If

            LicenseCheckWindow()

        End Set
    End Property

    ''' <summary>
    ''' Picks the web or device path by whether a serial is known. On success it stamps the time,
    ''' slows the timer to 30 s and hides that window. On failure it shows the window at most once
    ''' per 30 seconds since the last success or display, and keeps the timer at 10 s.
    ''' </summary>
    Private Sub LicenseCheckWindow()
        If String.IsNullOrEmpty(_DeviceSerial) Then
            'WebLicense
            If _LicenseOk Then
                CheckDateOk = Date.Now
                TmrCheck.Interval = TimeSpan.FromSeconds(30)
                If WndCodeInputWeb IsNot Nothing Then
                    WndCodeInputWeb.Hide()
                End If

            Else
                If Date.Now.Subtract(CheckDateOk).TotalSeconds > 30 Then
                    CheckDateOk = Date.Now
                    If WndCodeInputWeb Is Nothing Then WndCodeInputWeb = New WebUnlock
                    WndCodeInputWeb.Show()
                    RefreshLanguage(False)

                End If

                TmrCheck.Interval = TimeSpan.FromSeconds(10)

            End If

        Else
            'DeviceLicense
            If _LicenseOk Then
                CheckDateOk = Date.Now
                TmrCheck.Interval = TimeSpan.FromSeconds(30)
                If WndCodeInputDevice IsNot Nothing Then
                    WndCodeInputDevice.Hide()
                End If
            Else

                If Date.Now.Subtract(CheckDateOk).TotalSeconds > 30 Then
                    CheckDateOk = Date.Now
                    If WndCodeInputDevice Is Nothing Then WndCodeInputDevice = New WndCodeInput
                    WndCodeInputDevice.Show()
                    ' Shows the name and serial the entered code is checked against.
                    WndCodeInputDevice.txtDevice.Text = DeviceName & ":" & DeviceSerial
                    WndCodeInputDevice.TryToRestore()
                    RefreshLanguage(False)

                End If

                TmrCheck.Interval = TimeSpan.FromSeconds(10)

            End If

        End If

    End Sub

    ''' <summary>
    ''' The expected code is (reference + 15) squared, e.g. reference 5 requires code 400. The web
    ''' path compares the web device code stored in settings with the single web user code. The
    ''' device path scans the list and stops at the first code matching the serial. Non-numeric
    ''' values never match.
    ''' </summary>
    Private Sub CalcNow()
        Dim WVOK As Long
        Dim WVSER As Long

        Dim LOK As Boolean = False

        If String.IsNullOrEmpty(_DeviceSerial) Then
            If Long.TryParse(MySettings.Default.WebDeviceCode, WVOK) AndAlso Long.TryParse(_WebUserCode, WVSER) Then
                WVOK += 15
                WVOK *= WVOK
                LOK = WVSER = WVOK
            End If
        Else

            If String.IsNullOrEmpty(_DeviceUserCode) Then _DeviceUserCode = ""
            For Each W As String In _DeviceUserCode.Split(";"c)
                WVOK = 0
                If Not String.IsNullOrEmpty(W) Then
                    If Long.TryParse(_DeviceSerial, WVOK) AndAlso Long.TryParse(W, WVSER) Then
                        Try
                            WVOK += 15
                            WVOK *= WVOK
                            LOK = WVSER = WVOK
                            ' Rejects a zero result, e.g. serial -15 gives 0, so code 0 cannot
                            ' unlock.
                            If WVOK <= 0 Then LOK = False
                            If LOK Then Exit For
                        Catch ex As Exception
                            ex = ex
                        End Try
                    End If
                End If
            Next
        End If

        ' Large-license rule: a true LicenseOk is kept even when this check fails, but only if
        ' UseLargeLicense is on, 30 s have passed since connecting, and now is at most 10 hours
        ' after LargeLicenseDate. Otherwise the raw result is used, and a success stamps
        ' LargeLicenseDate, opening a new 10-hour window.
        Try

            Dim NowDate As Date = Date.Now
            Dim Acc As Boolean = True
            If Not UseLargeLicense Then
                Acc = False
            End If

            If Date.Now.Subtract(StartDate).TotalSeconds < TimeSpan.FromSeconds(30).TotalSeconds Then
                Acc = False
            End If

            If NowDate > MySettings.Default.LargeLicenseDate.AddHours(10) Then
                Acc = False
            End If

            If Acc Then
                ' Reading LicenseOk returns the previous result, so once true it stays true while
                ' the rule holds.
                LicenseOk = LicenseOk Or LOK
            Else
                LicenseOk = LOK
                If LOK Then
                    MySettings.Default.LargeLicenseDate = Date.Now
                    MySettings.Default.Save()
                End If
            End If

        Catch ex As Exception
            ' If reading or saving the settings fails, the raw result is used and the date is set
            ' without saving.
            LicenseOk = LOK
            Try
                MySettings.Default.LargeLicenseDate = Date.Now
            Catch ex2 As Exception

            End Try

        End Try
    End Sub

    Private Sub TmrCheck_Tick(sender As Object, e As EventArgs) Handles TmrCheck.Tick
        CalcNow()
    End Sub

    ''' <summary>
    ''' The entered code is added to the list, which the setter persists, and checked at once
    ''' instead of waiting for the next tick.
    ''' </summary>
    Private Sub WndCodeInput_CodeValue(ByVal W As String) Handles WndCodeInputDevice.CodeValue
        AppendDeviceUserCode(W)
        CalcNow()
    End Sub

    ''' <summary>
    ''' Replaces the single web code and checks at once; empty input is not stored.
    ''' </summary>
    Private Sub WndCodeInputWeb_CodeValue(ByVal W As String) Handles WndCodeInputWeb.CodeValue
        WebUserCode = W
        CalcNow()
    End Sub


End Class
