' Shared WPF helpers: one moves logical focus off an element onto a focusable ancestor, and one
' reports designer mode, treating Nothing as not in design mode.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace TB.Controls.WPF
Module Controls
    Public Sub RemoveFocus(FrameworkElement As FrameworkElement)
        Dim Item As FrameworkElement = FrameworkElement.Parent

        ' Climbs logical parents to the first one that can take focus; if none can, Item ends as
        ' Nothing and the scope's focused element is cleared.
        While Not Item Is Nothing AndAlso TypeOf (Item) Is IInputElement AndAlso Not DirectCast(Item, IInputElement).Focusable
            Item = Item.Parent
        End While

        Dim ContainerFocusScope = FocusManager.GetFocusScope(FrameworkElement)
        FocusManager.SetFocusedElement(ContainerFocusScope, TryCast(Item, IInputElement))
    End Sub

    Public Function IsInDesignMode(Control As DependencyObject) As Boolean
        If Not Control Is Nothing Then
            Dim Result = DesignerProperties.GetIsInDesignMode(Control)

            Return Result
        Else
            Return False
        End If
    End Function
End Module
End Namespace
