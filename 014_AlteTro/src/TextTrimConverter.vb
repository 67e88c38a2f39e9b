' Display converter that caps text at 33 characters: Nothing shows as empty, and longer values are
' cut to 30 characters plus an ellipsis.
Imports System
Imports System.Globalization
Imports System.Windows.Data

Public Class TextTrimConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return [String].Empty
        Else
            ' The threshold 33 equals the 30 kept characters plus three dots, so output never
            ' exceeds 33 characters: a 33-character string stays whole, and a 34-character one
            ' becomes 30 + "..." = 33.
            If value.ToString().Length > 33 Then
                Return value.ToString().Substring(0, 30) + "..."
            Else
                Return value.ToString()
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Trimming loses characters, so this converter is one-way and any write-back throws.
        Throw New NotImplementedException("No converter implemented to convert back from trimmed string")
    End Function
End Class
