' Binding converter that negates a Boolean in both directions, because negation is its own
' inverse; parameter and culture are ignored.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public Class NotBool

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CBool(Nothing) is False, so an unset value displays as True; a value CBool cannot
        ' convert throws.
        Return Not CBool(value)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Not CBool(value)
    End Function

End Class
