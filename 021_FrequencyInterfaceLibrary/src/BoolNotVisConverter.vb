' Converts with inverted logic: both directions call the shared BoolVisibilityConverter with
' parameter "1", so True becomes Collapsed, False becomes Visible, and Visibility.Visible converts
' back to False.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BoolNotVisConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function
End Class
