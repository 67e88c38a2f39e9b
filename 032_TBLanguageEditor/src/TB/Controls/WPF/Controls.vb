' WPF focus and designer helpers. RemoveFocus climbs the logical Parent chain to the nearest
' focusable ancestor and makes that ancestor the focused element of the element's focus scope.
' IsInDesignMode reads the designer flag and returns False for Nothing.
Imports System.Windows

Namespace TB.Controls.WPF
Public Module Controls

    Public Sub RemoveFocus(ByVal FrameworkElement As FrameworkElement)

        'Command.Parent.Focus keeps the focus visuals; the following removes focus from this object altogether.

        Dim ParentControl As FrameworkElement = FrameworkElement.Parent

        While ParentControl IsNot Nothing AndAlso TypeOf ParentControl Is IInputElement AndAlso Not DirectCast(ParentControl, IInputElement).Focusable
            ParentControl = ParentControl.Parent
        End While

        Dim scope As DependencyObject = Input.FocusManager.GetFocusScope(FrameworkElement)
        ' If no focusable ancestor exists, ParentControl is Nothing, which clears the scope's
        ' logical focus.
        Input.FocusManager.SetFocusedElement(scope, ParentControl)

    End Sub

    Public Function IsInDesignMode(ByVal Control As DependencyObject) As Boolean
        If Control IsNot Nothing Then
            Return System.ComponentModel.DesignerProperties.GetIsInDesignMode(Control)
        End If
        Return False
    End Function

End Module
End Namespace
