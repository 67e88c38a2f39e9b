' Maps a number to a SolidColorBrush for WPF bindings. The ConverterParameter picks one of three
' palettes, and any other parameter uses a fourth, default palette. Each palette splits the value
' into bands at 4 and 10, then at either 40, 60 and 75 or at 50 and 75. Select Case tries the
' clauses in order, so each "Case < n" covers values from the previous bound up to but not
' including n. A new brush is built on every call, and CDbl throws if the value cannot convert to
' Double.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ContactivityToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert


        ' Palette 1 is symmetric: red below 4 and from 75 up, amber for 4 to 10 and for 50 to 75,
        ' and green only in the middle band from 10 to 50. For example, 30 gives green and 60
        ' gives amber.
        If parameter = "1" Then
            Select Case CDbl(value)
                Case < 4
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))
                Case < 10
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 200, 0))
                Case < 50
                    Return New SolidColorBrush(Color.FromArgb(255, 0, 255, 0))
                Case < 75
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 200, 0))
                Case Else
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))
            End Select
        ElseIf parameter = "2" Then
            Select Case CDbl(value)
                Case < 4
                    Return New SolidColorBrush(Color.FromArgb(255, 50, 150, 50))
                Case < 10
                    Return New SolidColorBrush(Color.FromArgb(255, 50, 150, 50))
                Case < 40
                    Return New SolidColorBrush(Color.FromArgb(255, 50, 50, 0))
                Case < 60
                    Return New SolidColorBrush(Color.FromArgb(255, 100, 20, 0))
                Case < 75
                    Return New SolidColorBrush(Color.FromArgb(255, 100, 0, 0))
                Case Else
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))
            End Select
        ElseIf parameter = "3" Then
            ' Palette 3 goes from green through yellow to red as the value rises. For example, 30
            ' passes Case < 4 and Case < 10, stops at Case < 40, and returns yellow (255, 255, 0).
            Select Case CDbl(value)
                Case < 4
                    Return New SolidColorBrush(Color.FromArgb(255, 0, 255, 0))
                Case < 10
                    Return New SolidColorBrush(Color.FromArgb(255, 0, 200, 0))
                Case < 40
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 255, 0))
                Case < 60
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 100, 0))
                Case < 75
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 50, 0))
                Case Else
                    Return New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))
            End Select
        End If

        Select Case CDbl(value)
            Case < 4
                Return New SolidColorBrush(Color.FromArgb(255, 150, 50, 50))
            Case < 10
                Return New SolidColorBrush(Color.FromArgb(255, 150, 100, 100))
            Case < 50
                Return New SolidColorBrush(Color.FromArgb(255, 50, 50, 50))
            Case < 75
                Return New SolidColorBrush(Color.FromArgb(255, 150, 100, 200))
            Case Else
                Return New SolidColorBrush(Color.FromArgb(255, 150, 50, 50))
        End Select
    End Function

    ''' <summary>
    ''' ConvertBack throws, so this converter supports only one-way bindings.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
