' Inverted boolean-to-visibility converter for bindings. Both directions delegate to
' BoolToVisConverter.BoolVisibilityConverter with parameter "1", which flips the Boolean before
' the target type is applied. Any ConverterParameter given in the binding is ignored.
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Value converter that translates true to <see cref="Visibility.Collapsed"/> and false to
''' <see cref="Visibility.Visible"/>.
''' </summary>
Public Class BoolNotVisConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object,
        culture As System.Globalization.CultureInfo) As Object _
        Implements IValueConverter.Convert

        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
        culture As System.Globalization.CultureInfo) As Object _
        Implements IValueConverter.ConvertBack

        ' ConvertBack takes the same inverted path, so Collapsed with a Boolean target gives True.
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)

    End Function

End Class
