' Lets WPF multi-bindings show the average of several numeric sources, and on write-back pushes
' that one value to every source.
Imports System.Windows.Data

Public Class DoubleConverter
    Implements IMultiValueConverter

    Public Function Convert(
ByVal values() As Object,
ByVal targetType As System.Type,
ByVal parameter As Object,
ByVal culture As System.Globalization.CultureInfo) As Object _
Implements IMultiValueConverter.Convert

        ' Each value goes through CDbl, so 2, 4 and 9 give 5. A non-numeric value throws, and an
        ' empty array makes Average throw.
        Return values.Average(Function(v) CDbl(v))
    End Function

    Public Function _
ConvertBack(
ByVal value As Object,
ByVal targetTypes() As System.Type,
ByVal parameter As Object,
ByVal culture As System.Globalization.CultureInfo) _
As Object() Implements IMultiValueConverter.ConvertBack

        ' Every target gets the same unchanged value, so 5 written back to three sources sets all
        ' three to 5.
        Return Array.ConvertAll(targetTypes, Function(t) CObj(value))
    End Function
End Class
