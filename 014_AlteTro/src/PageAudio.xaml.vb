' Turns terminal traffic into short bursts of sound played through the Windows PlaySound API.
' Incoming items from the device or the user are queued in _Data while the page is Active. A
' BackgroundWorker drains the queue in timed batches and turns each item's bytes into 8-bit
' samples. It hands each batch to one of ten players in turn, and each player adds a WAV header
' before playing from pinned memory. Lock and UnLock wrap a ManualResetEvent used as a gate,
' shared by Clear and PlayNow.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Runtime.InteropServices
Imports System.Text

Public Class PageAudio
    Implements System.ComponentModel.INotifyPropertyChanged, ITerminalDsp

#Region "Interface"

    Public Property PluginIndex As Integer Implements ITerminalBase.PluginIndex
    Public Property Encoding As System.Text.Encoding Implements ITerminalDsp.Encoding
    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser

#End Region

    Private _PlayerStream As New MemoryStream
    ''' <summary>
    ''' Gate shared by Lock and UnLock; it starts signalled, so the first Lock passes at once.
    ''' </summary>
    Private _ManualEvent As New ManualResetEvent(True)
    ''' <summary>
    ''' Longest time in milliseconds that Lock waits for the gate before taking it anyway.
    ''' </summary>
    Private _WaitTimeOut As Integer = 60000 '1 min

#Region "Players"
    ''' <summary>
    ''' Ten players filled in New, used in turn by PlayNow through _PlayerIndex.
    ''' </summary>
    Private LPlayers As List(Of RealTimeWAVPlayer)
    Private _PlayerIndex As Integer
#End Region

    Private WithEvents BWQueueWorker As New BackgroundWorker
    ''' <summary>
    ''' Pending items from both directions; the event handlers add to it and DoWork takes from it.
    ''' </summary>
    Private _Data As clsQueueItems
#Region "binding for design"


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    Public ReadOnly Property Icon As System.Windows.Media.ImageSource Implements ITerminalBase.Icon
        Get
            Return New System.Windows.Media.Imaging.BitmapImage(SELREREX.Web.WPF.modWeb.GetNavigationUri("/Images/AudioNote.png"))
        End Get
    End Property

    Private _Active As Boolean = False
    ''' <summary>
    ''' When false, both OnDataReceived handlers drop incoming items, so nothing is queued or
    ''' played.
    ''' </summary>
    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            If _Active = value Then Exit Property
            _Active = value
            RaisePropertyChanged("Active")
        End Set
    End Property
    Private _ShortNoise As Boolean = False
    ''' <summary>
    ''' Chosen by DoWork from the queue length (more than 30 items); it shortens every byte's tone
    ''' in GetWave from 32 samples to 6.
    ''' </summary>
    Public Property ShortNoise As Boolean
        Get
            Return _ShortNoise
        End Get
        Set(ByVal value As Boolean)
            If _ShortNoise = value Then Exit Property
            _ShortNoise = value
            RaisePropertyChanged("ShortNoise")
        End Set
    End Property

    Public ReadOnly Property Grid As System.Windows.Controls.Grid Implements ITerminalBase.Grid
        Get
            Return GridMain
        End Get
    End Property

    ''' <summary>
    ''' A missing value falls back to "0", so Active becomes true only when the stored text is
    ''' exactly "1".
    ''' </summary>
    Public Sub LoadSetting(ByVal fi As System.IO.FileInfo) Implements ITerminalBase.LoadSetting
        Dim XB As New clsXmlBuilder
        Dim sVal As String = ""

        If XB.ReadSingleValue(fi.FullName, "Settings", "Audio", "Active", sVal, "0") Then Me.Active = sVal = "1"
    End Sub

    Public Sub SaveSetting(ByVal fi As System.IO.FileInfo) Implements ITerminalBase.SaveSetting
        Dim XB As New clsXmlBuilder
        Dim sVal As String = ""

        ' Stores Active as "1" or "0", the form LoadSetting reads back.
        If XB.Modify(fi.FullName, "Settings", "Audio", "Active", IIf(Active, "1", "0")) Then
        End If
    End Sub

