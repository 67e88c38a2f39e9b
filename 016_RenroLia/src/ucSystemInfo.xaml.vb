' Shows the screen resolutions and the application path as soon as the control loads, then gathers
' OS, CPU, network, IP, disk, memory and culture details on a BackgroundWorker and publishes them
' through the SysInfoString dependency property. The Loaded handler fills the text boxes first and
' then starts the worker. DoWork builds the text into the _Info field, and RunWorkerCompleted,
' which follows it, copies _Info to SysInfoString and logs it together with the resolution text.
' The buttons copy the application log to the clipboard or launch Windows diagnostic tools.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows

Public Class ucSystemInfo

#Region "Events and Properties"

    Public Event SystemInfosChanged(value As String)
    Private WithEvents TimerCalc As BackgroundWorker
    Public Shared ReadOnly SysInfoStringProperty As DependencyProperty = DependencyProperty.Register("SysInfoString", GetType(String), GetType(ucSystemInfo), New FrameworkPropertyMetadata(""))
    Public Property SysInfoString As String
        Get
            Return GetValue(SysInfoStringProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SysInfoStringProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Hand-off from the worker to the completed handler; if DoWork throws, it stays "-" and that
    ''' is what SysInfoString receives.
    ''' </summary>
    Private _Info As String = "-"

#End Region

#Region "UC init"

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Runs before the worker starts, so txtResolution is filled by the time RunWorkerCompleted
        ' logs its text.
        CalcInfos()
        TimerCalc = New BackgroundWorker
        TimerCalc.RunWorkerAsync()
    End Sub

#End Region

#Region "Function"

    ''' <summary>
    ''' Bytes free to the current user on the drive holding Program Files, or 0 when that drive is
    ''' not ready.
    ''' </summary>
    Private Function GetFreeDiscSpace() As Long
        Dim Path As String = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
        Dim Dir As New IO.DirectoryInfo(Path)
        Dim DriveX As New IO.DriveInfo(Dir.FullName)

        If DriveX.IsReady Then
            Return DriveX.AvailableFreeSpace
        Else
            Return 0
        End If

    End Function

    Private Sub CalcInfos()
        ' Any failing statement is skipped, so for example a failure in TrimPath leaves txtPath
        ' unchanged while the tooltip is still set.
        On Error Resume Next
        txtResolution.Text = ""
        Dim nr = 1
        ' Two monitors of 1920x1080 and 1280x1024 give "Screen 1: 1920x1080" and "Screen 2:
        ' 1280x1024", each followed by CRLF.
        For Each MyScreen As Forms.Screen In Forms.Screen.AllScreens

            txtResolution.Text += "Screen " & nr.ToString & ": " & MyScreen.Bounds.Width & "x" & MyScreen.Bounds.Height & vbCrLf
            nr += 1
        Next
        ' The visible text uses the trimmed path, while the tooltip below keeps the full one.
        txtPath.Text = "Current path: " & SELREREX.FileSystem.modFileSystem.TrimPath(New IO.DirectoryInfo(SELREREX.SystemMain.modSystem.AppPath), Nothing, 250)
        txtPath.ToolTip = "Current path: " & SELREREX.SystemMain.modSystem.AppPath
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub btnCopyLog_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyLog.Click
        Forms.Clipboard.Clear()
        Dim Log As New StringBuilder
        ' Each log entry becomes one CRLF-terminated line of the clipboard text.
        For Each LogLine As String In Application.LogList
            Log.AppendLine(LogLine)
        Next
        Forms.Clipboard.SetText(Log.ToString)
        Forms.MessageBox.Show("Log is set to your clipboard")
    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so it touches no controls and leaves its result in _Info.
    ''' </summary>
    Private Sub TimerCalc_DoWork(sender As Object, e As DoWorkEventArgs) Handles TimerCalc.DoWork
        System.Threading.Thread.Sleep(10)
        Dim InternalIp As String = SELREREX.Web.modWeb.IpAddress
        Dim ExternalIp As String = SELREREX.Web.modWeb.ReadExternalIp

        _Info = "OS: " & My.Computer.Info.OSFullName & " Ver. " & My.Computer.Info.OSVersion & vbCrLf &
                GetCpuString() & vbCrLf &
                "Network available: " & My.Computer.Network.IsAvailable & ", Name: " & My.Computer.Name & vbCrLf &
                "IP: " & InternalIp & " / " & ExternalIp & vbCrLf &
                "Available disc space: " & SELREREX.Math.modMath.BytesToKbMbGb(GetFreeDiscSpace) & vbCrLf &
                "Available memory: " & SELREREX.Math.modMath.BytesToKbMbGb(My.Computer.Info.AvailablePhysicalMemory) & vbCrLf &
                "Language: " & System.Globalization.CultureInfo.CurrentCulture.EnglishName & ", LCID: " & System.Globalization.CultureInfo.CurrentCulture.LCID & ", ISO: " & System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    End Sub

    ''' <summary>
    ''' Any exception keeps the text built so far, e.g. a failure in Is64BitSoftware yields "CPU
    ''' Hardware: x64, CPU Software: ".
    ''' </summary>
    Private Function GetCpuString() As String
        Dim Result As String = ""

        Try
            Result += "CPU Hardware: "
            If SELREREX.SystemMain.modSystem.Is64BitHardware Then
                Result += "x64"
            Else
                Result += "x86"
            End If
            Result += ", CPU Software: "
            If SELREREX.SystemMain.modSystem.Is64BitSoftware Then
                Result += "x64"
            Else
                Result += "x86"
            End If
        Catch ex As Exception

        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Raised after DoWork ends, whether it succeeded or failed.
    ''' </summary>
    Private Sub TimerCalc_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles TimerCalc.RunWorkerCompleted
        SysInfoString = _Info
        Application.Log("SystemInfo", SysInfoString & vbCrLf & "AppPath: " & SELREREX.SystemMain.modSystem.AppPath & vbCrLf & txtResolution.Text)
    End Sub

    Private Sub btnSystemInfo_Click(sender As Object, e As RoutedEventArgs) Handles btnSystemInfo.Click
        Try
            ' Launch failures, such as a missing executable, are silently ignored.
            Process.Start("msinfo32", "/computer")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnDeviceManager_Click(sender As Object, e As RoutedEventArgs) Handles btnDeviceManager.Click
        Try
            Process.Start("devmgmt.msc")
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
