' WPF helpers that move logical focus off an element and detect when code runs in a designer.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace TB.Controls.WPF
Module Controls

    Public Sub RemoveFocus(FrameworkElement As FrameworkElement)
        Dim TempObject = DirectCast(FrameworkElement.Parent, FrameworkElement)

        ' Climb logical parents until one can take focus or none remain.
        While TempObject IsNot Nothing AndAlso
                    TypeOf TempObject Is IInputElement AndAlso
                    Not DirectCast(TempObject, IInputElement).Focusable
            TempObject = DirectCast(TempObject.Parent, FrameworkElement)
        End While

        Dim ParentFocusScope As DependencyObject = FocusManager.GetFocusScope(FrameworkElement)

        ' The element's focus scope gets that ancestor as its focused element, or Nothing, which
        ' clears it.
        FocusManager.SetFocusedElement(ParentFocusScope, DirectCast(TempObject, IInputElement))
    End Sub

    Public Function IsInDesignMode(Control As DependencyObject) As Boolean
        ' A null control counts as not in design mode.
        If Control IsNot Nothing Then Return DesignerProperties.GetIsInDesignMode(Control)

        Return False
    End Function

End Module
End Namespace
