' Scales a width for a XAML multi-binding: the first value is multiplied by the second and divided
' by 50. For example, width 640 with scale 100 gives 1280. The first value may be a Double or a
' Single.
Imports System.Globalization
Imports System.Windows.Data

Public Class ScaleConverter

    Implements IMultiValueConverter

    Public Function Convert(values() As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As CultureInfo) As Object _
    Implements IMultiValueConverter.Convert

        Try

            If TypeOf values(0) Is Double Then

                Dim fWidth As Double = CType(values(0), Double)
                Dim fScale As Double = CType(values(1), Double)

                Return fWidth * fScale / 50

            Else

                ' A non-Double first value is cast to Single, so a Single frame rate from
                ' MainWindow can be scaled too.
                Dim fWidth2 As Single = CType(values(0), Single)
                Dim fScale2 As Double = CType(values(1), Double)

                Return fWidth2 * fScale2 / 50

            End If

        Catch ex As Exception

            ' Any failed cast or missing value gives 0.0 rather than an exception in the binding.
            Return 0.0

        End Try
    End Function

    Public Function ConvertBack(value As Object,
                                targetTypes() As Type,
                                parameter As Object,
                                culture As CultureInfo) _
    As Object() Implements IMultiValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function

End Class