#End Region

    Public ReadOnly Property PluginTitle As String Implements ITerminalBase.PluginTitle
        Get
            Return "Audio"
        End Get
    End Property

    Public ReadOnly Property PublicToolbar As System.Windows.Controls.TabItem Implements ITerminalBase.PublicToolbar
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The queue is cleared under the gate so it does not overlap PlayNow's choice of player. Each
    ''' Stop calls the same shared StopPlay, so the loop issues that call once per player.
    ''' </summary>
    Public Sub Clear() Implements ITerminalDsp.Clear

        Lock()
        _Data.Clear()
        UnLock()

        For Each P As RealTimeWAVPlayer In LPlayers
            P.Stop()
        Next
    End Sub


    ''' <summary>
    ''' SyncLock lets one caller at a time wait and reset. If the gate stays closed for
    ''' _WaitTimeOut, WaitOne returns false and the gate is reset and taken anyway.
    ''' </summary>
    Public Sub Lock()
        SyncLock _ManualEvent
            _ManualEvent.WaitOne(_WaitTimeOut)
            _ManualEvent.Reset()
        End SyncLock
    End Sub

    Public Sub UnLock()
        _ManualEvent.Set()
    End Sub

    ''' <summary>
    ''' Called when the plugin receives data from the device
    ''' </summary>
    ''' <param name="datas"></param>
    ''' <remarks></remarks>
    Public Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        ' Items are copied one by one into _Data. The worker is started only when idle; items that
        ' arrive while it runs are handled by the restart in RunWorkerCompleted.
        If _Active Then
            For Each item In datas.GetAllItems(InOutEnum.Unknown, False)
                _Data.Add(item)
            Next
            If Not BWQueueWorker.IsBusy Then BWQueueWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Called when the plugin receives data typed by the user
    ''' </summary>
    ''' <param name="datas"></param>
    ''' <remarks></remarks>
    Public Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
        If _Active Then
            For Each item In datas.GetAllItems(InOutEnum.Unknown, False)
                _Data.Add(item)
            Next
            If Not BWQueueWorker.IsBusy Then BWQueueWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Every player is 8000 Hz, mono, unsigned 8-bit, the sample form GetWave produces. At that
    ''' rate, 32 samples per byte last 4 ms and 6 samples last 0.75 ms.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        LPlayers = New List(Of RealTimeWAVPlayer)

        For ind As Integer = 0 To 9
            LPlayers.Add(New RealTimeWAVPlayer(8000, 1, RealTimeWAVPlayer.AudioFormatEnum.Unsigned8Bit))
        Next

        _Data = New clsQueueItems
        Me.DataContext = Me


    End Sub

    Private Class AudioParameters
        Public Data() As Byte
        Public IsSending As Boolean
        Public Sub New(Data() As Byte, IsSending As Boolean)
            Me.Data = Data
            Me.IsSending = IsSending
        End Sub
    End Class

    ''' <summary>
    ''' Each byte sets how fast the phase advances, so larger byte values give higher pitch. The
    ''' phase carries over from byte to byte, so the wave is continuous across the whole batch.
    ''' </summary>
    Private Function GetWave(data() As Byte, Dir As InOutEnum) As Byte()
        Dim val As Boolean
        Dim wave As New List(Of Byte)
        Dim pos As Double
        Dim NbSamplePerByte As Integer = 32
        If ShortNoise Then NbSamplePerByte = 6

        For Each bte As Byte In data
            For i As Integer = 0 To NbSamplePerByte - 1
                Dim b As Double = Math.Sin(pos)
                ' A zero byte is treated as 1. Example: byte 100 adds 0.5 radians per sample,
                ' while byte 0 or 1 adds 0.005.
                pos += Math.Max(1, CInt(bte)) / 200
                ' Data going to the device is squared to full scale (0 or 255), so it sounds
                ' harsher than the pure sine used for other items.
                If Dir = InOutEnum.ToDevice Then
                    If b > 0 Then
                        b = 1
                    Else
                        b = -1
                    End If
                End If
                ' Maps the range -1..1 onto 0..255. Example: sin 0 gives 127.5, which CByte rounds
                ' to 128.
                b += 1
                b /= 2
                b *= 255
                ' Only the first sample of the batch and the sample at index 29 are cut to a third
                ' of their level.
                If (wave.Count = 0) Or (wave.Count = 29) Then
                    b = b / 3
                End If
                ' Clamping keeps CByte from overflowing.
                b = SELREREX.Math.modMath.myTrim(b, 0, 255)
                wave.Add(CByte(b))

                val = Not val
            Next
        Next
        Return wave.ToArray

    End Function

    Private Sub PlayNow(Data As Byte())
        ' The gate is held only while a player is chosen, so Clear can stop the current sound.
        Lock()
        With LPlayers(_PlayerIndex)
            ' Round-robin: after index 9 it wraps back to 0.
            _PlayerIndex += 1
            If _PlayerIndex > LPlayers.Count - 1 Then _PlayerIndex = 0
            UnLock()
            .play(Data)
        End With
    End Sub

    ''' <summary>
    ''' Collects as many queued items as the time budget allows into one sample buffer, then plays
    ''' it with a single call.
    ''' </summary>
    Private Sub BWQueueWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWQueueWorker.DoWork
        Dim StartTime As Date = Now

        Dim B() As Byte
        Dim WaveData As New List(Of Byte)
        Dim Dir As InOutEnum
        Dim DoSend As Boolean = True

        If _Data.Count > 30 Then
            ShortNoise = True
        Else
            ShortNoise = False
        End If

        Do While _Data.Count > 0
            ' At least the first item is taken, because little time has passed by then. After 5 ms
            ' the batch ends unless more than 20 items remain and less than 500 ms have gone by.
            ' Example: with 25 items waiting at 100 ms, the batch continues.
            If Now.Subtract(StartTime).TotalMilliseconds > 5 Then DoSend = False
            If Now.Subtract(StartTime).TotalMilliseconds < 500 And _Data.Count > 20 Then DoSend = True
            If Not DoSend Then Exit Do

            ' Returns the oldest item's bytes and sets Dir, which GetWave uses to choose a square
            ' or sine wave.
            B = _Data.GetFirstItem(Dir, True)

            Dim Wave() As Byte = GetWave(B, Dir)
            WaveData.AddRange(Wave)

        Loop
        ' PlayNow only returns after the sound has played (PlaySound is called without the async
        ' flag), so the worker stays busy for the whole batch.
        If WaveData.Count > 0 Then PlayNow(WaveData.ToArray)

        System.Threading.Thread.Sleep(1)

        ' Recomputed so the next run starts with the setting that fits the queue left behind.
        If _Data.Count > 30 Then
            ShortNoise = True
        Else
            ShortNoise = False
        End If
    End Sub

    ''' <summary>
    ''' Restarts the worker while items remain, since the handlers do not start it while it is busy.
    ''' </summary>
    Private Sub BWQueueWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWQueueWorker.RunWorkerCompleted
        If _Data.Count > 0 Then
            If Not BWQueueWorker.IsBusy Then BWQueueWorker.RunWorkerAsync()
        End If
    End Sub

