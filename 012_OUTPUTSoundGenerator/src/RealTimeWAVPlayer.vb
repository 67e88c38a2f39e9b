' Plays raw PCM bytes by prefixing a 44-byte RIFF/WAVE header built from the constructor's rate,
' channel count and bit depth. It then pins the combined array and passes its address to the winmm
' PlaySound wrapper as an in-memory sound. playSineWave produces such bytes as a tone, and
' secondsToSampleLength sizes them at two bytes per sample period.
Imports System.Runtime.InteropServices

Public Class RealTimeWAVPlayer
    Private sampleRate As Integer
    Private numberOfChannels As Integer
    Private AudioFormat As AudioFormatEnum


    Public Sub New(sampleRate As Integer, numberOfChannels As Integer, AudioFormat As AudioFormatEnum)
        Me.sampleRate = sampleRate
        Me.numberOfChannels = numberOfChannels
        Me.AudioFormat = AudioFormat
    End Sub

    Public Sub [Stop]()
        UnManagedSoundPlayer.StopPlay()
    End Sub
    Public Sub play(samples As Byte())
        Dim GB As List(Of Byte) = New List(Of Byte)
        ' The header needs sample frames, not bytes: 88200 bytes, mono, 16-bit gives 88200 \ (1 *
        ' 2) = 44100.
        Dim WavHeader As Byte() = getWavHeader(samples.Length \ (numberOfChannels * CInt(IIf(AudioFormat = AudioFormatEnum.Signed16Bit, 2, 1))))
        GB.AddRange(WavHeader)
        GB.AddRange(samples)
        Try
            ' Pinned so the native call reads a fixed address; with only SND_MEMORY set the call
            ' is synchronous, so the handle is freed once playback has finished.
            Dim handle As GCHandle = GCHandle.Alloc(GB.ToArray, GCHandleType.Pinned)
            UnManagedSoundPlayer.Play(handle.AddrOfPinnedObject(), Now.Ticks.ToString, UnManagedSoundPlayer.soundConstants.SND_MEMORY)
            handle.Free()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub playSineWave(frequency As Integer, totalSampleLength As Integer)
        If frequency <= 0 Then
            Throw New IO.InvalidDataException("frequency cannot be zero or negative.")
        End If
        Dim waveBytes As List(Of Byte) = New List(Of Byte)
        For i As Integer = 0 To totalSampleLength - 1
            ' i \ 2 writes each sine value twice, and negative values wrap through the mask, so
            ' -127 becomes 129.
            waveBytes.Add(CByte(CInt(Math.Truncate(127 * Math.Sin(2 * (Math.PI / sampleRate) * frequency * (i \ 2)))) And &HFF))
        Next
        play(waveBytes.ToArray)
    End Sub
    Public Function secondsToSampleLength(seconds As Single) As Integer
        Return Math.Truncate(sampleRate * seconds * 2.0F)
    End Function
    Private Function getWavHeader(totalSamples As Integer) As Byte()
        Using w As New System.IO.MemoryStream
            Dim sizeOfSample As Integer = CInt(IIf(AudioFormat = AudioFormatEnum.Signed16Bit, 16, 8))
            ' BinaryWriter writes integers little-endian whatever the encoding, and only byte
            ' arrays and integers are written here.
            Using BW As New IO.BinaryWriter(w, System.Text.Encoding.BigEndianUnicode)
                BW.Write(New Byte() {&H52, &H49, &H46, &H46}) ' "RIFF"
                Dim bits As Integer = sizeOfSample
                ' The RIFF size is the whole file minus its first 8 bytes: 44 - 8 = 36 header
                ' bytes plus the data bytes.
                BW.Write((36 + totalSamples * numberOfChannels * (bits \ 8)))
                BW.Write(New Byte() {&H57, &H41, &H56, &H45}) ' "WAVE"
                BW.Write(New Byte() {&H66, &H6D, &H74, &H20}) ' "fmt "
                BW.Write(CInt(16))
                BW.Write(CShort(1)) 'audioFormat = PCM
                BW.Write(CShort(numberOfChannels))
                BW.Write(sampleRate)
                BW.Write(sampleRate * numberOfChannels * (bits \ 8))
                BW.Write(CShort(numberOfChannels * (bits \ 8)))
                BW.Write(CShort(bits))
                BW.Write(New Byte() {&H64, &H61, &H74, &H61}) ' "data"
                BW.Write(totalSamples * numberOfChannels * (bits \ 8))
                Return w.ToArray
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Only selects the bit depth written to the header and the byte divisor in play; the sample
    ''' rate always comes from the constructor.
    ''' </summary>
    Public Enum AudioFormatEnum
        ''' <summary>88.2kHz Audio , 16bit sample size</summary>
        Signed16Bit = 0
        ''' <summary>44.1kHz Audio , 8bit sample size</summary>
        Unsigned8Bit = 1
    End Enum
End Class
