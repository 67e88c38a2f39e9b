' Binding converter that shows a byte array as hex text through modMath's ByteToHex and parses
' edited text back with HexToByte.
Imports System
Imports System.Globalization
Imports System.Windows.Data
Imports AlteTro.TB.Math.modMath

Public Class ByteToHexConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Both directions pass the same "-" argument, so the text produced here is in the form
        ' ConvertBack hands to HexToByte.
        Return ByteToHex(CType(value, Byte()), "-")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return HexToByte(CStr(value), "-")
    End Function
End Class
