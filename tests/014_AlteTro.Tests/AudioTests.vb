''' <summary>RealTimeWAVPlayer: the sine tone is built in the unsigned 8-bit range.</summary>
Public Class AudioTests

    <Fact>
    Public Sub PlaySineWave_FullPeriod_DoesNotThrow()
        ' 160 samples at 8000 Hz and 440 Hz start at the sine's zero and run into its negative
        ' half. Playing itself fails quietly where there is no sound device.
        Dim p As New RealTimeWAVPlayer(8000, 1, RealTimeWAVPlayer.AudioFormatEnum.Unsigned8Bit)
        p.playSineWave(440, p.secondsToSampleLength(0.01))
    End Sub

End Class
