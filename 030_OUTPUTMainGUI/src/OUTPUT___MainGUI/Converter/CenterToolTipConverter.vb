' Multi-binding converter that turns a label width and a tooltip width into the horizontal offset
' that centres the tooltip over the label.
Namespace OUTPUT___MainGUI.Converter
Public Class CenterToolTipConverter : Implements System.Windows.Data.IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' While any source binding is still unresolved, it returns NaN instead of attempting the
        ' arithmetic.
        If values.FirstOrDefault(Function(v) v Is System.Windows.DependencyProperty.UnsetValue) IsNot Nothing Then Return Double.NaN
        Try
            Dim LBL_Width As Double = CType(values(0), Double)
            Dim Tooltip_Width As Double = CType(values(1), Double)
            ' Half-width difference: label 100 and tooltip 60 give 50 - 30 = 20, and a tooltip
            ' wider than the label gives a negative offset.
            Return (LBL_Width / 2) - (Tooltip_Width / 2)
        Catch
            Return Double.NaN
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' One-way only; no widths can be recovered from an offset.
        Throw New System.NotSupportedException
    End Function
End Class
End Namespace
