' Shows an animated waiting indicator driven by the Run dependency property. Setting Run to True
' makes the control visible and restarts three storyboards from the resources of Ell1, Ell2 and
' RedBlink, and their Completed handlers restart them in a loop. Setting Run to False stops
' nothing directly: the control collapses when the first storyboard next completes, and the other
' two stop looping once it is no longer visible.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Public Class ucWaitBall
  Public Shared ReadOnly RunProperty As DependencyProperty =
                           DependencyProperty.Register("Run", GetType(Boolean), GetType(ucWaitBall),
                           New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnRunChanged)))

  Private Shared Sub OnRunChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim c As ucWaitBall = d
    ' Forwards the current Run value as the new value to the overridable instance method.
    c.OnRunChanged(e.OldValue, c.Run)
  End Sub
  Public Sub New()
    InitializeComponent()

  End Sub
  Public Property Run As Boolean
    Get
      Return GetValue(RunProperty)
    End Get
    Set(value As Boolean)
      SetValue(RunProperty, value)
    End Set
  End Property
  Protected Overridable Sub OnRunChanged(oldRun As Boolean, newRun As Boolean)
    If newRun = True Then
      Dim oSB1 = CType(Ell1.FindResource("Storyxboard1"), Storyboard)
      ' Each storyboard is stopped before Begin so it restarts from its first frame even if it is
      ' already running.
      oSB1.Stop()
      Dim oSB2 = CType(Ell2.FindResource("Storyxboard2"), Storyboard)
      oSB2.Stop()
      Me.Visibility = Visibility.Visible
      oSB1.Begin()
      oSB2.Begin()

      Dim oSB3 = CType(RedBlink.FindResource("Storyxboard3"), Storyboard)
      oSB3.Stop()
      oSB3.Begin()
      oSB3.Begin()


    End If
  End Sub
  Private Sub DoubleAnimationUsingKeyFrames1_Completed(sender As Object, e As EventArgs)
    If Run = False Then
      Visibility = Visibility.Collapsed
    Else
      Dim oSB1 = CType(Ell1.FindResource("Storyxboard1"), Storyboard)
      oSB1.Stop()
      oSB1.Begin()
    End If

  End Sub


  Private Sub DoubleAnimationUsingKeyFrames2_Completed(sender As Object, e As EventArgs)
    ' This loop ends only after the first storyboard's handler has collapsed the control.
    If Visibility = Visibility.Visible Then
      Dim oSB2 = CType(Ell2.FindResource("Storyxboard2"), Storyboard)
      oSB2.Stop()
      oSB2.Begin()

    End If

  End Sub

  Private Sub Storyboard3_Completed(sender As Object, e As EventArgs)
    If Visibility = Visibility.Visible Then
      Dim oSB3 = CType(RedBlink.FindResource("Storyxboard3"), Storyboard)
      oSB3.Stop()
      oSB3.Begin()

    End If
  End Sub
End Class
