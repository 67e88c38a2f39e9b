' One-way binding converter that reports whether a value has any text: Nothing or an empty string
' gives False, anything else True.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public Class TextToBool

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CStr turns non-string values into their text, so the number 0 becomes "0" and yields
        ' True; whitespace-only text also counts as present.
        Dim in_text As String = CStr(value)
        If String.IsNullOrEmpty(in_text) Then Return False
        Return True
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Returning Nothing means no value flows back to the source.
        Return Nothing
    End Function

End Class
