' Stand-in for WPFSpark's ToggleSwitch (an on/off switch); written from its uses in
' 030_OUTPUTMainGUI (Controls/CheckBoxButton.xaml, DynamicButtonHelper.vb), which place it, set
' Background/FontSize/IsChecked, handle Checked/Unchecked and set CheckedText/UncheckedText.
' It is a toggle button that shows CheckedText or UncheckedText for its state.

Imports System.Windows.Controls.Primitives

''' <summary>An on/off switch: a toggle button showing CheckedText or UncheckedText.</summary>
Public Class ToggleSwitch
    Inherits ToggleButton

    Public Shared ReadOnly CheckedTextProperty As DependencyProperty =
        DependencyProperty.Register("CheckedText", GetType(String), GetType(ToggleSwitch),
                                    New PropertyMetadata("ON", AddressOf OnTextChanged))
    Public Shared ReadOnly UncheckedTextProperty As DependencyProperty =
        DependencyProperty.Register("UncheckedText", GetType(String), GetType(ToggleSwitch),
                                    New PropertyMetadata("OFF", AddressOf OnTextChanged))

    Public Property CheckedText As String
        Get
            Return CStr(GetValue(CheckedTextProperty))
        End Get
        Set(value As String)
            SetValue(CheckedTextProperty, value)
        End Set
    End Property

    Public Property UncheckedText As String
        Get
            Return CStr(GetValue(UncheckedTextProperty))
        End Get
        Set(value As String)
            SetValue(UncheckedTextProperty, value)
        End Set
    End Property

    Public Sub New()
        IsChecked = False
        ShowText()
    End Sub

    Private Shared Sub OnTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ToggleSwitch).ShowText()
    End Sub

    Protected Overrides Sub OnChecked(e As RoutedEventArgs)
        MyBase.OnChecked(e)
        ShowText()
    End Sub

    Protected Overrides Sub OnUnchecked(e As RoutedEventArgs)
        MyBase.OnUnchecked(e)
        ShowText()
    End Sub

    Private Sub ShowText()
        Content = If(IsChecked.GetValueOrDefault(), CheckedText, UncheckedText)
    End Sub

End Class
