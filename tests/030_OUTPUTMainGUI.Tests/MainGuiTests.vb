' Checks how a value's settings string selects its submenu control and how the string is parsed.
' It also covers the window-title join, the button-layout key lookup and the XML escaping round
' trip. Gui wraps a settings string in a ValueInfoSingle inside a clsGuiInfo, which is the shape
' GetButtonType reads.
Imports CALNELIA.Conversions

Public Class ValueSettingsTests

    Private Shared Function Gui(settings As String) As clsGuiInfo
        Dim vi As New ValueInfoSingle
        vi.ValueSettingsString = settings
        Return New clsGuiInfo With {.ValueInfo = vi}
    End Function

    ' Which control a plugin value gets in the submenu.
    <Theory>
    <InlineData("Low|*Mid|High", ButtonType.OptionList)>
    <InlineData("0;1;1;0", ButtonType.CheckBox)>
    <InlineData("0;10;0.5;2", ButtonType.NummericUpDown)>
    <InlineData("0;100;0;0", ButtonType.LEDSegment)>
    <InlineData("", ButtonType.Unknown)>
    Public Sub GetButtonType_PicksTheControlForTheSettings(settings As String, expected As ButtonType)
        ' Pipe lists give OptionList. Semicolon strings are min;max;step;default: 0;1;1;0 gives
        ' CheckBox, a 0.5 step gives NummericUpDown, step 0 gives LEDSegment, and an empty string
        ' gives Unknown.
        Assert.Equal(expected, ValueSettingsStringParser.GetButtonType(Gui(settings)))
    End Sub

    <Fact>
    Public Sub GetButtonType_WithoutValueInfo_IsUnknown()
        Assert.Equal(ButtonType.Unknown, ValueSettingsStringParser.GetButtonType(New clsGuiInfo()))
    End Sub

    <Fact>
    Public Sub Parser_PipeList_MarksTheStarredDefault()
        Dim p As New ValueSettingsStringParser("a|*b|c")
        Assert.True(p.IsOptionList)
        Assert.Equal(New String() {"a", "*b", "c"}, p.OptionList.ToArray())
        ' Maximum is the last index, 2 for three options. Default is the index of the starred
        ' entry, 1 for *b, while OptionList keeps the star.
        Assert.Equal(2.0F, p.Maximum)
        Assert.Equal(1.0F, p.Default)
    End Sub

    <Fact>
    Public Sub Parser_SemicolonForm_ReadsNumbersAndOptions()
        Dim p As New ValueSettingsStringParser("1;5;0.5;3;x|y")
        Assert.False(p.IsOptionList)
        Assert.Equal(1.0F, p.Minimum)
        Assert.Equal(5.0F, p.Maximum)
        Assert.Equal(0.5F, p.Interval)
        Assert.Equal(3.0F, p.Default)
        ' Range 8 matches (5 − 1) / 0.5, the step count. The pipe-separated fifth field becomes
        ' OptionList.
        Assert.Equal(8.0F, p.Range)
        Assert.Equal(New String() {"x", "y"}, p.OptionList.ToArray())
    End Sub

End Class

Public Class MainGuiHelperTests

    ' SETMAINWINDOWTITLE parts are joined with " - "; empty parts leave no extra separator.
    <Fact>
    Public Sub WindowTitle_JoinsNonEmptyParts()
        Dim t As New MainWindowTitleDictionary()
        t.AddTitleItem("FlowControl", "Scanner")
        t.AddTitleItem("Device", "")
        ' The empty Device part adds no separator, so only the prefix and Scanner remain.
        Assert.Equal("F-SCANT 3 - Scanner", t.GetTitle())
        ' Adding an existing key again replaces its part, and once it is empty the prefix stands
        ' alone.
        t.AddTitleItem("FlowControl", "")
        Assert.Equal("F-SCANT 3", t.GetTitle())
    End Sub

    ' Keys are stored with spaces as "_" and without ";", whatever form the caller asks with.
    <Fact>
    Public Sub ButtonLayout_GetItem_NormalisesTheKey()
        Dim h As New ButtonLayoutHelper()
        ' dic is filled directly in its stored form, so only GetItem's key normalisation is
        ' checked, not any file reading.
        h.dic.Add("Main_Key;Sub_Key", "1")
        Assert.Equal("1", h.GetItem("Main Key;", "Sub Key"))
    End Sub

    ' A plain read (two-argument GetItem) of a missing key must not write it to the file or cache.
    <Fact>
    Public Sub ButtonLayout_GetItem_PlainReadDoesNotCreateTheKey()
        Dim h As New ButtonLayoutHelper()
        Assert.Equal("", h.GetItem("ButtonStyle", "Missing"))
        ' The cache is still empty after the miss, so the two-argument read inserted nothing.
        Assert.Empty(h.dic)
    End Sub

    <Theory>
    <InlineData("a<b>&""c'", "a&lt;b&gt;&amp;&quot;c&apos;")>
    <InlineData("&lt;", "&amp;lt;")>
    Public Sub MKConvert_EscapeXML_RoundTrips(text As String, escaped As String)
        Assert.Equal(escaped, MKConvert.EscapeXML(text))
        ' &lt; comes back as &lt; and not as <, so unescaping does not run again over its own
        ' output.
        Assert.Equal(text, MKConvert.UnescapeXML(escaped))
    End Sub

End Class
