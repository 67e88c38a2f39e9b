Imports NAudio.Wave

''' <summary>A base class for WaveProviders</summary>
Public MustInherit Class WaveProvider32
    Implements IWaveProvider
    ''' <summary>
    ''' Creates a new WaveProvider32
    ''' </summary>
    Public Sub New()
        ' Defaults to 44.1 kHz mono.
        Me.New(44100, 1)
    End Sub

    ''' <summary>
    ''' Creates a new WaveProvider32 with specified sample rate and channel count
    ''' </summary>
    ''' <param name="sampleRate">Desired sample rate</param>
    ''' <param name="channels">Number of channels</param>
    Public Sub New(sampleRate As Integer, channels As Integer)
        SetWaveFormat(sampleRate, channels)
    End Sub

    ''' <summary>
    ''' Sets the WaveFormat of this WaveProvider32.
    ''' </summary>
    ''' <param name="sampleRate">Desired sample rate</param>
    ''' <param name="channels">Number of channels</param>
    Public Sub SetWaveFormat(sampleRate As Integer, channels As Integer)
        ' Samples are 32-bit IEEE floats, so every four bytes of the byte buffer hold one sample.
        m_waveFormat = WaveFormat.CreateIeeeFloatWaveFormat(sampleRate, channels)
    End Sub

    Private m_waveFormat As WaveFormat

    ''' <summary>Read bytes from buffered Aduio data</summary>
    ''' <param name="buffer">byte buffer</param>
    ''' <param name="offset">Read offset</param>
    ''' <param name="count">read byte counter</param>
    Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        ' WaveBuffer views the same byte array as floats, so samples written through FloatBuffer
        ' land in the caller's buffer.
        Dim sampleBuffer As WaveBuffer = New WaveBuffer(buffer)
        ' Byte counts become float counts: 4096 bytes give 1024 samples. The offset is divided the
        ' same way, and the float count returned is scaled back to bytes.
        Dim samplesRequired As Integer = count / 4
        Return Read(sampleBuffer.FloatBuffer, offset / 4, samplesRequired) * 4
    End Function

    ''' <summary>Read from buffered Aduio data</summary>
    ''' <param name="buffer">float buffer</param>
    ''' <param name="offset">Read offset </param>
    ''' <param name="sampleCount">read float counter </param>
    Public MustOverride Function Read(buffer As Single(), offset As Integer, sampleCount As Integer) As Integer

    ''' <summary>
    ''' WaveFormat
    ''' </summary>
    ''' <value>
    ''' Wave format
    ''' </value>
    Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return Me.m_waveFormat
        End Get
    End Property

End Class

''' <summary>Tone generation class (sign wave)</summary>
Public Class SineWaveProvider32
    Inherits WaveProvider32
    ''' <summary>Constructor</summary>
    Public Sub New()
        Frequency = 1000
        ' Float samples span -1 to 1, so 0.25 is a quarter of full scale.
        Amplitude = 0.25F ' let's not hurt our ears
    End Sub

    ''' <summary>
    ''' Running sample count kept across Read calls; it restarts at 0 after one second of samples.
    ''' The wave itself follows phase.
    ''' </summary>
    Private sample As Integer

    ''' <summary>
    ''' Running phase in radians kept across Read calls, so consecutive buffers join without
    ''' restarting the wave.
    ''' </summary>
    Private phase As Double

    ''' <summary>
    ''' Generate tone frequency
    ''' </summary>
    ''' <value>Generate tone signal according to frequency. </value>
    Public Property Frequency As Single

    ''' <summary>
    ''' Sound amplitude degree
    ''' </summary>
    ''' <value>The larger the amplitude degree's value is , the louder the sound becomes </value>
    Public Property Amplitude As Single

    ''' <summary>Implemation Wave Provider's Read </summary>
    ''' <param name="buffer">buffer of float values</param>
    ''' <param name="offset">buffer's offset </param>
    ''' <param name="sampleCount">sample counter</param>
    ''' <returns>read sample count</returns>
    Public Overrides Function Read(buffer As Single(), offset As Integer, sampleCount As Integer) As Integer
        Dim sampleRate As Integer = Me.WaveFormat.SampleRate
        For n As Integer = 0 To sampleCount - 1
            ' Each sample advances the phase by 2π·f / sampleRate; at 16000 Hz and 1000 Hz that is
            ' 1/16 of a cycle.
            buffer(n + offset) = CSng(Amplitude * Math.Sin(phase))
            phase = (phase + (2 * Math.PI * Frequency) / sampleRate) Mod (2 * Math.PI)
            sample += 1

            ' restart the sample count after one second.
            If sample >= sampleRate Then sample = 0
        Next
        ' Every request is filled completely, so this stream never ends on its own.
        Return sampleCount
    End Function
End Class
