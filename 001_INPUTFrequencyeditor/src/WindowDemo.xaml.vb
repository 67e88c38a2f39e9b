' Supplies WPF binding converters and a demo window that hosts a frequency editor's panel. The two
' visibility converters share one static routine that reduces any input to a Boolean and then
' shapes it to the binding's target type. The time converter turns tick counts into
' "minutes:seconds" text and back. The notes converter reads or creates entries in a
' FrequencySet's Notes dictionary, keyed by the converter parameter. On load, the window builds
' the editor and moves its content grid into the window's own layout.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports FrequencyInterfaceLibrary

Public Class BoolToVisConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    ''' <summary>
    ''' Works in stages. Visibility and enum inputs become numbers or Booleans, strings become True
    ''' when non-empty, and numbers become True when non-zero. A parameter of "1" then inverts the
    ''' result, and the final stage picks the output form from targetType.
    ''' </summary>
    Public Shared Function BoolVisibilityConverter(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
        Dim i As Long = 0
        ' Handle enumerated visibility values
        If value IsNot Nothing Then
            If TypeOf value Is Visibility Then
                ' Visibility's underlying type is Byte, so the value is compared as a number; only
                ' Visible maps to True.
                If CType(value, Byte) = Visibility.Visible Then
                    value = True
                Else
                    value = False
                End If
            End If

            ' An enum is reduced to its underlying integral value so the numeric stage below can
            ' test it against zero.
            If value.GetType().IsEnum Then
                Dim enumUnderlyingType As Type = value.GetType().GetEnumUnderlyingType()

                If enumUnderlyingType Is GetType(Byte) Then
                    value = CByte(value)
                End If
                If enumUnderlyingType Is GetType(Short) Then
                    value = CShort(value)
                End If
                If enumUnderlyingType Is GetType(Integer) Then
                    value = CInt(value)
                End If
                If enumUnderlyingType Is GetType(Long) Then
                    value = CLng(value)
                End If
            End If
        End If

        ' Handle nullable bools (bool?).  Generate false on null
        If TypeOf value Is Boolean? Then
            If value Is Nothing Then
                value = False
            Else
                value = CType(value, Boolean)
            End If
        End If

        ' Handle strings.  Generate true for non-empty strings
        If TypeOf value Is String Then
            ' The string "0" is non-empty, so it becomes True, and the numeric stage skips it
            ' because it is now a Boolean.
            If CStr(value).Length > 0 Then
                value = True
            Else
                value = False
            End If
        End If

        ' Convert integers.  Generate true for non-zero int values (including negatives).
        If Not (TypeOf value Is Boolean) AndAlso IsNumeric(value) Then
            ' The value is parsed as an integer through its text, so a fractional value such as
            ' 0.5 fails the parse, leaves i at 0 and maps to False.
            Integer.TryParse(CStr(value), i)

            If i = 0 Then
                value = False
            Else
                value = True
            End If
        End If

        If parameter = "1" Then
            If TypeOf value Is Boolean Then
                value = CType(value, Boolean) = False
            End If

            If TypeOf value Is Visibility Then
                If CType(value, Visibility) = Visibility.Visible Then
                    value = Visibility.Collapsed
                Else
                    value = Visibility.Visible
                End If
            End If
        End If

        ' Handle different target types.  VBs implementation overrides certain properties.
        If targetType Is GetType(Nullable(Of Boolean)) Then
            targetType = GetType(Boolean)
        End If

        ' Certain WPF properties require enumerated visibility values.
        If targetType Is GetType(DataGridRowDetailsVisibilityMode) Then
            ' A True value shows row details only for the selected row.
            If CBool(value) Then
                Return DataGridRowDetailsVisibilityMode.VisibleWhenSelected
            Else
                Return DataGridRowDetailsVisibilityMode.Collapsed
            End If
        ElseIf targetType Is GetType(Visibility) Then
            If CBool(value) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        ElseIf targetType Is GetType(Boolean) Then
            ' Non-Boolean values reaching here count as True whenever they are not Nothing.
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

        ' Target types not handled above fall through to Collapsed.
        Return Visibility.Collapsed
    End Function
End Class

Public Class BoolNotVisConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The caller's parameter is ignored and "1" is always passed, so both directions return
        ' the inverse of BoolToVisConverter.
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function
End Class

Public Class DoubleTimeConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The bound value is a tick count held as a Double. For example, 1,500,000,000 ticks is
        ' 150 seconds and formats as "02:30". Minutes are total minutes, so 3,700 seconds gives
        ' "61:40".
        Dim dateTime1 = New TimeSpan(CLng(CDbl(value)))
        Return String.Format("{0:00}:{1:00}", Math.Floor(dateTime1.TotalMinutes), Math.Floor(CDec(dateTime1.Seconds)))
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim output As Double = 0
        Try
            ' The "mm:ss" text is split on the colon, so "02:30" becomes 150 seconds, or
            ' 1,500,000,000 ticks. Text without a colon or with non-numeric parts throws, the
            ' exception is swallowed, and 0 is returned.
            Dim m As String = value.ToString.Split(":")(0)
            Dim s As String = value.ToString.Split(":")(1)
            output = (New TimeSpan(0, m, s)).Ticks
        Catch ex As Exception
        End Try

        Return output
    End Function
End Class

Public Class NotesConverter
    Implements IValueConverter

    Function Convert(value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A missing parameter, or one that is a FrequencySet, defaults the lookup key to "Title".
        If TypeOf parameter Is FrequencySet Or parameter Is Nothing Then
            parameter = "Title"
        End If
        If String.IsNullOrEmpty(CStr(parameter)) = False Then
            If TypeOf value Is FrequencySet Then
                Dim cF As FrequencySet = CType(value, FrequencySet)
                If cF.Notes.ContainsKey(parameter.ToString) Then
                    Return cF.Notes(CStr(parameter))
                End If
            End If
        End If

        'Status is not in Notes so we send back an empty string.
        Return ""
    End Function

    ''' <summary>
    ''' Works on the FrequencySet passed as value, adding the parameter's key to Notes when it is
    ''' absent. The binding always receives an empty string back.
    ''' </summary>
    Function ConvertBack(value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If String.IsNullOrEmpty(CStr(parameter)) = False Then
            If TypeOf value Is FrequencySet Then
                Dim cF As FrequencySet = CType(value, FrequencySet)
                If cF.Notes.ContainsKey(parameter.ToString) = False Then
                    cF.Notes.Add(parameter.ToString, "")
                End If
                cF.Notes(CStr(parameter)) = parameter.ToString
            End If
        End If

        Return ""
    End Function
End Class

''' <summary>
''' Interaction logic for WindowDemo.xaml
''' </summary>
Partial Public Class WindowDemo
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private WithEvents cFrequencyEditor As clsFrequencyEditor

    ''' <summary>
    ''' The editor is connected and started before its GuiInfoPanel is assigned. Its content grid is
    ''' then reparented into LayoutRoot. Both casts throw if the panel source or its parent is not a
    ''' Grid.
    ''' </summary>
    Private Sub WindowDemo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        cFrequencyEditor = New clsFrequencyEditor
        cFrequencyEditor.Connect = True
        cFrequencyEditor.Run = True
        cFrequencyEditor.GuiInfoPanel = New MAINInterface.TB.Projects.PluginManager.clsGuiInfo

        Dim ContentPanel = CType(cFrequencyEditor.GuiInfoPanel.FrameWorkElementSource, Grid)
        Dim CurrentParent = CType(ContentPanel.Parent, Grid)
        ' The original parent is stored on the panel before the grid is detached, so the editor
        ' keeps a reference to where the grid came from.
        cFrequencyEditor.GuiInfoPanel.Parent = CurrentParent
        ' A WPF element can have only one parent, so it must be removed from the old Grid before
        ' LayoutRoot can add it.
        CurrentParent.Children.Remove(ContentPanel)
        LayoutRoot.Children.Add(ContentPanel)
    End Sub
End Class
