''' <summary>
''' Unknown is 0, so an unset InOutEnum value reads as Unknown.
''' </summary>
Public Enum InOutEnum As Integer
    Unknown = 0
    FromDevice = 1
    ToDevice = 2
    ''' <summary>The device plugins' (022) names: Input is data from the device, Output data to it.</summary>
    Input = FromDevice
    Output = ToDevice
End Enum
