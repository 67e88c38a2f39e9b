' Converts TimeSpan-style ticks (10,000,000 per second) to whole seconds and back.
Imports System.Windows.Data

Public Class TicksToSecondsConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' CInt rounds halves to even: 15,000,000 ticks gives 2 and 25,000,000 ticks gives 2.
        Return CInt(CLng(value) / 10000000)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return CInt(value) * 10000000L
    End Function

End Class
