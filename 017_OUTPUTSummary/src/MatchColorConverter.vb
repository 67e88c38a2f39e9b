' Turns a match delta into a colour that runs from green, for deltas up to 1000, toward red as the
' delta grows. It serves as a one-way WPF value converter, or, as FrequencyMatchSpan uses it, a
' way to get a System.Drawing.Color. Non-Double input, NaN and infinities give Transparent.
Imports System.Windows.Media
Imports System.Windows.Data
Imports System.Globalization

Public Class MatchColorConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim c As Color = Colors.Transparent
        If TypeOf value Is Double Then

            If Double.IsNaN(value) Or Double.IsInfinity(value) Then
                c = Colors.Transparent
            Else

                Dim percent As Single
                If (TypeOf value Is Double) OrElse (TypeOf value Is Single) Then
                    ' Capping at Integer.MaxValue keeps CInt from overflowing on very large
                    ' deltas.
                    value = Math.Min(Integer.MaxValue, value)
                End If
                ' The green share is 1000 / delta × 255, clamped to 0..255, and red is the
                ' remainder: 4000 gives 63.75, so green 64 and red 191; a delta of 0 divides to
                ' infinity and clamps to full green.
                percent = 1000 / CInt(value) * 255
                percent = Math.Max(0, Math.Min(255, percent))
                Dim go As Byte = percent
                Dim ro As Byte = 255 - percent

                c = Color.FromArgb(255, ro, go, 0)
            End If

        End If

        ' Callers asking for System.Drawing.Color get the same ARGB values converted; any other
        ' target gets the WPF Color.
        If targetType Is GetType(System.Drawing.Color) Then
            Return System.Drawing.Color.FromArgb(c.A, c.R, c.G, c.B)
        Else
            Return c
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
