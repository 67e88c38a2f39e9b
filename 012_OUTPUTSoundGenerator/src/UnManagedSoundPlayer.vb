Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Thin wrapper over winmm PlaySound.
''' </summary>
Friend Class UnManagedSoundPlayer
    <DllImport("winmm.dll")>
    Public Shared Function PlaySound(data As IntPtr, SoundName As System.Text.StringBuilder, flag As Integer) As Boolean
    End Function
    Public Shared Function Play(ByVal data As IntPtr, SoundName As String, ByVal SoundFlags As soundConstants) As Boolean
        Dim StringBuf As StringBuilder = New StringBuilder
        StringBuf.Append(SoundName)
        Return PlaySound(data, StringBuf, SoundFlags)
    End Function
    Public Shared Function Play(ByVal data As IntPtr) As Boolean
        ' SND_MEMORY alone plays synchronously, because SND_SYNC is zero; the call returns when
        ' the sound has finished.
        Return Play(data, "MYSOUND", soundConstants.SND_MEMORY)
    End Function
    Public Shared Sub StopPlay(SoundName As String)
        Dim StringBuf As StringBuilder = New StringBuilder
        StringBuf.Append(SoundName)
        ' A null data pointer makes PlaySound stop the waveform sound that is playing; 64 equals
        ' SND_PURGE.
        PlaySound(IntPtr.Zero, StringBuf, 64)
    End Sub
    Public Shared Sub StopPlay()
        StopPlay("MYSOUND")
    End Sub
    ''' <summary>
    ''' Values match the winmm SND_ flags and can be combined with Or.
    ''' </summary>
    Public Enum soundConstants
        SND_SYNC = 0        '  play synchronously (default)
        SND_ASYNC = 1       '  play asynchronously 
        SND_NODEFAULT = 2   '  silence (!default) if sound not found
        SND_MEMORY = &H4    '  pszSound points to a memory file
        SND_LOOP = &H8      '  loop the sound until next sndPlaySound
        SND_NOSTOP = &H10   '  don't stop any currently playing sound
        SND_NOWAIT = &H2000 '  don't wait if the driver is busy
        SND_ALIAS = &H10000 '  name is a registry alias
        SND_ALIAS_ID = &H110000     '  alias is a pre d id
        SND_FILENAME = &H20000      '  name is file name
        SND_RESOURCE = &H40004      '  name is resource name or atom
        SND_PURGE = &H40
        SND_APPLICATION = &H80      '  look for application specific association
    End Enum
End Class
