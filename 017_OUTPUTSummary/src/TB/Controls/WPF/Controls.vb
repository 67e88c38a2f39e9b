' Helpers for WPF controls that hand logical focus up to a focusable ancestor and check designer
' mode.
Imports System.ComponentModel
Imports System.Windows

Namespace TB.Controls.WPF
Friend Module Controls

    Public Sub RemoveFocus(ByVal FrameworkElement As FrameworkElement)

        Dim e As FrameworkElement = DirectCast(FrameworkElement.Parent, FrameworkElement)

        ' Climbs past non-focusable parents, stopping at the first focusable ancestor or at
        ' Nothing once the tree runs out.
        Do While e IsNot Nothing AndAlso TypeOf e Is IInputElement AndAlso Not DirectCast(e, IInputElement).Focusable
            e = DirectCast(e.Parent, FrameworkElement)
        Loop

        Input.FocusManager.SetFocusedElement(Input.FocusManager.GetFocusScope(FrameworkElement), e)

    End Sub

    Public Function IsInDesignMode(ByVal Control As DependencyObject) As Boolean

        If Control IsNot Nothing Then
            Return DesignerProperties.GetIsInDesignMode(Control)
        End If

        ' Nothing becomes False for a Boolean, so a null control counts as not in design mode.
        Return Nothing

    End Function

End Module
End Namespace
