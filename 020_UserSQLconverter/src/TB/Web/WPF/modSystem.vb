Imports System.Windows

Namespace TB.Web.WPF
Module modSystem
    ''' <summary>
    ''' Return true, if the control is shown in designer.
    ''' </summary>
    Public Function IsInDesignMode(ByVal Control As DependencyObject) As Boolean
        ' A null control cannot be queried, so it counts as outside the designer.
        If (Control Is Nothing) Then
            Return False
        End If
        Return ComponentModel.DesignerProperties.GetIsInDesignMode(Control)
    End Function

End Module
End Namespace
