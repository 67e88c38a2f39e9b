' Checks how the ValueInfo classes read their settings string and snap values to steps from the
' minimum within the range.
Imports System.Drawing

''' <summary>
''' The settings string "Min;Max;Interval;Default;OptionList" of the ValueInfo classes (the plugins'
''' value limits, e.g. 036's NumericUpDown plugins) and how values are trimmed with it.
''' </summary>
Public Class ValueInfoTests

    <Theory>
    <InlineData(1.0F, 1.0F)>
    <InlineData(9.0F, 9.0F)>
    <InlineData(4.0F, 5.0F)>
    <InlineData(12.0F, 9.0F)>
    <InlineData(-3.0F, 1.0F)>
    Public Sub ValueInfoSingle_SnapsFromMinimumWithinRange(ByVal Value As Single, ByVal Expected As Single)
        Dim vi As New ValueInfoSingle
        vi.ValueSettingsString = "1;9;4;5;"
        Assert.Equal(1.0F, vi.Minimum)
        Assert.Equal(9.0F, vi.Maximum)
        Assert.Equal(5.0F, vi.Default)
        ' Steps of 4 from 1 give 1, 5 and 9: 4 snaps to 5, while 12 and -3 clamp to 9 and 1.
        Assert.Equal(Expected, vi.Trimvalue(Value))
    End Sub

    <Fact>
    Public Sub ValueInfoSingle_OptionListGivesIndexRangeAndStarredDefault()
        Dim vi As New ValueInfoSingle
        vi.ValueSettingsString = "Low|*Mid|High"
        Assert.Equal(0.0F, vi.Minimum)
        Assert.Equal(2.0F, vi.Maximum)
        Assert.Equal(1.0F, vi.Default)
        ' The option list comes back as written, star included, and its starred item, index 1, is
        ' the default.
        Assert.Equal("Low|*Mid|High", vi.OptionList)
    End Sub

    ''' <summary>
    ''' The field-name template holds no numbers, so like the empty string it counts as no settings.
    ''' </summary>
    <Theory>
    <InlineData("MINIMUM;MAXIMUM;INTERVAL;DEFAULT;OPTIONLIST", False)>
    <InlineData("", False)>
    <InlineData("a|b", True)>
    <InlineData("0;10;1;0;", True)>
    Public Sub SettingsAvailable_OnlyWithNumbersOrAnOptionList(ByVal Settings As String, ByVal Expected As Boolean)
        Dim vi As New ValueInfoSingle
        vi.ValueSettingsString = Settings
        Assert.Equal(Expected, vi.SettingsAvailable)
    End Sub

    <Fact>
    Public Sub ValueInfoSizeFAndRectangleF_SnapFromMinimumWithinRangeOnEachComponent()
        Dim vi As New ValueInfoSizeF
        ' Components are joined with "," inside a field, as ";" separates the fields.
        vi.ValueSettingsString = "1,1;99,99;10,10;5,5"
        ' Width 123 clamps to 99. Height 47 lies 46 above 1, the nearest step is 50, so it becomes
        ' 51.
        Assert.Equal(New SizeF(99, 51), vi.Trimvalue(New SizeF(123, 47)))

        Dim rect As New ValueInfoRectangleF
        rect.ValueSettingsString = "1,1,1,1;8,8,8,8;4,4,4,4"
        ' With steps at 1 and 5, X 4 and height 4 become 5, Y 12 clamps to 8 and width 8 stays.
        Assert.Equal(New RectangleF(5, 8, 8, 5), rect.Trimvalue(New RectangleF(4, 12, 8, 4)))
    End Sub

End Class
