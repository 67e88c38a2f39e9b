' Extends the WPF Application class with an Info property that builds new assembly metadata from
' the executing assembly on every read.
Imports System.Windows

Partial Public Class Application

    <DebuggerHidden()>
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
