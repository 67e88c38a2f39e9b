' Helpers for WPF elements: one hands focus within an element's focus scope to an ancestor, the
' other reports designer mode.
Imports System.ComponentModel
Imports System.Windows

Namespace TB.Controls.WPF
Friend Module Controls
    Sub RemoveFocus(ByVal FrameworkElement As FrameworkElement)
        Dim Parent As FrameworkElement = FrameworkElement.Parent
        ' Climbs logical parents past input elements that cannot take focus, stopping at a
        ' focusable one, a non-input parent, or Nothing.
        While Parent IsNot Nothing AndAlso TypeOf Parent Is IInputElement AndAlso Not DirectCast(Parent, IInputElement).Focusable
            Parent = Parent.Parent
        End While
        Dim DependencyObject As DependencyObject = Input.FocusManager.GetFocusScope(FrameworkElement)
        ' If the climb ended at Nothing, the scope's focused element is set to Nothing.
        Input.FocusManager.SetFocusedElement(DependencyObject, Parent)
    End Sub

    Function IsInDesignMode(ByVal Control As DependencyObject) As Boolean
        ' A Nothing control yields False.
        Return If(Control IsNot Nothing, DesignerProperties.GetIsInDesignMode(Control), False)
    End Function
End Module
End Namespace
