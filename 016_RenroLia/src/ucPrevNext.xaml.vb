' A WPF navigation bar for a step-by-step installer that raises Next, Previous and Exit events for
' its host to act on. A BackgroundWorker acts as a repeating timer: DoWork bumps an exit counter
' and sleeps, and the completion handler may raise MoveNext and then restarts the worker. The
' counter decides whether Exit asks for confirmation.
Imports System.ComponentModel
Imports System.Windows


Public Class ucPrevNext

    Public Event IsProcessingRequest(ByRef value As Boolean)
    Public Event MoveNext()
    Public Event MovePrevious()
    Public Event ExitApplication()

    ''' <summary>
    ''' Grows with each Next click and each worker cycle. Once it exceeds 1, Exit asks for
    ''' confirmation.
    ''' </summary>
    Private _SureExitRequest As Int32 = 0
    Private WithEvents TimerAutoInstall As BackgroundWorker
    ''' <summary>
    ''' Set at construction, so the first automatic advance waits more than 5 seconds after the
    ''' control is created.
    ''' </summary>
    Private _LastMoveNext As Date = Date.Now

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        _SureExitRequest += 1 'Just in case the user wants to exit
        RaiseEvent MoveNext()
    End Sub

    Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrevious.Click
        RaiseEvent MovePrevious()
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExit.Click
        ' At 0 or 1 Exit is raised at once. For example, one Next click plus one worker cycle
        ' gives 2, so the box appears and any answer but Yes cancels.
        If _SureExitRequest > 1 Then
            If System.Windows.MessageBox.Show("Sure to abort?", "Exit", System.Windows.MessageBoxButton.YesNoCancel) <> System.Windows.MessageBoxResult.Yes Then Exit Sub
        End If
        RaiseEvent ExitApplication()
    End Sub

    Private Sub btnEnableNext_Click(sender As Object, e As RoutedEventArgs) Handles btnEnableNext.Click
        ' While this button is visible, automatic advancing is suppressed, so pressing it also
        ' removes that block.
        Me.btnNext.IsEnabled = True : Me.btnEnableNext.Visibility = Windows.Visibility.Collapsed
    End Sub

    Public Sub New()

        InitializeComponent()
        TimerAutoInstall = New System.ComponentModel.BackgroundWorker
    End Sub
    Private Sub ucPrevNext_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The IsBusy check stops RunWorkerAsync from throwing if Loaded fires again while the
        ' worker runs.
        If Not TimerAutoInstall.IsBusy Then TimerAutoInstall.RunWorkerAsync()
        If Application.IsUninstaller = 1 Then
            Me.txtInstallButton.Text = "UNINSTALL"
        End If
    End Sub
    Private Sub TimerAutoInstall_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles TimerAutoInstall.DoWork
        ' Runs off the UI thread; the 2-second sleep sets the polling interval of the completion
        ' handler.
        _SureExitRequest += 1
        _SureExitRequest = Math.Min(9999, _SureExitRequest) 'Overflow protection
        System.Threading.Thread.Sleep(2000)
    End Sub

    Private Sub TimerAutoInstall_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles TimerAutoInstall.RunWorkerCompleted
        Try
            If Date.Now.Subtract(_LastMoveNext).TotalSeconds > 5 Then
                If Application.IsUninstaller = 1 Then
                    Me.txtInstallButton.Text = "UNINSTALL"
                End If
                If Me.chkManuInstall.IsChecked = False Then
                    If Me.chkAutoInstall.IsChecked = True Then
                        'CurrentProcess WPF must processing user actions before moving ahead automatically
                        Dim myUserActionsStatus As Boolean = True
                        Try
                            RaiseEvent IsProcessingRequest(myUserActionsStatus)
                        Catch ex As Exception
                            MessageBox.Show("#Error5043:TimerAutoInstall_RunWorkerCompleted")
                        End Try
                        ' A visible enable button counts as busy, so the control never
                        ' auto-advances past a locked Next.
                        If Me.btnEnableNext.Visibility = Visibility.Visible Then myUserActionsStatus = True
                        If myUserActionsStatus = False Then
                            Try
                                ' Stamping before raising means the next advance needs more than 5
                                ' seconds. With 2-second cycles, advances come about every 6
                                ' seconds.
                                _LastMoveNext = Date.Now
                                RaiseEvent MoveNext()
                            Catch ex As Exception
                                MessageBox.Show("#Error5044:TimerAutoInstall_RunWorkerCompleted")
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End Try
        ' Restarts even after an exception, so polling continues for the control's lifetime.
        TimerAutoInstall.RunWorkerAsync()

    End Sub

    Private Sub chkAutoInstall_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkAutoInstall.Checked
        Try
            ' Checking auto mode raises MovePrevious, not MoveNext.
            RaiseEvent MovePrevious()
        Catch ex As Exception
            MessageBox.Show("#Error5045:TimerAutoInstall_RunWorkerCompleted")
        End Try
    End Sub
End Class
