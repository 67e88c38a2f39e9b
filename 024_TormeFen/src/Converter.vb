' Provides WPF binding converters that turn view-model values into display values: a visibility,
' an icon image, a size of 22 or 48, a brush, or a plain integer. All except NullableConverter
' throw NotImplementedException from ConvertBack, so they only suit one-way bindings.
' IsSolratixConverter shapes its result by the binding's target type. Of the rest, only
' NullableConverter reads targetType, and only to turn a null into 0.
Option Explicit On

Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Imports TormeFen.TB.Web.WPF
Imports System.Windows.Media

''' <summary>
''' Yields "SOLRATIX" for a SimpleDataViewModel tagged "SOLRATIX" and an empty string for anything else,
''' then maps that to the requested target type.
''' </summary>
Public Class IsSolratixConverter
    Implements IValueConverter


    ''' <summary>
    ''' Works out a category string first, then shapes it for the target: a Visibility, an
    ''' ImageSource, or the raw string for any other target type. A null value, a value without the
    ''' tag, or a value of another type leaves cat empty. That gives Collapsed (Visible with
    ''' parameter "1") and the frequency icon.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim cat As String = ""

        If value IsNot Nothing Then
            Try
                ' Values of any other type fail the cast and are treated as non-SOLRATIX.
                Dim dataModel As SimpleDataViewModel = DirectCast(value, SimpleDataViewModel)

                If dataModel.ContainsTag("SOLRATIX") Then
                    cat = "SOLRATIX"
                Else

                End If
            Catch ex As Exception
            End Try

        End If


        ' Example: a tagged model with parameter "1" first yields Visible, and the inversion below
        ' turns it into Collapsed.
        If targetType Is GetType(Visibility) Then
            Dim vis As Visibility = Visibility.Collapsed

            If cat.Contains("SOLRATIX") Then
                vis = Visibility.Visible
            End If


            ' Parameter "1" inverts the result, so one binding can show SOLRATIX-only content and
            ' another non-SOLRATIX content.
            If parameter = "1" Then
                If vis = Visibility.Collapsed Then

                    vis = Visibility.Visible
                Else

                    vis = Visibility.Collapsed
                End If

            End If

            Return vis
        End If


        If targetType Is GetType(ImageSource) Then
            ' Default icon; GetNavigationUri resolves the relative image path, and every call
            ' builds a new BitmapImage.
            Dim myUri As Uri = GetNavigationUri("/Images/Recover frequency.png")

            If cat.Contains("SOLRATIX") Then
                myUri = GetNavigationUri("/Images/Recover SOLRATIX.png")
            End If

            Return New BitmapImage(myUri)
        End If


        If targetType Is GetType(String) Then

        End If

        ' Reached for String and for every other target type, returning either "SOLRATIX" or an
        ' empty string.
        Return cat
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class LargeViewConverter
    Implements IValueConverter


    ''' <summary>
    ''' Returns 48 for a Boolean True and 22 for False, null or any non-Boolean value; the result is
    ''' always a Double, whatever targetType asks for.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim result As Double = 22

        If TypeOf value Is Boolean Then
            Dim tmp As Boolean = CType(value, Boolean)

            If tmp = True Then
                result = 48
            End If
        End If

        Return result
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class NullableConverter
    Implements IValueConverter


    ''' <summary>
    ''' A null value bound to an Int32 target becomes 0, so the target never receives Nothing; a
    ''' value typed as a nullable integer is unwrapped, and anything else passes through unchanged.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType Is GetType(Int32) And value Is Nothing Then
            Return 0
        End If


        If TypeOf value Is Nullable(Of Int32) Then
            If value Is Nothing Then
                Return 0
            Else
                Return CType(value, Nullable(Of Int32)).Value
            End If


        Else

            Return value
        End If

    End Function

    ''' <summary>
    ''' Mirrors Convert without the target-type check, so a null coming back from the control is
    ''' returned as Nothing rather than turned into 0.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is Nullable(Of Int32) Then
            If value Is Nothing Then
                Return 0
            Else
                Return CType(value, Nullable(Of Int32)).Value
            End If

        Else
            Return value
        End If

    End Function
End Class

Public Class ObjectToVisibilityConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Null, or any value whose text contains "placeholder" in any letter case, collapses:
        ' "PlaceHolder_Item" gives Collapsed and "Item" gives Visible.
        If value Is Nothing Then Return Visibility.Collapsed

        If value IsNot Nothing Then
            If value.ToString.ToLower.Contains("placeholder") Then Return Visibility.Collapsed
        End If


        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class PercentBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CDbl throws for text that is not numeric; a null value converts to 0 and so yields Lime.
        Dim vvalue As Double = CDbl(value)

        ' Lime marks the two ends of the range and Orange anything from 1 to 99 inclusive: 0.5 and
        ' 100 give Lime, while 1, 50 and 99 give Orange.
        If vvalue < 1 Or vvalue > 99 Then Return Brushes.Lime


        Return Brushes.Orange
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
