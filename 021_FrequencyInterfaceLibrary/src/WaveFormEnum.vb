Imports System.ComponentModel

''' <summary>
''' Unknown is -1, so the default value zero means Auto.
''' </summary>
Public Enum WaveFormEnum
    <Description("Unknown")>
    Unknown = -1
    <Description("Auto")>
    Auto = 0
    <Description("Sine")>
    Sine = 1
    <Description("Rectangle")>
    Rectangle = 2
    <Description("Square")>
    Square = 3
    <Description("Smart")>
    Smart = 4
    <Description("Off")>
    Off = 5
End Enum
