' WPF value converter that shortens a file path for display by handing it to
' SELREREX.FileSystem.modFileSystem.TrimPath with a font and a width of 350. The font is made
' once, on the first conversion, and kept in a shared field for every instance.
Imports System.Windows.Data
Public Class TrimFileNameConverter
    Implements IValueConverter
    Public Shared Fnt As System.Drawing.Font = Nothing

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Try
                ' If Arial cannot be created, the system default font is used instead.
                If Fnt Is Nothing Then Fnt = New System.Drawing.Font("Arial", 10)
            Catch ex As Exception
                Try
                    Fnt = System.Drawing.SystemFonts.DefaultFont
                Catch
                End Try
            End Try

            Dim FI As New IO.FileInfo(value.ToString)
            Return SELREREX.FileSystem.modFileSystem.TrimPath(FI, Fnt, 350)
        Catch ex As Exception
            ' Any failure, including a null value reaching ToString, returns the input unchanged
            ' so the binding still shows the raw text.
            Return value
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return New NotImplementedException
    End Function
End Class
