''' <summary>
''' The playback rules that run without WPF: SystemPlugin's pause (DelayMs) and the recorder's lookup
''' of a property's latest recorded value. GoTo and applying steps go through Application.cStatic,
''' whose clsStatic holds WPF fields and cannot load under Mono.
''' </summary>
Public Class PlayRulesTests

    <Theory>
    <InlineData(60000, True)>
    <InlineData(0, False)>
    <InlineData(-5, False)>
    Public Sub DelayMs_StartsAPauseOnlyWhenPositive(delay As Integer, active As Boolean)
        Dim sp As New SystemPlugin With {.DelayMs = delay}
        Assert.Equal(active, sp.PauseActive)
        If active Then
            Assert.InRange(sp.GetPausePercent(), 0.0, 5.0)
        Else
            ' No pause: the progress bar stays empty.
            Assert.Equal(0.0, sp.GetPausePercent())
        End If
    End Sub

    <Fact>
    Public Sub Pause_EndsWhenItsTimeHasPassed()
        Dim sp As New SystemPlugin With {.DelayMs = 150}
        Assert.True(sp.PauseActive)
        Threading.Thread.Sleep(300)
        Assert.False(sp.PauseActive)
        Assert.Equal(100.0, sp.GetPausePercent())
    End Sub

    <Fact>
    Public Sub IsMessageActive_IsFalseWithoutMessage()
        Assert.False(New SystemPlugin().IsMessageActive())
    End Sub

    <Theory>
    <InlineData("P", "Vol", "2")>
    <InlineData("Q", "Vol", "9")>
    <InlineData("P", "Url", "a=b")>
    <InlineData("p", "Vol", "")>
    <InlineData("P", "Gain", "")>
    Public Sub CurrentStateOfProperty_ReturnsTheLatestRecordedValue(key As String, prop As String, expected As String)
        Dim steps As New ObservableCollection(Of Snapshot)
        Dim s1 As New Snapshot
        s1.PropList.Add("P|Vol=1")
        s1.PropList.Add("P|Url=a=b")
        s1.PropList.Add("P|Vol=2")
        Dim s2 As New Snapshot
        s2.PropList.Add("Q|Vol=9")
        steps.Add(s1)
        steps.Add(s2)
        Assert.Equal(expected, New clsPlayRecord().CurrentStateOfProperty(steps, key, prop))
    End Sub

End Class
