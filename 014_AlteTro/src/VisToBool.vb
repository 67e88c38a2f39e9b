' WPF binding converter from Visibility to Boolean: Visible gives True, and Hidden or Collapsed
' gives False, with a parameter of 1 flipping the result. ConvertBack maps True to Visible and
' False to Collapsed, with the same flip.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public Class VisToBool : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Visibility's underlying type is Byte, so the boxed enum converts numerically; Hidden and
        ' Collapsed both fall into the False branch.
        Dim visibilityObject As Visibility = CByte(value)
        Dim boolValue As Boolean

        If visibilityObject = Visibility.Visible Then
            boolValue = True
        Else
            boolValue = False
        End If

        If Not parameter Is Nothing Then
            ' Both the integer 1 and the text "1" invert here, but non-numeric parameter text
            ' throws.
            If CInt(parameter) = 1 Then
                boolValue = Not boolValue
            End If
        End If

        Return boolValue
    End Function ' Convert

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim boolValue As Boolean = CBool(value)
        ' Here only the text "1" inverts; False maps to Collapsed, never to Hidden.
        If parameter IsNot Nothing AndAlso parameter.ToString = "1" Then boolValue = Not boolValue
        If boolValue Then Return System.Windows.Visibility.Visible

        Return System.Windows.Visibility.Collapsed
    End Function ' ConvertBack

End Class ' VisToBool
