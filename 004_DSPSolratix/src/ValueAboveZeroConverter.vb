' Shows the element for any value greater than -1, so 0 and -0.5 are visible, and collapses it at
' -1 or below. The value must convert to Double. ConvertBack throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class ValueAboveZeroConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If CDbl(value) > -1 Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
