Imports DSP___AdvCalcer

Public Class AdvCalcerTests

    ''' <summary>
    ''' Step size = Ceiling(|F2 - F1| / StepCount) while Run is on; a StepCount of 0 keeps the old
    ''' value; with Run off the manual SingleStepFrequency is taken.
    ''' </summary>
    <Theory>
    <InlineData(100, 250, 4, True, 7, 150, 38)>
    <InlineData(250, 100, 4, True, 7, 150, 38)>
    <InlineData(100, 250, 0, True, 7, 150, 0)>
    <InlineData(100, 250, 4, False, 7, 150, 7)>
    Public Sub CalcNow_StepRule(f1 As Double, f2 As Double, steps As Integer, run As Boolean, manual As Double, diff As Double, stepSize As Double)
        Dim c As New clsAdvCalcer With {.Connect = True, .SingleStepFrequency = manual}
        c.Run = run
        c.StepCount = steps
        c.Frequency1 = f1
        c.Frequency2 = f2
        RunDispatcher(150)
        Assert.Equal(diff, c.FrequencyDiff)
        Assert.Equal(stepSize, c.AutoSingleStepFrequency)
    End Sub

    <Fact>
    Public Sub ManualStepChange_WithRunOff_IsTakenOver()
        Dim c As New clsAdvCalcer With {.Connect = True, .SingleStepFrequency = 7}
        RunDispatcher(50)
        Assert.Equal(7.0, c.AutoSingleStepFrequency)
    End Sub
End Class
