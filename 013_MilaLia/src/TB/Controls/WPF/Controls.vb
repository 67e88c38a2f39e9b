' Helpers for WPF elements: one moves logical focus from an element to its nearest focusable
' ancestor, and the other reports designer mode with a null guard.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace TB.Controls.WPF

Module Controls

    Public Sub RemoveFocus(
      ByVal FrameworkElement As FrameworkElement)
        Dim parent As FrameworkElement =
            CType(FrameworkElement.Parent,
                  FrameworkElement)

        ' Climbs the logical tree past non-focusable ancestors, so parent ends as Nothing when no
        ' ancestor can take focus.
        While parent IsNot Nothing AndAlso
              TypeOf parent Is IInputElement AndAlso
              Not CType(parent, IInputElement).Focusable
            parent = CType(parent.Parent,
                           FrameworkElement)
        End While

        ' Sets logical focus within the element's own focus scope, so a Nothing parent clears that
        ' scope's focused element.
        FocusManager.SetFocusedElement(
            FocusManager.GetFocusScope(FrameworkElement),
            parent)
    End Sub

    Public Function IsInDesignMode(ByVal Control As DependencyObject) As Boolean
        ' A null control is treated as not being in design mode.
        If Control Is Nothing Then
            Return False
        Else
            Return DesignerProperties.GetIsInDesignMode(Control)
        End If
    End Function

End Module

End Namespace
