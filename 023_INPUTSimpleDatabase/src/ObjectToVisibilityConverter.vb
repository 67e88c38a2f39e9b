' One-way WPF converter that turns a bound object into a Visibility value, with an optional
' inversion.
Imports System.Windows
Imports System.Windows.Data

Public Class ObjectToVisibilityConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        'Initial Visable
        Dim Visability As Visibility = Windows.Visibility.Visible
        ' Nothing stays Visible. Text containing "placeholder" in any letter case is also Visible,
        ' and every other value is Collapsed.
        If value IsNot Nothing Then
            If value IsNot Nothing AndAlso value.ToString.ToLower.Contains("placeholder") = True Then
                Visability = Windows.Visibility.Visible
            Else
                Visability = Windows.Visibility.Collapsed
            End If
        End If

        'Conversitin if the parameter is set to "1"
        If parameter = "1" Then
            If Visability = Visibility.Visible Then
                Visability = Windows.Visibility.Collapsed
            Else
                Visability = Windows.Visibility.Visible
            End If
        End If


        Return Visability
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only binding from source to target is supported.
        Throw New NotImplementedException
    End Function
End Class
