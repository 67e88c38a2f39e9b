''' <summary>
''' clsValueSettingsStringParser: the settings string a plugin's value carries decides the toolbar
''' button's default and checked state in MainWindow.AddNewPluginControl.
''' </summary>
Public Class ValueSettingsParserTests

    ''' <summary>
    ''' A "|" list spans indexes 0 to count − 1 in steps of 1. The default is the index of the last
    ''' starred item ("*a|b|*c" gives 2), or 0 when no item is starred, and the items keep their
    ''' "*".
    ''' </summary>
    <Theory>
    <InlineData("a|*b|c", 1)>
    <InlineData("*a|b|*c", 2)>
    <InlineData("Off|On", 0)>
    Public Sub OptionList_ItemsKeepStar_DefaultIsLastStarredIndex(settings As String, expectedDefault As Integer)
        Dim p As New clsValueSettingsStringParser(settings)
        Assert.True(p.IsOptionList)
        Assert.Equal(settings.Split("|"c), p.OptionList.ToArray())
        Assert.Equal(0.0F, p.Minimum)
        Assert.Equal(CSng(p.OptionList.Count - 1), p.Maximum)
        Assert.Equal(1.0F, p.Interval)
        Assert.Equal(CSng(expectedDefault), p.Default)
    End Sub

    <Fact>
    Public Sub NumericForm_ReadsFieldsByPosition_AndRangeCountsSteps()
        Dim p As New clsValueSettingsStringParser("0;10;2;4;Off|On")
        Assert.False(p.IsOptionList)
        Assert.Equal({0.0F, 10.0F, 2.0F, 4.0F}, {p.Minimum, p.Maximum, p.Interval, p.Default})
        Assert.Equal({"Off", "On"}, p.OptionList.ToArray())
        ' Here Range equals (10 − 0) / 2 = 5 steps.
        Assert.Equal(5.0F, p.Range)
    End Sub

    ''' <summary>
    ''' A field that does not parse ("x", or the empty interval) stays 0. In "a|b;3" the "|" sits
    ''' inside the first field, so the string is no option list and the list stays empty.
    ''' </summary>
    <Theory>
    <InlineData("x;5;;7", 0.0F, 5.0F, 0.0F, 7.0F)>
    <InlineData(Nothing, 0.0F, 0.0F, 0.0F, 0.0F)>
    <InlineData("a|b;3", 0.0F, 3.0F, 0.0F, 0.0F)>
    Public Sub NumericForm_UnparsedOrMissingFieldsStayZero(settings As String, min As Single, max As Single, interval As Single, def As Single)
        Dim p As New clsValueSettingsStringParser(settings)
        Assert.False(p.IsOptionList)
        Assert.Equal({min, max, interval, def}, {p.Minimum, p.Maximum, p.Interval, p.Default})
        Assert.Empty(p.OptionList)
    End Sub

    <Theory>
    <InlineData("1", 1.0F)>
    <InlineData("", 0.0F)>
    <InlineData(Nothing, 0.0F)>
    <InlineData("On", 0.0F)>
    Public Sub GetValue_ParsesNumberOrGivesZero(text As String, expected As Single)
        ' Any text that is not a number, including an option name such as "On", reads as 0.
        Assert.Equal(expected, New clsValueSettingsStringParser("0;1;1;0").GetValue(text))
    End Sub
End Class
