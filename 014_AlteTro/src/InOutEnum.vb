''' <summary>
''' Unknown is 0, so an unset InOutEnum value reads as Unknown.
''' </summary>
Public Enum InOutEnum As Integer
    Unknown = 0
    FromDevice = 1
    ToDevice = 2
End Enum