End Class


''' <summary>
''' Wraps raw sample bytes in an in-memory WAV image and plays it through UnManagedSoundPlayer.
''' </summary>
Public Class RealTimeWAVPlayer
    Private sampleRate As Integer
    Private numberOfChannels As Integer
    Private AudioFormat As AudioFormatEnum 'Signed16Bit, Unsigned8Bit

    Sub New(sampleRate As Integer, numberOfChannels As Integer, AudioFormat As AudioFormatEnum)
        MyBase.New()
        Me.sampleRate = sampleRate
        Me.numberOfChannels = numberOfChannels
        Me.AudioFormat = AudioFormat
    End Sub

    Public Sub [Stop]()
        UnManagedSoundPlayer.StopPlay()
    End Sub

    ''' <summary>
    ''' The header is built from the sample count so its sizes match the data that follows.
    ''' </summary>
    Public Sub play(samples As Byte())
        Dim lstData As New List(Of Byte)

        Dim heada As Byte() = Me.getWavHeader(samples.Length)

        lstData.AddRange(heada)

        lstData.AddRange(samples)

        Try
            Dim da As Byte() = lstData.ToArray

            'create unmanaged buffer
            Dim handle As GCHandle = GCHandle.Alloc(da, GCHandleType.Pinned)
            ' The pinned array keeps a fixed address while PlaySound reads it. It is freed only
            ' after Play returns, which is safe because playback is synchronous here.
            Dim ptr As IntPtr = handle.AddrOfPinnedObject()

            ' Only SND_MEMORY is passed, so the pointer is read as a WAV image and the call blocks
            ' until playback ends.
            UnManagedSoundPlayer.Play(ptr, Now.Ticks.ToString, UnManagedSoundPlayer.soundConstants.SND_MEMORY)

            'free unmanaged buffer
            handle.Free()
        Catch ex As System.Exception

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds a tone around mid-level 127 with amplitude 127, so sample values stay between 0 and
    ''' 254.
    ''' </summary>
    Public Sub playSineWave(frequency As Integer, totalSampleLength As Integer)
        If frequency <= 0 Then
            Throw New InvalidDataException("frequency cannot be zero or negative.")
        End If

        Dim samples As New List(Of Byte)()

        For sampleIndex As Integer = 0 To totalSampleLength - 1
            ' The integer division sampleIndex \ 2 makes each phase step repeat over two samples.
            ' This matches the factor of 2 in secondsToSampleLength.
            Dim sampleValue = CByte(Math.Truncate(Byte.MaxValue \ 2 + (Byte.MaxValue \ 2) * Math.Sin(2 * (Math.PI / sampleRate) * frequency * (sampleIndex \ 2))))
            samples.Add(sampleValue)
        Next

        Me.play(samples.ToArray())
    End Sub

    Public Function secondsToSampleLength(seconds As Single) As Integer
        ' Example: at 8000 Hz, 0.5 seconds gives 8000 samples.
        Return CInt(Math.Truncate(sampleRate * seconds * 2))
    End Function

    ''' <summary>
    ''' Writes the standard 44-byte RIFF/WAVE header in PCM form. For 320 mono 8-bit samples at 8000
    ''' Hz, the size field is 356, the byte rate is 8000 and the block align is 1.
    ''' </summary>
    Private Function getWavHeader(totalSamples As Integer) As Byte()
        Using wave = New MemoryStream()

            Dim bitsPerSample% = If(AudioFormat = AudioFormatEnum.Signed16Bit, 16, 8)

            ' BinaryWriter writes numbers little-endian whatever encoding is given; the encoding
            ' would only matter for text, and none is written.
            Using writer As New BinaryWriter(wave, System.Text.Encoding.BigEndianUnicode)
                'wav header
                writer.Write(New Byte() {82, 73, 70, 70}) 'chunk id
                writer.Write(36 + totalSamples * numberOfChannels * (bitsPerSample \ 8)) 'filesize
                writer.Write(New Byte() {87, 65, 86, 69}) 'WAVE
                writer.Write(New Byte() {102, 109, 116, 32}) 'fmt_
                writer.Write(16) 'subchunk1size
                writer.Write(CShort(1)) 'audio format
                writer.Write(CShort(numberOfChannels))
                writer.Write(sampleRate)
                writer.Write(sampleRate * numberOfChannels * (bitsPerSample \ 8)) 'byterate
                writer.Write(CShort(numberOfChannels * (bitsPerSample \ 8))) 'blockalign
                writer.Write(CShort(bitsPerSample)) 'bits per sample
                writer.Write(New Byte() {100, 97, 116, 97}) 'data
                writer.Write(totalSamples * numberOfChannels * (bitsPerSample \ 8)) 'subchunk2size

                Return wave.ToArray()

            End Using
        End Using
    End Function


    Enum AudioFormatEnum
        Signed16Bit = 0
        Unsigned8Bit = 1

    End Enum
