' Helpers for WPF elements: one moves logical focus off an element onto its nearest focusable
' ancestor, and one reports whether an element is being shown in a designer.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace TB.Controls.WPF
    Friend Module Controls
        Public Sub RemoveFocus(FrameworkElement As FrameworkElement)
            ' Step 1: Move the focus to the parent of the control.
            Dim Focusable = CType(FrameworkElement.Parent, FrameworkElement)
            ' Walks up the logical parents until it finds a focusable one; if none is found,
            ' Focusable ends as Nothing.
            While Not Focusable Is Nothing AndAlso TypeOf Focusable Is IInputElement AndAlso Not DirectCast(Focusable, IInputElement).Focusable
                Focusable = CType(Focusable.Parent, FrameworkElement)
            End While

            ' Step 2: Remove the Win32 Focus
            Dim Scope = FocusManager.GetFocusScope(FrameworkElement)
            ' When Focusable is Nothing, the focus scope's focused element is cleared.
            FocusManager.SetFocusedElement(Scope, Focusable)
        End Sub

        Public Function IsInDesignMode(Control As DependencyObject) As Boolean
            ' AndAlso short-circuits, so Nothing returns False without calling GetIsInDesignMode.
            Return Not Control Is Nothing AndAlso DesignerProperties.GetIsInDesignMode(Control)
        End Function
    End Module
End Namespace
