' Passes the bound value through unchanged in both directions, ignoring target type, parameter and
' culture, so a binding behaves as if it had no conversion at all.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class DebugConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        value = value
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        value = value
        Return value
    End Function
End Class
