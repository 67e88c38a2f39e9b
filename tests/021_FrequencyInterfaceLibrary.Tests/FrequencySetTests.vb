''' <summary>
''' The frequency data model and its exchange string (021 FrequencyInterfaceLibrary, WPF-free part).
''' </summary>
Public Class FrequencySetTests

    ''' <summary>
    ''' Sets every generator field along with MeasureValuePercent, IsProtected and a Notes entry, so
    ''' round trips and clones are checked on all of them. Time is stored in ticks: 7 minutes is
    ''' 4,200,000,000.
    ''' </summary>
    Private Shared Function Sample() As FrequencySet
        Dim f As New FrequencySet With {.Frequency = 432.5, .PowerPercent = 80, .Time = TimeSpan.FromMinutes(7).Ticks,
            .WaveForm = WaveFormEnum.Square, .WobblePercent = 12.5, .EnvelopeActive = True, .MeasureValuePercent = 33, .IsProtected = True}
        f.Notes.Add("Title", "Liver")
        Return f
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ExportThenImport_GivesTheSameSets(onlyDifferent As Boolean)
        ' The second set has only a frequency, with seven integer digits and a fraction, so the
        ' string must keep 1234567.25 exactly.
        Dim col As New ObservableCollection(Of FrequencySet) From {Sample(), New FrequencySet With {.Frequency = 1234567.25}}
        ' The flag starts True, so the assert shows that the import resets it to False for a plain
        ' export.
        Dim solratix As Boolean = True
        Dim back = ImportFromString(ExportToString(col, onlyDifferent), solratix)
        Assert.False(solratix)
        Assert.Equal(2, back.Count)
        For i = 0 To 1
            ' = compares only the generator settings, as the equality test shows, so
            ' MeasureValuePercent and IsProtected are checked on their own.
            Assert.True(back(i) = col(i), back(i).ToString)
            Assert.Equal(col(i).MeasureValuePercent, back(i).MeasureValuePercent)
            Assert.Equal(col(i).IsProtected, back(i).IsProtected)
        Next
        Assert.Equal("Liver", CStr(back(0).Notes("Title")))
    End Sub

    <Fact>
    Public Sub SolratixExport_ImportsFrequencyAndMeasureValue()
        Dim f As New FrequencySet With {.Frequency = 56100, .MeasureValuePercent = 7}
        f.Notes.Add("ContactivityValuePercent", 42)
        Dim solratix As Boolean = False
        ' The second set carries no measure value, and only its frequency is expected back; the
        ' Notes entry on the first set is not asserted after the import.
        Dim back = ImportFromString(ExportToStringAsSolratix(New ObservableCollection(Of FrequencySet) From {f, New FrequencySet With {.Frequency = 60000}}), solratix)
        Assert.True(solratix)
        Assert.Equal(2, back.Count)
        Assert.Equal(56100.0, back(0).Frequency)
        Assert.Equal(7.0, back(0).MeasureValuePercent)
        Assert.Equal(60000.0, back(1).Frequency)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData(Nothing)>
    Public Sub ImportOfNoText_IsAnEmptyList(data As String)
        Dim solratix As Boolean = True
        ' Nothing and "" must both give an empty list and reset the flag; an export of an empty
        ' collection must read back empty too.
        Assert.Empty(ImportFromString(data, solratix))
        Assert.False(solratix)
        Assert.Empty(ImportFromString(ExportToString(New ObservableCollection(Of FrequencySet), False), solratix))
    End Sub

    <Fact>
    Public Sub CompressThenDecompress_KeepsALargeText()
        Dim sb As New System.Text.StringBuilder
        Dim rnd As New Random(7)
        ' Writes 200,001 random letters, with "ä€" and a line break after index 0 and after every
        ' 50th, so the text holds non-ASCII characters and line breaks. The seed 7 makes the text
        ' the same on every run.
        For i = 0 To 200000
            sb.Append(ChrW(AscW("a"c) + rnd.Next(26))).Append(If(i Mod 50 = 0, "ä€" & vbCrLf, ""))
        Next
        Dim text As String = sb.ToString
        Assert.Equal(text, DecompressString(CompressString(text)))
        Assert.Equal("", DecompressString(CompressString("")))
    End Sub

    <Theory>
    <InlineData("100;300;150", 100.0, 300.0, 150.0)>
    <InlineData("0;-5;250", 250.0, 250.0, -1.0)>
    <InlineData("500;500;400", 400.0, 500.0, 100.0)>
    <InlineData("", -1.0, -1.0, -1.0)>
    Public Sub GetFreqencyRange_GivesMinMaxAndSmallestStep(values As String, min As Double, max As Double, delta As Double)
        Dim col As New ObservableCollection(Of FrequencySet)
        ' The empty case splits into one empty piece, which the filter drops, leaving only the
        ' Nothing entry.
        For Each v In values.Split(";"c).Where(Function(s) s <> "")
            col.Add(New FrequencySet With {.Frequency = Double.Parse(v, Globalization.CultureInfo.InvariantCulture)})
        Next
        ' A Nothing entry at the end must be skipped rather than throw.
        col.Add(Nothing)
        Dim rMin, rMax, rDelta As Double
        ' Traced from the rows: for 100;300;150 the steps between neighbours in list order are 200
        ' and 150, giving 150. For 500;500;400 the zero step is passed over and 100 is left. 0 and
        ' -5 are left out, leaving only 250, and one value or none gives -1 for the step.
        GetFreqencyRange(col, rMin, rMax, rDelta)
        Assert.Equal({min, max, delta}, {rMin, rMax, rDelta})
    End Sub

    <Theory>
    <InlineData(" Sinus ", WaveFormEnum.Sine)>
    <InlineData("rect", WaveFormEnum.Rectangle)>
    <InlineData("squ", WaveFormEnum.Square)>
    <InlineData("SQUARE", WaveFormEnum.Square)>
    <InlineData("carrier", WaveFormEnum.Smart)>
    <InlineData("0", WaveFormEnum.Off)>
    <InlineData("mp3", WaveFormEnum.Mp3)>
    <InlineData("peak", WaveFormEnum.Rectangle)>
    <InlineData("noise", WaveFormEnum.Auto)>
    Public Sub WaveFormFromString_ReadsNamesAndAliases(text As String, expected As WaveFormEnum)
        ' Names match regardless of case and surrounding spaces, and aliases map to other members:
        ' "carrier" to Smart, "peak" to Rectangle and "noise" to Auto.
        Assert.Equal(expected, WaveFormFromString(text))
    End Sub

    <Fact>
    Public Sub AliasedWaveForms_KeepTheirOwnNames()
        ' Auto_Detect, Mean and Peak must print as Auto, Sine and Rectangle, so each shares its
        ' value with that member, and ToString must give the latter name.
        Assert.Equal("Auto Sine Rectangle Square", String.Join(" ", {WaveFormEnum.Auto_Detect.ToString, WaveFormEnum.Mean.ToString, WaveFormEnum.Peak.ToString, WaveFormEnum.Square.ToString}))
        Assert.Contains("WAVEFORM: Rectangle", New FrequencySet With {.WaveForm = WaveFormEnum.Rectangle}.ToString)
    End Sub

    <Fact>
    Public Sub Equality_ComparesTheGeneratorSettingsOnly()
        Dim a = Sample()
        Dim b = Sample()
        b.MeasureValuePercent = 90
        b.IsSelected = True
        b.Notes.Clear()
        Assert.True(a = b)
        Assert.False(a <> b)
        ' A difference of 4e-10 in Frequency still counts as equal, so = compares with a
        ' tolerance; one tick more in Time does not.
        b.Frequency = 432.5000000004
        Assert.True(a = b)
        b.Time += 1
        Assert.True(a <> b)
        ' Nothing on either side compares without throwing, and two Nothing sets are equal.
        Assert.False(a = Nothing)
        Assert.True(CType(Nothing, FrequencySet) = Nothing)
    End Sub

    <Fact>
    Public Sub Clone_IsEqualWithItsOwnNotes()
        Dim a = Sample()
        Dim c = a.Clone()
        Assert.NotSame(a, c)
        Assert.True(a = c)
        Assert.Equal(a.MeasureValuePercent, c.MeasureValuePercent)
        Assert.Equal(a.IsProtected, c.IsProtected)
        ' Changing the clone's Notes leaves the original's "Liver" in place, so Clone gives the
        ' copy a Notes collection of its own.
        c.Notes("Title") = "Heart"
        Assert.Equal("Liver", CStr(a.Notes("Title")))
    End Sub
End Class
