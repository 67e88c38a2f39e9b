' Tells whether a WPF element is being hosted by a visual designer rather than running normally.
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.VisualBasic

Namespace TB.Controls.WPF
    Partial Module Controls

        Public Function IsInDesignMode(ByVal Control As DependencyObject) As Boolean
            If Not Control Is Nothing Then
                Return DesignerProperties.GetIsInDesignMode(Control)
            End If
            ' A null element yields False instead of being passed on.
            Return False
        End Function


    End Module
End Namespace
