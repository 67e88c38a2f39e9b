' Stores a titled frequency entry and renders it as semicolon-separated text.
Imports FrequencyInterfaceLibrary

Public Class RangeItem

    Public Property Title As String
    Public Property Frequency As Double
    Public Property Range As String

    Public MatchPercent As Double

    Public Overrides Function ToString() As String
        ' Frequency prints as eight zero-padded digits, so 1234.7 gives 00001235.
        Return String.Format("{0};{1:00000000};{2}", Range, Frequency, Title)
    End Function

End Class