End Class


Friend Class UnManagedSoundPlayer
    'http://www.drdobbs.com/windows/using-the-low-level-sound-api/184404066
    Public Enum soundConstants
        SND_SYNC = &H0                      '// play synchronously (default) 
        SND_ASYNC = &H1                     '// play asynchronously 
        SND_NODEFAULT = &H2                 '// silence (!default) if sound not found 
        SND_MEMORY = &H4                    '// lpszSoundName points to a memory file
        SND_LOOP = &H8                      '// loop the sound until next sndPlaySound 
        SND_NOSTOP = &H10                   '// don't stop any currently playing sound 
        SND_NOWAIT = &H2000                 '// don't wait if the driver is busy 
        SND_ALIAS = &H10000                 '// name is a registry alias 
        SND_ALIAS_ID = &H110000             '// alias is a predefined ID
        SND_FILENAME = &H20000              '// name is file name 
        SND_RESOURCE = &H40004              '// name is resource name or atom 
        SND_PURGE = &H40                    '// purge non-static events for task - doesn't work on Win32
        SND_APPLICATION = &H80              '// look for application specific association - doesn't work on Win32
    End Enum

    ''' <summary>
    ''' Win32 PlaySound; with SND_MEMORY, data points to a whole WAV image held in memory.
    ''' </summary>
    Declare Function PlaySound Lib "winmm.dll" Alias "PlaySound" (ByVal data As IntPtr, ByVal SoundName As System.Text.StringBuilder, ByVal flag As Integer) As Boolean

    Public Shared Function Play(ByVal data As IntPtr, ByVal SoundName As String, SoundFlags As soundConstants) As Boolean
        Dim aliasName As New StringBuilder
        aliasName.Append(SoundName)

        Return PlaySound(data, aliasName, SoundFlags)
    End Function

    ''' <summary>
    ''' Uses the fixed name "MYSOUND" with SND_MEMORY.
    ''' </summary>
    Public Shared Function Play(ByVal data As IntPtr) As Boolean
        Return Play(data, "MYSOUND", soundConstants.SND_MEMORY)
    End Function

    Public Shared Sub StopPlay(ByVal SoundName As String)
        Dim aliasName As New StringBuilder
        aliasName.Append(SoundName)

        ' Passes a null pointer with flag value &H40, the same value as SND_PURGE in the enum
        ' above.
        PlaySound(IntPtr.Zero, aliasName, &H40)
    End Sub

    ''' <summary>
    ''' Uses the same fixed name as the short Play overload.
    ''' </summary>
    Public Shared Sub StopPlay()
        StopPlay("MYSOUND")
    End Sub
End Class
