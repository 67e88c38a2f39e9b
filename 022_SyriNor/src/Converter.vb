' Three stateless WPF binding converters: two turn a Boolean into a Visibility, one directly and
' one inverted, and one picks a device icon from a name. WPF calls Convert when the source value
' flows to the target and ConvertBack for the reverse direction; the icon converter works in one
' direction only. Icons load as bitmaps from paths resolved through GetNavigationUri.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports SyriNor.TB.Web.WPF

''' <summary>
''' Convert to Visibility
''' </summary>
Public Class BoolToVisConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The Object is converted to Boolean at run time, so Nothing counts as False and gives
        ' Collapsed, while a value that cannot become a Boolean throws.
        If value Then Return Visibility.Visible Else Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only Visible maps back to True; both Hidden and Collapsed give False.
        If CType(value, Visibility) = Visibility.Visible Then Return True Else Return False
    End Function
End Class
''' <summary>
''' Convert to not Visibility
''' </summary>
Public Class BoolNotVis
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Mirrors BoolToVisConverter: True collapses the element and False shows it.
        If Not value Then Return Visibility.Visible Else Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only Collapsed maps back to True, so Hidden reads as False here as well.
        If CType(value, Visibility) = Visibility.Collapsed Then Return True Else Return False
    End Function
End Class

''' <summary>
''' Maps a device name to a bundled icon image, with no reverse conversion.
''' </summary>
Public Class DeviceToImageConverter
    Implements IValueConverter
    ''' <summary>
    ''' Returns the correct icon
    ''' </summary>
    ''' <param name="value">The device name</param>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A missing name leaves the image empty instead of failing on ToString.
        If value Is Nothing Then Return Nothing
        ' Matching ignores case, and the first matching substring wins. A name containing both
        ' "lorsatro4" and "compact" gets the F-SCAN4 picture.
        If value.ToString().ToLower().Contains("obbetor") Then
            Return New BitmapImage(GetNavigationUri("Images/Device/F-SCAN3.png"))
        ElseIf value.ToString().ToLower().Contains("lorsatro4") Then
            Return New BitmapImage(GetNavigationUri("Images/Device/F-SCAN4.png"))
        ElseIf value.ToString().ToLower().Contains("lorsatro mobile") Then
            Return New BitmapImage(GetNavigationUri("Images/Device/F-SCAN Mobile.png"))
        ElseIf value.ToString().ToLower().Contains("compact") Then
            Return New BitmapImage(GetNavigationUri("Images/Device/Compact.png"))
        ElseIf value.ToString().ToLower().Contains("remote") Then
            Return New BitmapImage(GetNavigationUri("Images/Device/Remote.png"))
        End If
        ' A name matching none of the five substrings also gets no image.
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The mapping cannot be reversed, so a target-to-source update always receives Nothing.
        Return Nothing
    End Function
End Class
