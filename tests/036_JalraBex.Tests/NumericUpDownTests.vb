''' <summary>
''' The NumericUpDown plugins: a value kept within its settings and in step with its label.
''' </summary>
Public Class NumericUpDownTests

    <Fact>
    Public Sub ReadingValueInfoString_LeavesLaterValuesUnclamped()
        ' The editor reads every property when it places a node.
        Dim P As New clsNumericUpDownSingle
        P.Value = 5
        Dim Settings As String = P.ValueInfoString
        P.Value = 7
        Assert.Equal(7.0F, P.Value)
    End Sub

    <Theory>
    <InlineData(5.0F, 4.0F)>
    <InlineData(12.0F, 10.0F)>
    Public Sub Value_IsTrimmedBySettingsAndLabelFollows(ByVal Value As Single, ByVal Expected As Single)
        Dim P As New clsNumericUpDownSingle
        P.ValueInfoString = "0;10;2;0;"
        Dim Changes As Integer = 0
        AddHandler P.PropertyChanged, Sub(Guid As String) Changes += 1
        P.Value = Value
        Assert.Equal(Expected, P.Value)
        Assert.Equal(Expected.ToString, P.GuiInfo.ValueText)
        Assert.Equal(1, Changes)
        ' The same value again changes nothing.
        P.Value = Value
        Assert.Equal(1, Changes)
    End Sub

    <Theory>
    <InlineData("ab", "ab ")>
    <InlineData("abcdefg", "abcde")>
    Public Sub StringValue_IsTrimmedToTheLengthLimits(ByVal Value As String, ByVal Expected As String)
        Dim P As New clsNumericUpDownString
        P.Value = "start"
        P.ValueInfoString = "3;5;;;"
        P.Value = Value
        Assert.Equal(Expected, P.Value)
    End Sub

    ' Also after the label was set to Nothing, which puts a new label in its place.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub LabelEdits_ReachValueOnlyFromTheCurrentLabel(ByVal AfterANothingLabel As Boolean)
        Dim P As New clsNumericUpDownSingle
        If AfterANothingLabel Then P.GuiInfo = Nothing
        Dim OldLabel As clsGuiInfo = P.GuiInfo
        OldLabel.ValueText = "3"
        Assert.Equal(3.0F, P.Value)
        P.GuiInfo = New clsGuiInfo
        OldLabel.ValueText = "8"
        Assert.Equal(3.0F, P.Value)
        P.GuiInfo.ValueText = "6"
        Assert.Equal(6.0F, P.Value)
    End Sub

End Class
