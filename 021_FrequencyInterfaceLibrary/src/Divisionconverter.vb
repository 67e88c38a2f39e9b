' Scales a size by percentages for bindings: the source is a FrameworkElement's RenderSize or a
' Size, and the parameter "W,H" gives width and height percentages. For example, RenderSize
' 400x300 with parameter "50,25" yields a Size of 200x75; any other value type leaves the input at
' 0x0.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class DivisionConverter
    Implements IValueConverter

    Public Function Convert(value As Object,
                                targetType As System.Type,
                                parameter As Object,
                                culture As System.Globalization.CultureInfo) _
                      As Object Implements IValueConverter.Convert
        Dim result As Size = Size.Empty
        Dim input As Size

        If TypeOf (value) Is FrameworkElement Then
            Dim _source = DirectCast(value, FrameworkElement)
            input = _source.RenderSize
        End If
        If TypeOf (value) Is Size Then
            Dim _source = DirectCast(value, Size)
            input = _source
        End If

        ' Parsing sits outside the Try, so a missing or non-numeric parameter throws; CDbl reads
        ' with the current culture.
        Dim W As Double = CDbl(parameter.ToString.Split(","c)(0))
        Dim H As Double = CDbl(parameter.ToString.Split(","c)(1))


        ' A negative product makes the Size constructor throw, and the catch then leaves
        ' Size.Empty as the result.
        Try
            result = New Size(input.Width / 100.0 * W, input.Height / 100.0 * H)
        Catch ex As Exception
        End Try

        Return result
    End Function

    Public Function ConvertBack(value As Object,
                                    targetType As System.Type,
                                    parameter As Object,
                                    culture As System.Globalization.CultureInfo) _
                         As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
