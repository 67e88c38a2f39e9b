' Converts values for WPF bindings between Boolean-like inputs and Visibility, Boolean or
' DataGridRowDetailsVisibilityMode. Both converter classes and both directions go through one
' shared routine. It reduces the incoming value to a Boolean where it can, optionally inverts it,
' and then shapes the result to the requested target type.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class BoolToVisConverter
  Implements IValueConverter
  ''' <summary>
  ''' Convert and ConvertBack share one routine because it detects the source kind from the runtime
  ''' type, so a returning Visibility becomes a Boolean just as an outgoing Boolean becomes a
  ''' Visibility.
  ''' </summary>
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
    Return BoolVisibilityConverter(value, targetType, parameter, culture)
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return BoolVisibilityConverter(value, targetType, parameter, culture)
  End Function

  Public Shared Function BoolVisibilityConverter(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
    If value IsNot Nothing Then
      ' Visible becomes True; Hidden and Collapsed both become False.
      If TypeOf (value) Is Visibility Then
        If CByte(value) = Visibility.Visible Then
          value = True
        Else
          value = False
        End If
      End If
      ' Enums are reduced to their underlying integer so the numeric rule below can test them
      ' against zero.
      If value.GetType.IsEnum = True Then
        Select Case value.GetType.GetEnumUnderlyingType
          Case GetType(Byte)
            value = CByte(value)
          Case GetType(Short)
            value = CShort(value)
          Case GetType(Integer)
            value = CInt(value)
          Case GetType(Long)
            value = CLng(value)
        End Select
      End If
    End If

    If TypeOf (value) Is Nullable(Of Boolean) Then
      If value Is Nothing Then
        value = False
      Else
        value = CBool(value)
      End If
    End If
    ' Any non-empty string counts as True, even "0".
    If TypeOf (value) Is String Then
      If CStr(value).Length > 0 Then
        value = True
      Else
        value = False
      End If
    End If
    If Not TypeOf (value) Is Boolean Then
      ' Numbers go through their string form parsed as Double: 3 gives 3.0 and so True, while 0,
      ' or an enum member whose value is 0, gives False.
      If IsNumeric(value) = True Then
        Dim z As String = CStr(value)
        Dim x As Double
        Double.TryParse(z, x)
        If x = 0 Then
          value = False
        Else
          value = True
        End If
      End If
    End If
    ' Parameter "1" inverts the normalised Boolean.
    If parameter = "1" Then
      If TypeOf (value) Is Boolean Then
        value = Not CBool(value)
      End If
      If TypeOf (value) Is Visibility Then
        If CByte(value) = Visibility.Visible Then
          value = Visibility.Collapsed
        Else
          value = Visibility.Visible
        End If
      End If
    End If

    If targetType Is GetType(Nullable(Of Boolean)) Then
      targetType = GetType(Boolean)
    End If
    ' For row details, True maps to VisibleWhenSelected rather than Visible.
    If targetType Is GetType(DataGridRowDetailsVisibilityMode) Then
      If CBool(value) = True Then
        Return DataGridRowDetailsVisibilityMode.VisibleWhenSelected
      Else
        Return DataGridRowDetailsVisibilityMode.Collapsed
      End If
    End If
    If targetType Is GetType(Visibility) Then
      ' Nothing gives Collapsed, any other non-Boolean object gives Visible, and a Boolean gives
      ' Visible only when True.
      If value IsNot Nothing AndAlso (Not TypeOf (value) Is Boolean OrElse CBool(value) = True) Then
        Return Visibility.Visible
      Else
        Return Visibility.Collapsed
      End If
    End If
    If targetType Is GetType(Boolean) Then
      If TypeOf (value) Is Boolean Then
        If CBool(value) = True Then
          Return True
        Else
          Return False
        End If
      Else
        ' A non-Boolean value becomes True just for being non-null.
        If value Is Nothing Then Return False
        Return True
      End If
    End If
    Return Visibility.Collapsed
  End Function

End Class

Public Class BoolNotVisConverter
  Implements IValueConverter
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
    ' The binding's own parameter is ignored and "1" is always passed, so the result is inverted
    ' in both directions; for example, True becomes Collapsed.
    Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
  End Function
End Class
