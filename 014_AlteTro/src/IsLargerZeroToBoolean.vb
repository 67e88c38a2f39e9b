' Turns a bound value into a Boolean for WPF bindings: strings by emptiness, any other value by
' whether its integer conversion exceeds zero.
Imports System.Windows.Data

Public Class IsLargerZeroToBoolean
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Any non-empty string is True, even "0".
        If TypeOf value Is String Then
            If String.IsNullOrEmpty(CStr(value)) Then Return False Else Return True
        ElseIf CInt(value) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only one-way bindings can use this converter.
        Throw New NotImplementedException("Boolean to Integer not supported")
    End Function
End Class
