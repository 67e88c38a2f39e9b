' Turns a height into a Visibility value: above 400 shows the element, 400 or less collapses it,
' and a ConverterParameter of "1" inverts the result. A Size is reduced to its Height first. A
' Boolean maps true to a number above the threshold and false to one below it, so true shows and
' false hides before any inversion.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class HeightToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim result As Visibility = Visibility.Visible

        If value.GetType Is GetType(System.Windows.Size) Then
            value = CType(value, System.Windows.Size).Height
        End If

        If value.GetType Is GetType(Boolean) Then
            If value Then
                value = 999999
            Else
                value = 1
            End If
        End If

        If CDbl(value) > 400 Then
            result = Visibility.Visible
        Else
            result = Visibility.Collapsed
        End If
        If parameter = "1" Then
            If result = Visibility.Visible Then
                result = Visibility.Collapsed
            Else
                result = Visibility.Visible
            End If
        End If

        Return result
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
