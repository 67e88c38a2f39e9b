' Converts a Boolean into the opposite WPF visibility for bindings: True hides the element as
' Collapsed and False shows it. ConvertBack maps Visible back to False and any other state to
' True.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls

Public Class BooleanNotToVisibility
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo) _
                            As Object Implements IValueConverter.Convert
        ' A Nothing value converts to False here, so an unset binding shows the element.
        Dim t As Boolean = CType(value, Boolean)
        If t Then
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As System.Type, _
                                ByVal parameter As Object, _
                                ByVal culture As System.Globalization.CultureInfo) _
                                As Object Implements IValueConverter.ConvertBack
        ' CType throws if the value is not a Visibility.
        Dim t As Visibility = CType(value, Visibility)
        If t = Visibility.Visible Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
