' Asks a yes/no question in a topmost window that answers No by itself after a 20-second
' countdown. Either button, the countdown or closing the window sets Result and raises
' ResultReceived. The window does not close itself; whoever handles the event does that.
Imports System.Windows.Threading

Public Class WindowUninstallAll
    Enum ResultEnum
        UnKnown
        Yes
        No
    End Enum
    Public Event ResultReceived(ByVal sender As Object, ByVal Result As ResultEnum)
    ''' <summary>
    ''' Starts as UnKnown, the first enum member. The Closing handler uses that value to tell that
    ''' no answer was given yet.
    ''' </summary>
    Public Result As ResultEnum
    Private WithEvents TmrAutoClose As DispatcherTimer
    Private _HideCounter As Integer = 20

    Public Sub ShowWindow()
        Me.Show()
        Me.Activate()
        Me.Topmost = True

        'Timer starten
        Me._HideCounter = 20
        ' Each call builds a new timer, and the WithEvents field hooks its Tick to
        ' TmrAutoClose_Tick.
        Me.TmrAutoClose = New DispatcherTimer
        TmrAutoClose.Interval = TimeSpan.FromSeconds(1)
        TmrAutoClose.Start()
    End Sub

    Private Sub btnYes_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnYes.Click
        If TmrAutoClose IsNot Nothing Then TmrAutoClose.Stop()
        Result = ResultEnum.Yes
        Me.Topmost = False
        RaiseEvent ResultReceived(Me, Result)
    End Sub

    Private Sub btnNo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNo.Click
        If TmrAutoClose IsNot Nothing Then TmrAutoClose.Stop()
        Result = ResultEnum.No
        Me.Topmost = False
        RaiseEvent ResultReceived(Me, Result)
    End Sub

    Public Sub New()
        ' This call is required by designer.
        InitializeComponent()
    End Sub

    Private Sub TmrAutoClose_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmrAutoClose.Tick
        'Zähler runter zählen
        Me._HideCounter -= 1
        ' After the first tick this reads "Auto close in 19sec".
        txtAutoClose.Text = "Auto close in " & _HideCounter.ToString("0") & "sec"

        'Timer stopen
        If Me._HideCounter <= 0 Then
            TmrAutoClose.Stop()
            btnNo_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub WindowUninstallAll_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Result = ResultEnum.UnKnown Then btnNo_Click(Nothing, Nothing)
    End Sub
End Class
