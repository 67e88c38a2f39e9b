Imports System.Windows

Namespace TB.Controls.WPF

    Friend Module Controls

        ''' <summary>
        ''' Clears the focus to allow WPF to recalc and set the value from binding if focus is set.
        ''' </summary>
        ''' <param name="FrameworkElement">The WPF framework element.</param>
        Public Sub RemoveFocus(FrameworkElement As FrameworkElement)
            Dim parent As FrameworkElement = FrameworkElement.Parent
            ' Skips ancestors that cannot take focus, stopping at the first focusable one or past
            ' the root.
            While parent IsNot Nothing AndAlso TypeOf (parent) Is IInputElement AndAlso Not DirectCast(parent, IInputElement).Focusable
                parent = parent.Parent
            End While

            Dim current As DependencyObject = System.Windows.Input.FocusManager.GetFocusScope(FrameworkElement)
            ' A Nothing parent clears the scope's focused element instead.
            System.Windows.Input.FocusManager.SetFocusedElement(current, parent)
        End Sub

    End Module

End Namespace
