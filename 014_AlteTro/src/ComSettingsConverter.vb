' Maps the integer 8 to Visible and any other value to Collapsed, and maps Visible back to 8 and
' anything else to 0. Non-numeric input makes CInt throw.
Imports System.Windows
Imports System.Windows.Data

Public Class ComSettingsConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If CInt(value) = 8 Then
            Return Visibility.Visible
        End If

        Return Visibility.Collapsed

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        If CType(value, Visibility) = Visibility.Visible Then
            Return 8
        End If

        Return 0

    End Function

End Class
