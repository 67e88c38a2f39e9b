' Builds multi-line text from a collection of FrequencySet objects, one line per set. Reflection
' reads each string, integer, double, boolean or Int64 property and compares it with a newly
' constructed FrequencySet, so only values that differ from those defaults are listed. Errors
' inside one set are swallowed so later sets are still listed, and an outer error returns whatever
' text was built so far.
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports FrequencyInterfaceLibrary

Public Class SettingsFrequencyConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim strOut As String

        ' A null binding yields Nothing rather than an empty string.
        If value Is Nothing Then
            Return Nothing
        End If

        strOut = ""

        Try

            ' A default instance is the baseline; a property is shown only when it differs from
            ' this instance's value.
            Dim zero As New FrequencyInterfaceLibrary.FrequencySet

            ' DirectCast needs an ObservableCollection(Of FrequencySet); any other type throws and
            ' is caught by the outer handler, returning "".
            For Each Set1 As FrequencySet In DirectCast(value, ObservableCollection(Of FrequencySet))

                Try

                    Dim columns = Set1.GetType.GetProperties
                    For Each column As Reflection.PropertyInfo In columns

                        If column.PropertyType Is GetType(String) Or
                           column.PropertyType Is GetType(Integer) Or
                           column.PropertyType Is GetType(Double) Or
                           column.PropertyType Is GetType(Boolean) Or
                           column.PropertyType Is GetType(Int64) Then

                            Dim oValue = column.GetValue(Set1, Nothing)
                            Dim oValueNull = column.GetValue(zero, Nothing)
                            ' Both values are Object, so <> is evaluated late-bound; for example,
                            ' a Frequency of 0 against a default of 0 gives False and the property
                            ' is left out.
                            Dim bIsValid As Boolean = oValue <> oValueNull

                            ' These name checks ignore case, so a property named, for example,
                            ' IsVisible or Selected is never listed, even when it has changed.
                            If column.Name.ToLower.Contains("visible") Then
                                bIsValid = False
                            End If

                            If column.Name.ToLower.Contains("select") Then
                                bIsValid = False
                            End If

                            If bIsValid Then
                                Dim strUnit = ""
                                If column.Name = "Frequency" Then
                                    strUnit = "Hz"
                                End If
                                If column.Name = "MeasureValuePercent" Then
                                    strUnit = "%"
                                End If


                                ' Time is shown without a label, as a TimeSpan built from its
                                ' value read as ticks.
                                If column.Name = "Time" Then
                                    strOut &= New TimeSpan(Set1.Time).ToString & ", "
                                Else
                                    ' For example, a Frequency of 440 gives "Frequency: 440Hz, "
                                    ' and a MeasureValuePercent of 50 gives "MV: 50%, "; every
                                    ' entry, including the last, ends with ", ".
                                    strOut &= column.Name.Replace("MeasureValuePercent", "MV") & ": " & oValue.ToString & strUnit & ", "
                                End If
                            End If


                        End If

                    Next

                    ' The line break is skipped if the set throws partway through, so that set's
                    ' partial text runs on into the next set's line.
                    strOut &= vbNewLine

                Catch ex As Exception

                End Try


            Next

        Catch ex As Exception

        End Try

        Return strOut

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
