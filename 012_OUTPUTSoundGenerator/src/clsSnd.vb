' Generates a continuous sine tone through an NAudio WaveOut device as a plugin output. The
' setters fold the base frequency into the minimum to maximum range by octaves, and a change to
' the folded frequency or the amplitude calls RestartPlay. RestartPlay raises a reset flag and
' starts a BackgroundWorker that stops the device, builds one if none exists, and plays it.
' PlaybackStopped clears the device reference so a later run rebuilds it, and RunWorkerCompleted
' repeats a run when a reset arrived meanwhile.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports MAINInterface
Imports MAINInterface.TB.Projects.PluginManager
Imports NAudio.Wave

Public Class clsSnd
    Inherits clsOutputTemplate
    Sub New()
        _MinimumFrequency = 100
        _MaximumFrequency = 12000
        _Frequency = 1000
        _AmplitudePercent = 50
        ' Minimum and maximum must be set first, since CalcFrequency reads them; with these
        ' defaults 1000 stays 1000.
        _FrequencyCalculated = CalcFrequency(_Frequency)
        Me.ClassDescription = "Sends a frequency to the computer speaker"

        TmrRun.Interval = TimeSpan.FromMilliseconds(100)
    End Sub
    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            MyBase.Run = value
            ' Every assignment, False included, restarts the one-shot 100 ms timer, so stopping
            ' also passes through RestartPlay and the worker.
            TmrRun.Start()
        End Set
    End Property
    Dim WithEvents TmrRun As New DispatcherTimer
    Private Sub TmrRun_Tick(sender As Object, e As EventArgs) Handles TmrRun.Tick
        TmrRun.Stop()
        RestartPlay(True)
    End Sub

    ''' <summary>
    ''' DoWork runs on a pool thread, while RunWorkerCompleted returns to the context that started
    ''' the worker.
    ''' </summary>
    Private WithEvents BwPlayer As New BackgroundWorker
    Private WithEvents waveOutDevice As WaveOut

    ''' <summary>
    ''' Shared across threads: set by RestartPlay, cleared by DoWork, read by RunWorkerCompleted and
    ''' PlaybackStopped.
    ''' </summary>
    Private _ForceReset As Boolean

    Private Sub BwPlayer_DoWork(sender As Object, e As DoWorkEventArgs) Handles BwPlayer.DoWork

        ' With output on and no reset pending, a running device is not stopped and Play is simply
        ' called on it again.
        If Not _Run Or _ForceReset Then StopPlay()
        ' Cleared before the device is rebuilt, so a change that arrives during the rebuild sets it
        ' again and RunWorkerCompleted starts another run.
        _ForceReset = False
        If _Run Then
            ' A device is built only when none exists, so FrequencyCalculated and AmplitudePercent
            ' are read only when it is created.
            If waveOutDevice Is Nothing Then

                Dim sineProvider As New SineWaveProvider32
                ' 44.1 kHz mono float, so tones up to the 12 kHz maximum play without aliasing.
                sineProvider.SetWaveFormat(44100, 1) ' 44.1kHz mono
                sineProvider.Frequency = CSng(FrequencyCalculated)
                ' Converts percent to a 0 to 1 scale, so 50 gives 0.5.
                sineProvider.Amplitude = CSng(AmplitudePercent / 100)
                waveOutDevice = New WaveOut()
                waveOutDevice.Init(sineProvider)

            End If
            waveOutDevice.Play()

        End If
    End Sub

    Private Sub BwPlayer_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BwPlayer.RunWorkerCompleted
        ' RestartPlay skips starting a busy worker, so a reset flagged during a run is carried out
        ' here.
        If _ForceReset Then RestartPlay(True)
    End Sub

    Private Sub StopPlay()
        If waveOutDevice IsNot Nothing Then
            waveOutDevice.Stop()
        End If
    End Sub

    Private _MinimumFrequency As Double
    Public Property MinimumFrequency As Double
        Get
            Return _MinimumFrequency
        End Get
        Set(ByVal value As Double)
            If _MinimumFrequency <> value Then
                _MinimumFrequency = value
                FrequencyCalculated = CalcFrequency(_Frequency)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _MaximumFrequency As Double
    Public Property MaximumFrequency As Double
        Get
            Return _MaximumFrequency
        End Get
        Set(ByVal value As Double)
            If _MaximumFrequency <> value Then
                _MaximumFrequency = value
                FrequencyCalculated = CalcFrequency(_Frequency)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    Private _Frequency As Double
    Public Property Frequency As Double
        Get
            Return _Frequency
        End Get
        Set(ByVal value As Double)
            If Math.Abs(_Frequency - value) > 0.0001 Then
                _Frequency = value
                FrequencyCalculated = CalcFrequency(_Frequency)
                ' Only a change in the folded value restarts playback: with a range of 100 to
                ' 12000, moving from 20000 to 10000 folds both to 10000, so FrequencyCalculated
                ' stays put.
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _FrequencyCalculated As Double
    Public Property FrequencyCalculated As Double
        Get
            Return _FrequencyCalculated
        End Get
        Set(ByVal value As Double)
            If Math.Abs(_FrequencyCalculated - value) > 0.0001 Then
                _FrequencyCalculated = value
                RestartPlay(True)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _AmplitudePercent As Double
    Public Property AmplitudePercent As Double
        Get
            Return _AmplitudePercent
        End Get
        Set(ByVal value As Double)
            If _AmplitudePercent <> value Then
                _AmplitudePercent = value
                RestartPlay(True)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Halves above the maximum, then doubles below the minimum, keeping the note's octave class:
    ''' 30000 gives 15000 then 7500 with a maximum of 12000, and 30 gives 60 then 120 with a minimum
    ''' of 100. Zero or negative input, or a minimum not below the maximum, returns the base
    ''' unchanged.
    ''' </summary>
    Private Function CalcFrequency(BaseF As Double)
        Dim F = BaseF

        If MinimumFrequency >= MaximumFrequency Then Return F

        While F > 0 AndAlso F > MaximumFrequency
            F /= 2
        End While

        While F > 0 AndAlso F < MinimumFrequency
            F *= 2
        End While

        Return F
    End Function


    Private Sub RestartPlay(ForceReset As Boolean)
        ' The flag is left set for the worker to read. If the worker is already busy, the flag stays
        ' set and RunWorkerCompleted starts the worker again.
        If ForceReset Then _ForceReset = True

        If BwPlayer.IsBusy Then Exit Sub
        BwPlayer.RunWorkerAsync()

    End Sub

    Private Sub BwPlayer_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BwPlayer.ProgressChanged
        If _Connect And _Run Then
            If Not BwPlayer.IsBusy Then BwPlayer.RunWorkerAsync()
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        StopPlay()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub waveOut_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOutDevice.PlaybackStopped
        Try
            ' The device is disposed only while a reset is pending; either way the reference is
            ' cleared, so the next run with Run on builds a new device.
            If _ForceReset Then waveOutDevice.Dispose()
            waveOutDevice = Nothing
        Catch ex As Exception

        End Try
    End Sub

End Class
