' Converts loosely typed values (booleans, Visibility, enums, strings, numbers) into a boolean and
' then into the type a WPF binding asks for: Visibility, DataGridRowDetailsVisibilityMode or
' Boolean. Both converter classes send Convert and ConvertBack through the one shared function, so
' the same rules apply in both directions, and the second class always inverts.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Globalization

Public Class BoolToVisConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    ''' <summary>
    ''' Normalizes value to a Boolean in stages, optionally inverts it, then maps it to targetType.
    ''' Example: value Visibility.Hidden, parameter "1", target Boolean: Hidden is not 0 so it
    ''' becomes False, the inversion makes it True, and True is returned.
    ''' </summary>
    Public Shared Function BoolVisibilityConverter(ByVal value As Object, targetType As Type, parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object

        If value IsNot Nothing Then
            ' Visibility.Visible is 0 in WPF, so only Visible becomes True; Hidden and Collapsed
            ' become False.
            If TypeOf value Is Visibility Then         ' also coerces visibility values to boolean
                If CByte(value) = 0 Then
                    value = True
                Else
                    value = False
                End If
            End If
            ' Enums other than Visibility are reduced to their underlying number so the numeric
            ' step below can treat zero as False and any other value as True.
            If value.GetType().IsEnum Then       ' handles enums
                Dim j As Type = value.GetType().GetEnumUnderlyingType()
                If j Is GetType(Byte) Then
                    value = CByte(value)
                End If
                If j Is GetType(Short) Then
                    value = CShort(value)
                End If
                If j Is GetType(Integer) Then
                    value = CInt(value)
                End If
                If j Is GetType(Long) Then
                    value = CLng(value)
                End If
            End If
        End If
        If TypeOf value Is Nullable(Of Boolean) Then   ' handles nullable
            If value Is Nothing Then
                value = False
            Else
                value = CBool(value)
            End If
        End If
        ' This runs before the numeric test, so a string such as "0" already becomes True here and
        ' is never parsed as a number.
        If TypeOf value Is String Then
            If CStr(value).Length > 0 Then
                value = True
            Else
                value = False            ' for string, not empty is true
            End If
        End If

        ' Covers the numbers left by the enum step and other numeric types; CStr followed by
        ' Double.TryParse yields 0 for zero, giving False.
        If Not TypeOf value Is Boolean AndAlso IsNumeric(value) Then  ' if not boolean, tries numeric
            Dim i As Double
            Double.TryParse(CStr(value), i)
            If i = 0 Then
                value = False
            Else
                value = True
            End If
        End If
        ' Only the exact text "1" inverts; Nothing or any other parameter leaves the value
        ' unchanged.
        If parameter = "1" Then           ' invert always checks for string exactly "1" to invert
            If TypeOf value Is Boolean Then
                value = Not CBool(value)
            End If
            If TypeOf value Is Visibility Then
                If CByte(value) = 0 Then
                    value = Visibility.Collapsed
                Else
                    value = Visibility.Visible
                End If
            End If
        End If
        If targetType Is GetType(Nullable(Of Boolean)) Then
            targetType = GetType(Boolean)        ' handles nullable boolean
        End If
        ' True maps to VisibleWhenSelected rather than Visible, so details show only for the
        ' selected row.
        If targetType Is GetType(DataGridRowDetailsVisibilityMode) Then
            If CBool(value) Then
                Return DataGridRowDetailsVisibilityMode.VisibleWhenSelected
            Else
                Return DataGridRowDetailsVisibilityMode.Collapsed
            End If
        End If
        If targetType Is GetType(Visibility) Then            ' to visibility
            If CBool(value) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End If
        ' A value that never became Boolean still counts as True when it is not Nothing.
        If targetType Is GetType(Boolean) Then              ' to boolean
            If TypeOf value Is Boolean Then
                If CBool(value) Then
                    Return True
                Else
                    Return False
                End If
            Else
                If value Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        ' Reached for any other target type.
        Return Visibility.Collapsed                  ' if all else fails, collapse the element

    End Function
End Class

Public Class BoolNotVisConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Ignores the caller's parameter and always passes "1", so the result is the inverse of
        ' BoolToVisConverter.
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function
End Class
