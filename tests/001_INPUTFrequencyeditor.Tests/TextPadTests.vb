''' <summary>
''' The toolbox and model calls that 001's text pad (MainWindow.ItemsToTextNow / TextToItemsNow) and clipboard paste rest on.
''' Each test writes a line in the format MainWindow writes and reads it back with the calls
''' MainWindow makes (kHzMhzToHz, myVal, myTrim, TypeToString/StringToType).
''' </summary>
Public Class TextPadTests

    <Theory>
    <InlineData(1234.5)>
    <InlineData(56100.25)>
    <InlineData(0.0)>
    Public Sub FrequencyLine_ReadsBackTheFrequency(f As Double)
        Dim line As String = String.Format("{0:00000000.00}", f)
        Assert.Equal(f, CDbl(kHzMhzToHz(line)))
    End Sub

    <Theory>
    <InlineData("042", 42.0)>
    <InlineData("150", 100.0)>
    <InlineData("-", 0.0)>
    Public Sub MeasureValueLine_IsClampedTo0To100(line As String, expected As Double)
        Assert.Equal(expected, CDbl(myTrim(myVal(line, True), 0, 100)))
    End Sub

    <Fact>
    Public Sub CopiedLine_PastesBackAsTheSameSet()
        Dim src As New FrequencySet With {.Frequency = 56100.25, .PowerPercent = 80, .Time = TimeSpan.FromMinutes(7).Ticks,
            .WaveForm = WaveFormEnum.Square, .WobblePercent = 12.5, .EnvelopeActive = True, .MeasureValuePercent = 33}
        ' Copy: "Name=value;" for every readable property.
        Dim sb As New System.Text.StringBuilder
        For Each prop In src.GetType.GetProperties
            Try
                sb.Append(prop.Name & "=" & TypeToString(prop.GetValue(src, Nothing)) & ";")
            Catch ex As Exception
            End Try
        Next
        ' Paste: names match case-insensitively, the current value is the type template.
        Dim back As New FrequencySet
        For Each fMember In sb.ToString.Split(";")
            For Each prop In back.GetType.GetProperties
                If prop.Name.ToLower = fMember.Split("=")(0).ToLower Then
                    Try
                        prop.SetValue(back, StringToType(fMember.Split("=")(1), prop.GetValue(back, Nothing)), Nothing)
                    Catch ex As Exception
                    End Try
                End If
            Next
        Next
        Assert.Equal(src.Frequency, back.Frequency)
        Assert.Equal(src.PowerPercent, back.PowerPercent)
        Assert.Equal(src.Time, back.Time)
        Assert.Equal(src.WaveForm, back.WaveForm)
        Assert.Equal(src.WobblePercent, back.WobblePercent)
        Assert.Equal(src.EnvelopeActive, back.EnvelopeActive)
        Assert.Equal(src.MeasureValuePercent, back.MeasureValuePercent)
    End Sub
End Class
