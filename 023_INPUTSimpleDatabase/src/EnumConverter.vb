' WPF value converter that maps WaveFormEnum to and from integers and strings for data binding.
' Convert and ConvertBack both call DoConvert, so only the requested target type decides the
' direction.
Imports FrequencyInterfaceLibrary
Imports System.Windows.Data

Public Class EnumConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return DoConvert(value, targetType)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return DoConvert(value, targetType)
    End Function

    Private Function DoConvert(value As Object, targetType As Type) As Object
        Dim Ausgabe As Object = value
        ' Integer target: the value's text is parsed as an enum name or number. If TryParse fails,
        ' enumvalue keeps its default 0, so unknown text is saved as 0.
        If targetType Is GetType(Integer) Then
            'Konverting enum to int      (Saving to database)
            Dim enumvalue As WaveFormEnum
            System.Enum.TryParse(CStr(value), enumvalue)
            Ausgabe = CInt(enumvalue)

            'Konverting int to enum      Laden aus Base
        ElseIf targetType Is GetType(WaveFormEnum) AndAlso TypeOf value Is String Then
            'string  in enum  konvertierung
            Dim enumvalue As WaveFormEnum
            System.Enum.TryParse(CStr(value), enumvalue)
            Ausgabe = enumvalue
        ElseIf targetType Is GetType(WaveFormEnum) Then

            ' A non-string value is treated as a position in GetValues, which is ordered by
            ' underlying value rather than by name. An index outside the member count throws.
            Dim Index = CInt(value)
            Ausgabe = [Enum].GetValues(GetType(WaveFormEnum))(Index)
        ElseIf TypeOf targetType Is Object AndAlso TypeOf value Is WaveFormEnum Then
            Dim enumvalue As WaveFormEnum
            System.Enum.TryParse(CStr(value), enumvalue)
            ' An enum value comes back as its member name.
            Ausgabe = enumvalue.ToString
        Else
            ' Any other value is read as an underlying number. GetName returns Nothing when no
            ' member has that number.
            Ausgabe = [Enum].GetName(GetType(WaveFormEnum), CInt(value))
        End If
        Return Ausgabe
    End Function
End Class
