Namespace TB.SystemMain
''' <summary>Bitness of the operating system and of this process.</summary>
Public Class Wow
    Public Shared ReadOnly Property Is64BitOperatingSystem As Boolean
        Get
            Return Environment.Is64BitOperatingSystem
        End Get
    End Property
    Public Shared ReadOnly Property Is64BitProcess As Boolean
        Get
            Return Environment.Is64BitProcess
        End Get
    End Property
End Class
End Namespace
