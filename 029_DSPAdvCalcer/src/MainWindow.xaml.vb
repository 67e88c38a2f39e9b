''' <summary>
''' Creates a calculator and switches it on, then pushes the text box contents into it on every edit
''' and shows its automatic step frequency whenever it reports a change.
''' </summary>
Class MainWindow
    Private WithEvents cCalc As clsAdvCalcer

    Private Sub cCalc_PropertyChanged(ClassGuid As String) Handles cCalc.PropertyChanged
        txtDiff.Text = cCalc.AutoSingleStepFrequency.ToString
    End Sub

    ''' <summary>
    ''' Assignments run in order, so text that fails to convert stops the later fields too, and they
    ''' keep their previous values.
    ''' </summary>
    Private Sub txtF1_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCnt.TextChanged, txtF2.TextChanged, txtF1.TextChanged
        Try
            cCalc.Frequency1 = txtF1.Text
            cCalc.Frequency2 = txtF2.Text
            cCalc.StepCount = txtCnt.Text

        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()
        InitializeComponent()
        cCalc = New clsAdvCalcer
        cCalc.Connect = True
        cCalc.Run = True
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Setting the text raises TextChanged, so the calculator starts with a step count of 15.
        txtCnt.Text = 15
    End Sub
End Class
