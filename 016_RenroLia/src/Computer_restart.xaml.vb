' Reads the newest entries of the machine's System event log one second after the page starts, and
' turns what it finds into a status for the installer's page flow. Start arms the timer, the tick
' stops it and calls ReadLog, and ReadLog sets _Successfully, fills the two text boxes and raises
' Finished. Cancel stops the timer and sets the flag that the read loop checks.
Imports System.Text
Imports System.Security
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.ComponentModel

''' <summary>
''' Interaktionslogik für Computer_restart.xaml
''' </summary>
Partial Public Class Computer_restart
    Inherits Page
    Implements Install.IPage

    Public Event Finished As Install.IPage.FinishedEventHandler Implements Install.IPage.Finished

    Public Property Index As Integer Implements Install.IPage.Index

    ''' <summary>
    ''' logType names the event log to read; _Cancel is set by Cancel, cleared by Start, and checked
    ''' by ReadLog before each entry.
    ''' </summary>
    Dim logType As String = "System", _Cancel As Boolean
    Public Sub Cancel() Implements Install.IPage.Cancel
        TimerStart.Stop()
        _Cancel = True
    End Sub

    Public Sub Start() Implements Install.IPage.Start
        _Cancel = False
        ' Stopping first makes the one-second delay count from this call.
        TimerStart.Stop()
        TimerStart.Start()
    End Sub

    Public ReadOnly Property Successfully As SELREREX.Enumerations.ProcessEnum Implements Install.IPage.Successfully
        Get
            Return _Successfully
        End Get
    End Property
    ''' <summary>
    ''' The status is Processing while reading, then Exclamation if the collected text mentions
    ''' restart, otherwise Successfully; a True result from the process check overrides both with
    ''' Failed.
    ''' </summary>
    Private Sub ReadLog()
        Dim sb As New System.Text.StringBuilder
        _Successfully = SELREREX.Enumerations.ProcessEnum.Processing
        Try
            ' Open the log
            Dim log As New EventLog(logType, Environment.MachineName, "Event Log Sample")
            ' Display a header line.
            sb.AppendLine("Event log entries (maximum of 10), newest to oldest." & vbCrLf & vbCrLf)
            ' Index of the oldest entry to show: with 25 entries iStart is 15 and the loop reads
            ' indexes 24 down to 15, ten entries; with 4 entries it clamps to 0 and reads all
            ' four.
            Dim iStart = (log.Entries.Count - 10)
            If iStart < 0 Then iStart = 0
            For i As Integer = log.Entries.Count - 1 To iStart Step -1
                If _Cancel Then Exit For
                Dim entry As EventLogEntry = log.Entries.Item(i)
                sb.AppendLine("Event ID : " & entry.InstanceId)
                sb.AppendLine("Entry Type : " & entry.EntryType.ToString())
                sb.AppendLine("Message : " & entry.Message & vbCrLf)
            Next
        Catch ex As SecurityException
            ' The caller does not have the right to access the specified logs.
            sb.AppendLine("Security exception in reading the event log.")
        Catch ex As Exception
            ' Failures become text instead of escaping, so a status is still set and Finished is
            ' still raised.
            sb.AppendLine("Error accessing logs on the local machine.")
        End Try

        ' A "restart" in the entries just read asks for a restart.
        If sb.ToString.ToLower().Contains("restart") Then
            _Successfully = SELREREX.Enumerations.ProcessEnum.Exclamation
        Else
            _Successfully = SELREREX.Enumerations.ProcessEnum.Successfully
        End If
        ' The same builder is passed in, and the last argument is True only when
        ' AutoKillApplication equals 1.
        Dim blocked = clsFindAndKillProcess.IsCurrentProcessRunning(Application.MainApplicationExeName, sb, Application.AutoKillApplication = 1)
        If blocked Then _Successfully = SELREREX.Enumerations.ProcessEnum.Failed

        txtInfo.Text = sb.ToString
        ' Shows "True" only for a Failed status.
        txtResult.Text = (Successfully = SELREREX.Enumerations.ProcessEnum.Failed).ToString
        RaiseEvent Finished(Me, Successfully)
        Return
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        TimerStart = New Threading.DispatcherTimer
        ' The delay between Start and the log read.
        TimerStart.Interval = TimeSpan.FromSeconds(1)
    End Sub

    Private WithEvents TimerStart As Threading.DispatcherTimer

    Private _Successfully As SELREREX.Enumerations.ProcessEnum
    ''' <summary>
    ''' Bearbeitung
    ''' </summary>
    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        ' Stopped first so that ReadLog runs once per Start and not every second.
        TimerStart.Stop()
        ReadLog()
    End Sub
End Class
