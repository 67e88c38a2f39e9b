' Shows the element when the bound number is greater than 2 and collapses it at 2 or below. A
' ConverterParameter of "NOT" swaps the two outcomes, so 3 then collapses and 2 shows. ConvertBack
' throws, so only one-way conversion is supported.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class WideConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If parameter = "NOT" Then
            If CDbl(value) > 2 Then Return Visibility.Collapsed
            Return Visibility.Visible
        Else
            If CDbl(value) > 2 Then Return Visibility.Visible
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
