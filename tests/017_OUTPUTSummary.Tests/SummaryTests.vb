Imports System.Reflection

''' <summary>
''' Only WPF-free code runs under Mono: clsOutputSummary holds WPF fields (its window, the graph),
''' so FillHtmlContentKeywords, GetHtml and Clear all cannot load here; MatchColorConverter,
''' PhotoKeyConverter and BoolToVisConverter are WPF converters.
''' </summary>
Public Class SummaryTests

    ''' <summary>The summary's template and pictures are embedded where GetHtml and My.Resources look.</summary>
    <Fact>
    Public Sub TemplateAndPictures_AreEmbeddedUnderTheNamesTheSummaryReads()
        Dim asm = GetType(HtmlReader).Assembly
        Using strm = asm.GetManifestResourceStream("OUTPUT___Summary.PrintTemplate1.html")
            Assert.Contains("<%ProgramList%>", New IO.StreamReader(strm).ReadToEnd)
        End Using
        Dim res = asm.GetType("OUTPUT___Summary.My.Resources.Resources")
        Dim Prop = Function(n As String) res.GetProperty(n, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Assert.Contains("<%spinner%>", CStr(Prop("Spinner")))
        For Each n In {"User", "Frequency", "Database2014", "Solratix", "Eap", "CompanyLogo", "Rotating_Spinner_44"}
            Assert.IsType(Of System.Drawing.Bitmap)(Prop(n))
        Next
    End Sub

    ''' <summary>The measure value becomes 1 to 10 green marks, the rest of ten grey.</summary>
    <Theory>
    <InlineData(45.0, 5)>
    <InlineData(9.9, 1)>
    <InlineData(95.0, 10)>
    <InlineData(100.0, 10)>
    <InlineData(-20.0, 1)>
    Public Sub MeasureValueBar_HasOneMarkPerTenPercent(percent As Double, green As Integer)
        Dim span = CStr(GetType(HtmlReader).GetMethod("MvColorSpan", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {percent}))
        Assert.Equal(" <span style=""background:#00cd00;color:#00cd00"">" & New String("I"c, green) & "</span>" &
                     "<span style=""background:#dedede;color:#dedede"">" & New String("I"c, 10 - green) & "</span> ", span)
    End Sub

End Class
