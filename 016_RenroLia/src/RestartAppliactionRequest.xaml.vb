Imports System.Windows
Imports System.Windows.Controls
Class RestartAppliactionRequest
    Enum AnswerEnum
        UnKnown
        Yes
        No
    End Enum
    ''' <summary>
    ''' Stays UnKnown until a button is pressed or the window closes.
    ''' </summary>
    Public Answer As AnswerEnum = AnswerEnum.UnKnown
    Event OnAnswer(ByVal Answer As AnswerEnum)

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnYes.Click
        Answer = AnswerEnum.Yes
        RaiseEvent OnAnswer(Answer)
    End Sub

    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNo.Click
        Answer = AnswerEnum.No
        RaiseEvent OnAnswer(Answer)

    End Sub

    ''' <summary>
    ''' A close without a button press sets the answer to No and raises OnAnswer, so listeners
    ''' get a single event.
    ''' </summary>
    Private Sub RestartAppliactionRequest_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Answer = AnswerEnum.UnKnown Then
            Answer = AnswerEnum.No
            RaiseEvent OnAnswer(Answer)
        End If
    End Sub
End Class
