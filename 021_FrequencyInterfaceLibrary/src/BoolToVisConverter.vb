' Converts between truth-like values and WPF visibility or Boolean for data bindings. Both Convert
' and ConvertBack delegate to the shared BoolVisibilityConverter, which the inverting
' BoolNotVisConverter also calls. The shared method first reduces the input to a Boolean, drawing
' on Visibility, enums, Nothing, strings and numbers. It then inverts that Boolean when the
' parameter is "1" and builds a result of the requested target type.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class BoolToVisConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    ''' <summary>
    ''' The same steps serve Convert and ConvertBack, and only targetType decides the output type.
    ''' Example with parameter "1" and target Visibility: Visibility.Hidden becomes False, is
    ''' inverted to True, and returns Visibility.Visible.
    ''' </summary>
    Public Shared Function BoolVisibilityConverter(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
        Dim result As Object
        ' ManageValue : Visibility >> bool
        If value IsNot Nothing Then
            If TypeOf value Is Visibility Then
                If CByte(value) = Visibility.Visible Then
                    value = True
                Else
                    ' Collapsed, Hidden
                    value = False
                End If
            End If

            ' Other enums are replaced by their underlying integer, so the numeric test below
            ' treats a member with value zero as False and any other member as True.
            If value.[GetType]().IsEnum Then
                Dim underlying = value.[GetType]().GetEnumUnderlyingType()
                If underlying Is GetType(Byte) Then
                    value = CByte(value)
                End If
                If underlying Is GetType(Short) Then
                    value = CShort(value)
                End If
                If underlying Is GetType(Integer) Then
                    value = CInt(value)
                End If
                If underlying Is GetType(Long) Then
                    value = CLng(value)
                End If
            End If
        End If
        If value Is Nothing OrElse TypeOf value Is Boolean? Then
            If value Is Nothing Then
                value = False
            Else
                value = CBool(value)
            End If
        End If
        ' Any non-empty string becomes True without parsing, so "0" and "False" both give True;
        ' only an empty string is False.
        If TypeOf value Is String Then
            If CStr(value).Length > 0 Then
                value = True
            Else
                ' zero length string
                value = False
            End If
        End If
        Dim numericValue As Double
        ' A numeric value is True when it is nonzero, so 0.5 is True as well.
        If Not TypeOf value Is Boolean AndAlso IsNumeric(value) Then
            Dim stringValue = CStr(value)
            Double.TryParse(stringValue, numericValue)
            If numericValue = 0 Then
                value = False
            Else
                value = True
            End If
        End If
        ' A Nothing parameter does not equal "1", so no inversion happens unless the caller passes
        ' exactly that string.
        If parameter = "1" Then
            If TypeOf value Is Boolean Then
                value = Not CBool(value)
            End If
            If TypeOf value Is Visibility Then
                If CByte(value) = Visibility.Visible Then
                    value = Visibility.Collapsed
                Else
                    value = Visibility.Visible
                End If
            End If
        End If

        ' ManageTargetType : Visibility >> bool
        If targetType Is GetType(Boolean?) Then
            targetType = GetType(Boolean)
        End If
        ' DataGrid row details map True to VisibleWhenSelected, not Visible; any target type not
        ' listed here falls through to Visibility.Collapsed.
        If targetType Is GetType(DataGridRowDetailsVisibilityMode) Then
            result = If(CBool(value), DataGridRowDetailsVisibilityMode.VisibleWhenSelected, DataGridRowDetailsVisibilityMode.Collapsed)
        ElseIf targetType Is GetType(Visibility) Then
            result = If(CBool(value), Visibility.Visible, Visibility.Collapsed)
        ElseIf targetType Is GetType(Boolean) Then
            If TypeOf value Is Boolean Then
                result = If(CBool(value), True, False)
            Else
                ' Reached only for values the steps above left non-Boolean, such as an arbitrary
                ' object, and these give True because they are not Nothing.
                result = If(value Is Nothing, False, True)
            End If
        Else
            result = Visibility.Collapsed
        End If
        Return result
    End Function

End Class
