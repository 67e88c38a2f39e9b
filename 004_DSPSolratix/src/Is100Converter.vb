' Collapses the element when the bound number is within 0.1 of 100 and shows it otherwise. So
' 100.05 collapses, while 99.8 and 101 stay visible. ConvertBack throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class Is100Converter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Math.Abs(100 - CDbl(value)) < 0.1 Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
