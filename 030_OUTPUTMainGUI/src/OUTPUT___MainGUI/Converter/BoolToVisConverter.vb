' Boolean-to-visibility converter for WPF bindings: true shows the element, false collapses it,
' and ConvertBack reverses that mapping.
Imports System.Windows
Imports System.Windows.Data

Namespace OUTPUT___MainGUI.Converter
Public Class BoolToVisConverter
    Implements IValueConverter

    Public Function Convert(
                ByVal value As Object,
                ByVal targetType As Type,
                ByVal parameter As Object,
                ByVal culture As System.Globalization.CultureInfo) _
                As Object Implements IValueConverter.Convert
        ' Never yields Hidden, so a false value also frees the element's layout space.
        Return If(CBool(value), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(
                ByVal value As Object,
                ByVal targetType As Type,
                ByVal parameter As Object,
                ByVal culture As System.Globalization.CultureInfo) _
                As Object Implements IValueConverter.ConvertBack
        ' Only Visible maps back to True; Hidden and Collapsed both give False.
        Return If(CByte(value) = Visibility.Visible, True, False)
    End Function
End Class
End Namespace
