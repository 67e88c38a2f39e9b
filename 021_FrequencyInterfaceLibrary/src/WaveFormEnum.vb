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
    Peak = 2
    <Description("Rectangle")>
    Rectangle = 2
    <Description("Square")>
    Square = 3
    <Description("Smart")>
    Smart = 4
    <Description("Off")>
    Off = 5
    ''' <summary>An MP3 file played instead of a generated waveform (017 leaves its name out).</summary>
    <Description("Mp3")>
    Mp3 = 6
    ' Names other parts use for the same waveforms: 022 "Auto_Detect" shows as AUTO; 001 writes
    ' Peak as "2" and shows the amplitude only for Mean and Peak, the sine and the rectangle.
    ' (Peak stands above Rectangle so that ToString of 2 still gives "Rectangle".)
    Auto_Detect = Auto
    Mean = Sine
End Enum
