Namespace vXCopy
''' <summary>
''' One file to copy: the paths (from CmdLineSettingLib) plus the state the copier reports through
''' its events (item and thread numbers, status texts, percent done, bytes copied, start time).
''' </summary>
Public Class FileToProcess
    Inherits CmdLineSettingLib

    Public Property ItemNumber As Integer
    Public Property ThreadID As Integer
    Public Property ItemStatus As String = ""
    Public Property ErrorStatus As String = ""
    Public Property ProcessStatus As Decimal
    Public Property BytesCopied As Long
    Public Property StartCopyDateTime As Date
End Class
End Namespace
