' Turns a numeric binding value into a WPF brush using symmetric bands: red at both ends, amber
' next in and green in the middle. The converter parameter picks between a saturated palette and a
' pale one.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ContactivityToColorConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The parameter "1" selects solid colours, and any other parameter selects tints. The
        ' bands are: below 4 red, 4 to under 10 amber, 10 to under 50 green, 50 to under 75 amber,
        ' and 75 or more red again. For example, 60 gives amber, and 3.9 and 80 both give red.
        If parameter = "1" Then
            Select Case CDbl(value)
                Case Is < 4
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))
                Case Is < 10
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 200, 0))
                Case Is < 50
                    Return New SolidColorBrush(Color.FromArgb(255, 0, 255, 0))
                Case Is < 75
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 200, 0))
                Case Else
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))
            End Select
        Else
            ' These are the same band limits as above, with pale pink, pale yellow and pale green
            ' tints, suited to a background rather than a foreground.
            Select Case CDbl(value)
                Case Is < 4
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 200, 200))
                Case Is < 10
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 250, 200))
                Case Is < 50
                    Return New SolidColorBrush(Color.FromArgb(255, 220, 250, 220))
                Case Is < 75
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 250, 200))
                Case Else
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 200, 200))
            End Select
        End If

    End Function

    ''' <summary>
    ''' Only one-way bindings can use this converter, because pushing a value back always throws.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
