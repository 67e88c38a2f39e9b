' Drives SaveCsv, SavePlasma and SaveQuantumHarmony of clsFileIo on small FrequencySet lists and
' reads the written files back. Plugin fills FrequencySet and sets the private dlg field by
' reflection to a SaveFileDialog with a preset FileName. Each Save method takes its target name
' from that field without showing the dialog. The constructor switches the thread to de-DE, and
' Dispose restores the old culture and deletes the folder.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text

''' <summary>
''' The three export formats of clsFileIo, written from a known list into a temporary folder. The
''' file name the save dialog would return is handed to the plugin's dialog directly.
''' </summary>
Public Class FileIoTests
    Implements IDisposable

    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "FileIoTests_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The culture is captured at construction so Dispose can restore it for whatever runs next on
    ''' this thread.
    ''' </summary>
    Private ReadOnly OldCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' A comma culture, so the "." decimal point of the files is the plugin's own doing.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = OldCulture
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' minutes −1 leaves Time at its FrequencySet default. Any value ≥ 0, zero included, is stored
    ''' as ticks.
    ''' </summary>
    Private Shared Function Item(f As Double, Optional minutes As Double = -1, Optional mv As Double = 0) As FrequencySet
        Dim fs As New FrequencySet With {.Frequency = f, .MeasureValuePercent = mv}
        If minutes >= 0 Then fs.Time = TimeSpan.FromMinutes(minutes).Ticks
        Return fs
    End Function

    Private Function Plugin(fileName As String, ParamArray items As FrequencySet()) As clsFileIo
        Dim io As New clsFileIo
        io.FrequencySet = New ObservableCollection(Of FrequencySet)(items)
        Dim dlg As New System.Windows.Forms.SaveFileDialog With {.FileName = Path.Combine(Dir, fileName)}
        ' The field name must match exactly, or GetField returns Nothing and SetValue throws.
        GetType(clsFileIo).GetField("dlg", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(io, dlg)
        Return io
    End Function

    <Fact>
    Public Sub Csv_HasSortedPropertyHeaderOnce_AndOneUtf16RowPerItem()
        Plugin("list.csv", Item(1500.25, 2), Item(432)).SaveCsv()
        Dim bytes = File.ReadAllBytes(Path.Combine(Dir, "list.csv"))
        Assert.Equal({&HFFUS, &HFEUS}, {CUShort(bytes(0)), CUShort(bytes(1))})
        ' Decoding skips the two BOM bytes, splits on both line-ending kinds and drops blank
        ' lines.
        Dim lines = Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, lines.Length)
        ' The header lists the 13 FrequencySet properties in alphabetical order, each followed by
        ' ";".
        Assert.Equal("EnvelopeActive;Frequency;IsEditing;IsProtected;IsRunning;IsSelected;IsVisible;MeasureValuePercent;Notes;PowerPercent;Time;WaveForm;WobblePercent;", lines(0))
        Dim row = lines(1).Split(";"c)
        ' The 13 values are followed by one empty piece after the trailing ";".
        Assert.Equal(14, row.Length)
        ' 1500.25 is written with a point under de-DE, so the number format does not follow the
        ' culture. Index 8, Notes, is left out of the comparison.
        Assert.Equal({"0", "1500.25", "0", "0", "0", "0", "1", "0"}, row.Take(8).ToArray)
        ' PowerPercent is 60, Time is raw ticks (two minutes here), WaveForm and WobblePercent are
        ' 0, and the last piece is the empty one.
        Assert.Equal({"60", TimeSpan.FromMinutes(2).Ticks.ToString, "0", "0", ""}, row.Skip(9).ToArray)
        Assert.Equal("432", lines(2).Split(";"c)(1))
    End Sub

    <Fact>
    Public Sub Plasma_WritesHzUpTo1000_AndKhzAbove_IntoAPlasmaNamedFile()
        Plugin("list.csv", Item(1000, mv:=7), Item(1500), Item(123456.7)).SavePlasma()
        ' The chosen name is not written; SavePlasma writes list_plasma.csv instead.
        Assert.False(File.Exists(Path.Combine(Dir, "list.csv")))
        Dim lines = File.ReadAllLines(Path.Combine(Dir, "list_plasma.csv"), Encoding.ASCII)
        Assert.Equal(4, lines.Length)
        Assert.Equal("BlockName;FreqName;FreqType;FreqValueFrom;FreqValueTo;FreqValueStep;FreqValueTime", lines(0))
        Assert.Matches("^0F3 \d{12};", lines(1))
        ' The block name differs from run to run, so only its pattern is matched and each row is
        ' compared from its first ";" on.
        Dim rows = lines.Skip(1).Select(Function(l) l.Substring(l.IndexOf(";"c) + 1)).ToArray
        ' 1000 stays in Hz without decimals, while 1500 becomes 1.500 kHz and 123456.7 rounds to
        ' 123.457 kHz. FreqName shows the measure value as two digits, 07 for 7.
        Assert.Equal({"07;Hz;1000;1000;0.000;300;", "00;kHz;1.500;1.500;0.000;300;", "00;kHz;123.457;123.457;0.000;300;"}, rows)
        ' A name that already ends in _plasma is kept.
        Plugin("x_plasma.csv", Item(50)).SavePlasma()
        ' A header plus one row shows the name was used as is, with no second _plasma added.
        Assert.Equal(2, File.ReadAllLines(Path.Combine(Dir, "x_plasma.csv")).Length)
    End Sub

    <Theory>
    <InlineData("F1432_QH.txt", "F1432_QH.txt")>
    <InlineData("AB_QH.txt", "AB_QH.txt")>
    <InlineData("Measurement.csv", "Measu_QH.txt")>
    Public Sub QuantumHarmony_NameIsCutToFiveCharactersPlusQH(chosen As String, written As String)
        ' A name already ending in _QH.txt is kept, as with F1432 and AB. Otherwise the first five
        ' characters are kept and _QH.txt is added, so Measurement.csv becomes Measu_QH.txt.
        Plugin(chosen, Item(1000)).SaveQuantumHarmony()
        ' Exactly one file exists in the folder, so nothing else was written.
        Assert.Equal({written}, Directory.GetFiles(Dir).Select(Function(f) Path.GetFileName(f)).ToArray)
    End Sub

    ''' <summary>
    ''' Items left at the default 3 minutes (or below one tick) reuse the last explicit time, 5 minutes
    ''' before any.
    ''' </summary>
    <Fact>
    Public Sub QuantumHarmony_WritesKhzLines_ReusingTheLastExplicitTime()
        ' 1500 has no time and gets 5 minutes. 250 sets 2.5 minutes, and 99999 (default) and 10
        ' (zero ticks) both reuse those 2.5 minutes.
        Plugin("F1432_QH.txt", Item(1500), Item(250, 2.5), Item(99999), Item(10, 0)).SaveQuantumHarmony()
        Dim lines = File.ReadAllLines(Path.Combine(Dir, "F1432_QH.txt"), Encoding.ASCII)
        Assert.Equal(String.Format("[Scan {0:yyyy_MM_dd}]", Date.Now), lines(0))
        ' Each line gives kHz with three decimals and a point, then whole minutes and the
        ' remaining seconds: 2.5 minutes is written as 2 and 30, and 5 minutes as 5 and 0. [STOP]
        ' closes the file.
        Assert.Equal({"Scan" & vbTab & vbTab & "1.500" & vbTab & "0" & vbTab & "kHz" & vbTab & "0" & vbTab & "5" & vbTab & "0",
                      "Scan" & vbTab & vbTab & "0.250" & vbTab & "0" & vbTab & "kHz" & vbTab & "0" & vbTab & "2" & vbTab & "30",
                      "Scan" & vbTab & vbTab & "99.999" & vbTab & "0" & vbTab & "kHz" & vbTab & "0" & vbTab & "2" & vbTab & "30",
                      "Scan" & vbTab & vbTab & "0.010" & vbTab & "0" & vbTab & "kHz" & vbTab & "0" & vbTab & "2" & vbTab & "30",
                      "[STOP]"}, lines.Skip(1).ToArray)
    End Sub

End Class
