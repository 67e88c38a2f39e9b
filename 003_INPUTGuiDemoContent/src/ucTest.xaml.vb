' A control that shows one of three images and can be clicked from code. Click arms it and raises
' btn1's Click event while it is inactive, then marks it active until Storyboard1 completes. A
' btn1 click that arrives while it is active and armed raises Catched once.
Imports System.Windows

Public Class ucTest

    Public Property IsActive As Boolean

    Public Event Catched(ByVal Sender As ucTest)

    Dim _En As Boolean


    Public Sub Click()
        _En = True
        If IsActive = False Then
            ' The routed event reaches btn1_Click while IsActive is still False, so this synthetic
            ' click never raises Catched itself.
            btn1.RaiseEvent(New RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, btn1))
            IsActive = True
        End If
    End Sub


    Private Sub Storyboard1_Completed(sender As Object, e As EventArgs) Handles Storyboard1.Completed
        IsActive = False
    End Sub

    Private Sub btn1_Click(sender As Object, e As RoutedEventArgs) Handles btn1.Click
        If IsActive = True And _En Then
            ' Disarming here limits Catched to one raise per Click call.
            _En = False
            RaiseEvent Catched(Me)
        End If
    End Sub

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        Dim pick As Single
        ' pick is in [0,3): 0.5 keeps img1, 1.5 keeps img2, and 2.5 keeps img3.
        pick = Rnd() * 3

        If pick <= 1 Then
            img2.Visibility = Visibility.Hidden
            img3.Visibility = Visibility.Hidden
        ElseIf pick <= 2 Then
            img1.Visibility = Visibility.Hidden
            img3.Visibility = Visibility.Hidden
        ElseIf pick <= 3 Then
            img1.Visibility = Visibility.Hidden
            img2.Visibility = Visibility.Hidden
        End If

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
End Class
