' Inverted boolean-to-visibility converter for WPF bindings: false shows the element and true
' collapses it.
Imports System.Windows.Data
Namespace OUTPUT___MainGUI.Converter
Public Class BoolNotVis
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CBool converts Nothing to False, so a null value gives Visible.
        If Not CBool(value) Then Return Windows.Visibility.Visible
        Return Windows.Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Compares the enum's numeric value through CByte; only Collapsed maps back to True, and
        ' Visible or Hidden give False.
        If CByte(value) = Windows.Visibility.Collapsed Then Return True
        Return False
    End Function
End Class
End Namespace
