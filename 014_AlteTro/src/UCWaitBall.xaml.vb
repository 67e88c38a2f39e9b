' Shows a wait indicator while its Run dependency property is True. Setting Run to True restarts
' three storyboards (two balls and a blink) and makes the control visible. The three Completed
' handlers restart their storyboards to make them loop. The first ball's handler collapses the
' control once Run is False, and the other two loops stop when the control is no longer visible.
' Setting Run to False therefore hides the control only at the end of the current first-ball
' cycle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
''' <summary>
''' Lógica de interacción para ucWaitBall.xaml
''' </summary>
Partial Public Class ucWaitBall
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' The default is False, and every change goes through the shared callback to the instance
    ''' method.
    ''' </summary>
    Public Shared ReadOnly RunProperty As DependencyProperty = DependencyProperty.Register("Run", GetType(Boolean), _
        GetType(ucWaitBall), _
        New FrameworkPropertyMetadata(False, New PropertyChangedCallback( _
        AddressOf OnRunChanged)))

    Public Property Run() As Boolean
        Get
            Return CBool(GetValue(RunProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(RunProperty, value)
        End Set
    End Property

    Private Shared Sub OnRunChanged( _
        ByVal d As DependencyObject, _
        ByVal e As DependencyPropertyChangedEventArgs)

        ' Inside the callback Run already holds the new value, so it equals e.NewValue.
        Dim myUC As ucWaitBall = CType(d, ucWaitBall)
        myUC.OnRunChanged(CBool(e.OldValue), myUC.Run)
    End Sub

    Protected Overridable Sub OnRunChanged(ByVal oldRun As Boolean, _
                                           ByVal newRun As Boolean)
        If newRun Then


            ' Calling Stop before Begin restarts each storyboard from the start, even if it was in
            ' the middle of a run.
            Dim sbBall1 As Storyboard = CType(Ell1.FindResource("Storyxboard1"), Storyboard)
            sbBall1.Stop()
            Dim sbBall2 As Storyboard = CType(Ell2.FindResource("Storyxboard2"), Storyboard)
            sbBall2.Stop()

            ' Visibility is set before Begin because the looping handlers test it before they
            ' restart.
            Visibility = Visibility.Visible
            sbBall1.Begin()
            sbBall2.Begin()

            Dim sbBlink As Storyboard = CType(RedBlink.FindResource("Storyxboard3"), Storyboard)
            sbBlink.Stop()
            sbBlink.Begin()
            sbBlink.Begin()
        Else
        End If
    End Sub

    Private Sub DoubleAnimationUsingKeyFrames1_Completed(ByVal sender As Object, ByVal e As EventArgs)

        ' Run being False here is what ends the animation: collapsing the control also stops the
        ' other two loops at their next completion.
        If Not Run Then

            Visibility = Visibility.Collapsed

        Else
            Dim sbBall1 As Storyboard = CType(Ell1.FindResource("Storyxboard1"), Storyboard)
            sbBall1.Stop()
            sbBall1.Begin()
        End If
    End Sub

    Private Sub DoubleAnimationUsingKeyFrames2_Completed(ByVal sender As Object, ByVal e As EventArgs)

        ' This loop ends once the first ball's handler has collapsed the control.
        If Visibility <> Visibility.Visible Then Exit Sub

        Dim sbBall2 As Storyboard = CType(Ell2.FindResource("Storyxboard2"), Storyboard)
        sbBall2.Stop()
        sbBall2.Begin()
    End Sub


    Private Sub Storyboard3_Completed(ByVal sender As Object, ByVal e As EventArgs)
        If Visibility <> Visibility.Visible Then Exit Sub
        Dim sbRedBlink As Storyboard = CType(RedBlink.FindResource("Storyxboard3"), Storyboard)
        sbRedBlink.Stop()
        sbRedBlink.Begin()
    End Sub


End Class
