' Visibility converter that ignores parameter and target type: a Visibility input becomes a
' Boolean, and other inputs become Visible or Collapsed.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BoolToVisConverter_simple
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is System.Windows.Visibility Then
                If CByte(value) = Visibility.Visible Then
                    Return True
                Else
                    Return False
                End If
            ElseIf TypeOf value Is Double Then
                If CDbl(value) > 0.0 Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            End If

            ' Remaining inputs go through CBool; Nothing gives False and therefore Collapsed.
            If CBool(value) = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

            If TypeOf value Is System.Windows.Visibility Then
                If CByte(value) = Visibility.Visible Then
                    Return True
                Else
                    Return False
                End If
            End If

            ' Unlike Convert, there is no Double branch here, so a Double passes through CBool,
            ' and both 0.5 and -1.0 yield Visible.
            If CBool(value) = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Function
    End Class
