' WPF value converters for a frequency interface, each turning a bound source value into display
' text, an opacity, a Boolean, a Visibility or a number, and some back again. Each class stands
' alone and keeps no state; only WaveToOpacityConverter reads outside state, through the shared
' ucFrequencySet.SineAmplitudeAdjustmentSupported flag. Conversion failures are caught and mapped
' to fixed fallbacks such as "#ERR", 0.0 or 0 ticks, so a bad value never throws into the binding
' engine.
Imports MAINInterface.TB.Math.modMath
Imports System.Windows
Imports System.Windows.Data

Public Class DoubleToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            ' The False argument is passed unchanged to HzToKhzMhz; any exception it raises turns
            ' the displayed text into "#ERR".
            Convert = HzToKhzMhz(value, False)
        Catch ex As Exception
            Convert = "#ERR"
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Try
            ' Edited text goes through kHzMhzToHz and is forced to Double; text that cannot be
            ' parsed writes 0.0 back to the source.
            ConvertBack = CDbl(kHzMhzToHz(value.ToString))
        Catch ex As Exception
            ConvertBack = 0.0
        End Try

    End Function
End Class

Public Class PercentHzConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Convert = 0.0

        Try
            Dim freq As Double = value
            Dim percent As Double = parameter
            ' The parameter is a percentage of the bound frequency, e.g. parameter 25 with 440
            ' gives 0.25 * 440 = 110.
            Convert = percent / 100 * freq
        Catch ex As Exception

        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ConvertBack = 0.0

        Try
            Dim f As Double = value
            Dim p As Double = parameter
            ' This inverts Convert: 110 / 25 * 100 = 440. A zero parameter gives Infinity or NaN
            ' from Double division rather than an exception, so the catch does not cover it.
            ConvertBack = f / p * 100
        Catch ex As Exception

        End Try

    End Function
End Class

Public Class WaveToOpacityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim opacity As Double = 0.25
        Dim wave As WaveFormEnum = value
        Dim supportsSineAmp As Boolean = ucFrequencySet.SineAmplitudeAdjustmentSupported

        ' Full opacity applies to Rectangle, Square and Smart, and to Sine only while the shared
        ' flag is set; every other waveform stays at 0.25.
        If wave = WaveFormEnum.Rectangle Or wave = WaveFormEnum.Square Or wave = WaveFormEnum.Smart Or (wave = WaveFormEnum.Sine And supportsSineAmp) Then
            opacity = 1
        End If

        If targetType Is GetType(Boolean) Then
            ' For Boolean targets the same rule yields True exactly in the full-opacity cases.
            Return opacity > 0.5
        End If

        Return opacity
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

Public Class DoubleTimeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' The value is taken as ticks and narrowed to Long for the TimeSpan constructor.
        Dim ts As New TimeSpan(CDbl(value))
        ' Minutes come from TotalMinutes, so they are not capped at 59. For example, 1,230,000,000
        ' ticks is 123 s and shows "02:03", and 90 minutes shows "90:00".
        Return String.Format("{0:00}:{1:00}", Math.Floor(ts.TotalMinutes), Math.Floor(ts.Seconds))

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim ticks As Double = 0
        Try
            Dim mm As String = value.ToString.Split(":")(0)
            Dim ss As String = value.ToString.Split(":")(1)
            ' Parts are converted to Integer implicitly. "02:03" gives 1,230,000,000 ticks, and
            ' TimeSpan carries extra seconds, so "01:75" gives 135 s. Text with no colon or with
            ' non-numeric parts leaves ticks at 0.
            ticks = (New TimeSpan(0, mm, ss)).Ticks
        Catch ex As Exception

        End Try

        Return ticks
    End Function
End Class

Public Class NoteTitleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim title As String = Nothing

        If value IsNot Nothing AndAlso TypeOf value Is FrequencySet Then
            Dim fs As FrequencySet = value
            If fs.Notes IsNot Nothing Then
                If fs.Notes.ContainsKey("Title") Then
                    title = fs.Notes("Title")
                End If
            End If
        End If

        ' A missing Notes dictionary, a missing "Title" key or a Nothing title all collapse the
        ' element. An empty string still counts as a title and stays Visible.
        If targetType Is GetType(Visibility) Then
            If title Is Nothing Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        Else
            Return title
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class


Public Class OpacityToBlurConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The input is ignored and 0 is returned for every value.
        Return 0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
