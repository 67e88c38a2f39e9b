' Moves logical focus off an element by giving it to the nearest focusable ancestor within the
' element's focus scope.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports System.Windows.Input
Imports System.Windows.Media.Effects

Namespace TB.Controls.WPF

    Partial Module Controls
        Public Sub RemoveFocus(FrameworkElement As FrameworkElement)
            Dim baseFE As FrameworkElement = CType(FrameworkElement.Parent, FrameworkElement)
            ' Starts from the parent, not the element itself, and climbs until an ancestor is
            ' focusable; if none is, baseFE ends as Nothing.
            While baseFE IsNot Nothing AndAlso
                  TypeOf baseFE Is IInputElement AndAlso
                  Not CType(baseFE, IInputElement).Focusable
                baseFE = CType(baseFE.Parent, FrameworkElement)
            End While

            Dim scope As DependencyObject = FocusManager.GetFocusScope(FrameworkElement)
            ' When baseFE is Nothing, the scope's focused element becomes Nothing.
            FocusManager.SetFocusedElement(scope, CType(baseFE, IInputElement))
        End Sub
    End Module
End Namespace
