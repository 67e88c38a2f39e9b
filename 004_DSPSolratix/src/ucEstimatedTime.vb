' Displays a progress bar and a remaining-time estimate for a run that moves FCurrent from FMin
' toward FMax. Each Update call extrapolates the time left from the time elapsed since the last
' reset. A value near FMin restarts the clock. The control becomes visible only after more than
' six consecutive updates, checked by a 2 second timer. A 6 second timeout hides it again when
' updates stop.
Imports System.Windows.Threading

Public Class ucEstimatedTime
    Private DtStart As Date = Date.Now
    Private WithEvents TmrVis As DispatcherTimer
    Private Vis As Boolean = False
    Private WithEvents TmrVisOffTimeout As DispatcherTimer
    ''' <summary>
    ''' Number of updates since the last reset, capped at 10; it must exceed 6 for the control to be
    ''' shown.
    ''' </summary>
    Private VisCounter As Integer = 0

    Public Sub Update(FMin As Double, FMax As Double, FCurrent As Double)
        Dim Diff As Double = FMax - FMin

        ' A current value within a thousandth of the span above FMin counts as a restart, for
        ' example 1 or less on a 0 to 1000 range.
        If (FMin > FMax) OrElse (FCurrent <= FMin + Diff / 1000) Then
            DtStart = Date.Now
            Vis = False
            VisCounter = 0
        Else
            Dim PercentageDone As Double = (FCurrent - FMin) / Diff * 100
            If Double.IsNaN(PercentageDone) Then PercentageDone = 0
            If Double.IsInfinity(PercentageDone) Then PercentageDone = 0


            Progress1.Value = PercentageDone

            Dim Elapsed As TimeSpan = Date.Now.Subtract(DtStart)
            ' Example: 0 to 1000 at 250 is 25 percent; after 30 seconds the rest is 30 / 25 * 75 =
            ' 90 seconds, shown as 01:30.
            Dim RestoTime As TimeSpan = TimeSpan.FromSeconds(Elapsed.TotalSeconds / PercentageDone * (100 - PercentageDone))


            ' From one hour up the hours are shown: 3700 seconds gives 01h 01:40.
            If Math.Floor(RestoTime.TotalHours) > 0 Then
                txtEstTime.Text = String.Format("{0:00}h {1:00}:{2:00}", Math.Floor(RestoTime.TotalHours), RestoTime.Minutes, RestoTime.Seconds)
            Else
                txtEstTime.Text = String.Format("{0:00}:{1:00}", RestoTime.Minutes, RestoTime.Seconds)
            End If


            Vis = True

            If PercentageDone > 99 Then
                Vis = False
                VisCounter = 0
            Else
                Vis = True
                If VisCounter < 10 Then VisCounter += 1
            End If

        End If


        ' Each update arms the show check and restarts the hide timeout, so the control stays up
        ' only while updates keep arriving.
        TmrVis.Start()
        TmrVisOffTimeout.Stop()
        TmrVisOffTimeout.Start()
    End Sub

    Public Sub New()
        InitializeComponent()

        TmrVis = New DispatcherTimer
        TmrVis.Interval = TimeSpan.FromSeconds(2)

        TmrVisOffTimeout = New DispatcherTimer
        TmrVisOffTimeout.Interval = TimeSpan.FromSeconds(6)

        Me.Visibility = Visibility.Hidden

    End Sub

    Private Sub TmrVis_Tick(sender As Object, e As EventArgs) Handles TmrVis.Tick
        TmrVis.Stop()

        If VisCounter > 6 And Vis Then
            Me.Visibility = Visibility.Visible
        Else
            Me.Visibility = Visibility.Hidden
            VisCounter = 0
        End If


    End Sub

    Private Sub ucEstimatedTime_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Zero span and zero current take the reset branch and start the timers, so the control
        ' stays hidden at load.
        Update(0, 0, 0)
    End Sub

    Private Sub TmrVisOffTimeout_Tick(sender As Object, e As EventArgs) Handles TmrVisOffTimeout.Tick
        TmrVisOffTimeout.Stop()
        Me.Visibility = Visibility.Hidden

    End Sub
End Class
