Public Class SoundGeneratorTests

    ''' <summary>With the default range 100..12000 Hz the tone is folded by octaves into it.</summary>
    <Theory>
    <InlineData(30000.0, 7500.0)>
    <InlineData(60.0, 120.0)>
    <InlineData(12000.0, 12000.0)>
    <InlineData(0.0, 0.0)>
    Public Sub Frequency_IsFoldedByOctavesIntoTheRange(f As Double, expected As Double)
        Using snd As New clsSnd
            snd.Frequency = f
            Assert.Equal(expected, snd.FrequencyCalculated, 6)
        End Using
    End Sub

    <Fact>
    Public Sub RangeChange_RefoldsTheFrequency_AndAnEmptyRangeLeavesItUnfolded()
        Using snd As New clsSnd
            snd.Frequency = 10000
            snd.MaximumFrequency = 6000
            Assert.Equal(5000.0, snd.FrequencyCalculated, 6)
            snd.MinimumFrequency = 6000
            snd.Frequency = 30000
            Assert.Equal(30000.0, snd.FrequencyCalculated, 6)
        End Using
    End Sub

    ''' <summary>
    ''' 1000 Hz at 16 kHz advances 1/16 of a cycle per sample; the byte path continues the same wave.
    ''' </summary>
    <Fact>
    Public Sub SineWaveProvider_WritesTheScaledSine_ContinuingAcrossReads()
        Dim p As New SineWaveProvider32
        p.SetWaveFormat(16000, 1)
        p.Frequency = 1000
        p.Amplitude = 0.5F
        Dim f(3) As Single
        Assert.Equal(4, p.Read(f, 0, 4))
        Dim expected = {0.0, 0.5 * System.Math.Sin(System.Math.PI / 8), 0.5 * System.Math.Sin(System.Math.PI / 4), 0.5 * System.Math.Sin(3 * System.Math.PI / 8)}
        For i = 0 To 3
            Assert.Equal(expected(i), f(i), 5)
        Next
        Dim b(15) As Byte
        Assert.Equal(16, p.Read(b, 0, 16))
        Assert.Equal(0.5, BitConverter.ToSingle(b, 0), 5)
        Assert.Equal(0.5 * System.Math.Sin(5 * System.Math.PI / 8), BitConverter.ToSingle(b, 4), 5)
    End Sub

    ''' <summary>A Frequency change that arrives while the player's worker is busy gets a run of its own.</summary>
    <Fact>
    Public Sub FrequencyChange_WhileTheWorkerIsBusy_StartsAnotherRun()
        Using snd As New clsSnd
            Dim bw As ComponentModel.BackgroundWorker = GetType(clsSnd).GetField("_BwPlayer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(snd)
            Dim runs As New Threading.SemaphoreSlim(0), go As New Threading.ManualResetEventSlim
            AddHandler bw.DoWork, Sub()
                                      runs.Release()
                                      go.Wait()
                                  End Sub
            snd.Frequency = 440
            Assert.True(runs.Wait(5000))
            snd.Frequency = 880
            go.Set()
            Assert.True(runs.Wait(5000))
        End Using
    End Sub

    ''' <summary>
    ''' A fractional frequency continues its wave past the one-second mark: 1000.25 Hz at 16 kHz is at a
    ''' quarter cycle after 16000 samples.
    ''' </summary>
    <Fact>
    Public Sub SineWaveProvider_FractionalFrequency_ContinuesAcrossTheSecondMark()
        Dim p As New SineWaveProvider32
        p.SetWaveFormat(16000, 1)
        p.Frequency = 1000.25F
        p.Amplitude = 1.0F
        Dim f(16001) As Single
        Assert.Equal(16002, p.Read(f, 0, 16002))
        Assert.Equal(1.0, f(16000), 3)
        Assert.Equal(System.Math.Sin(2 * System.Math.PI * 1000.25 * 16001 / 16000), f(16001), 3)
    End Sub
End Class
