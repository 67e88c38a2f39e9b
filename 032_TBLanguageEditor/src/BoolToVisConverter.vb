' Converter for bindings that turns bools, visibilities, enums, strings and numbers into a
' Boolean. It then maps that Boolean onto the requested target type. Convert and ConvertBack share
' BoolVisibilityConverter, and BoolNotVisConverter calls it directly with "1" to invert. The input
' is normalised step by step: Visibility, then enum, then nullable, then string, then number. Each
' step can hand its result to the next. Inversion and the target switch come last.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Value converter that translates true to <see cref="Visibility.Visible"/> and false to
''' <see cref="Visibility.Collapsed"/>.
''' </summary>
Public Class BoolToVisConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object,
        culture As System.Globalization.CultureInfo) As Object _
        Implements IValueConverter.Convert


        Return BoolVisibilityConverter(value, targetType, parameter, culture)

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
        culture As System.Globalization.CultureInfo) As Object _
        Implements IValueConverter.ConvertBack

        Return BoolVisibilityConverter(value, targetType, parameter, culture)

    End Function


    'Converts between boolean and Visibility or other types

    Public Shared Function BoolVisibilityConverter(ByVal value As Object, ByVal targetType As Type,
                                               ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object


        If value IsNot Nothing Then
            If TypeOf value Is Visibility Then
                ' WPF's Visibility.Visible is zero, so only Visible becomes True, and both Hidden
                ' and Collapsed become False.
                If CByte(value) = Visibility.Visible Then
                    value = True
                Else
                    value = False
                End If
            End If


            ' Only enums based on Byte, Short, Integer or Long are reduced to their underlying
            ' integer. The numeric step below then maps their zero member to False and every other
            ' member to True.
            If value.[GetType]().IsEnum Then
                Dim type As Type = value.[GetType]().GetEnumUnderlyingType()

                If type Is GetType(Byte) Then
                    value = CByte(value)
                End If
                If type Is GetType(Short) Then
                    value = CShort(value)
                End If
                If type Is GetType(Integer) Then
                    value = CInt(value)
                End If
                If type Is GetType(Long) Then
                    value = CLng(value)
                End If
            End If
        End If

        If TypeOf value Is Boolean? Then
            If value Is Nothing Then
                value = False
            Else
                value = CBool(value)
            End If
        End If

        ' The string check runs before the numeric one, so "0" and "false" both become True
        ' because they are non-empty, while "" becomes False.
        If TypeOf value Is String Then
            If CStr(value).Length > 0 Then
                value = True
            Else
                value = False
            End If
        End If

        ' Numbers become Booleans: 0 is False and any other number, such as 5 or 0.5, is True.
        If Not TypeOf value Is Boolean AndAlso IsNumeric(value) Then
            Dim stringValue As String = CStr(value)
            Dim numValue As Double
            ' The TryParse result is not checked. If parsing fails, numValue keeps its default of
            ' 0 and the value becomes False.
            Double.TryParse(stringValue, numValue)

            If numValue = 0 Then
                value = False
            Else
                value = True
            End If
        End If

        ' The parameter is compared as text, so only "1" inverts. By this point a Visibility input
        ' has already become a Boolean, so the Boolean branch does the flip.
        If parameter = "1" Then 'invert?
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

        ' The result shape comes from targetType. DataGridRowDetailsVisibilityMode and Visibility
        ' each get a two-way mapping, and Boolean is returned as-is.
        If targetType Is GetType(DataGridRowDetailsVisibilityMode) Then
            If CBool(value) = True Then
                Return DataGridRowDetailsVisibilityMode.VisibleWhenSelected
            Else
                Return DataGridRowDetailsVisibilityMode.Collapsed
            End If
        ElseIf targetType Is GetType([Visibility]) Then
            If CBool(value) = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        ElseIf targetType Is GetType(Boolean) Then
            If TypeOf value Is Boolean Then
                If CBool(value) = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' Any other value that is not a Boolean, such as an arbitrary object, counts as
                ' True whenever it is present.
                If value Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If

        ' Target types not listed above always receive Collapsed, whatever the input.
        Return Visibility.Collapsed


    End Function

End Class
