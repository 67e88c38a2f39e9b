' Exposes the running assembly's metadata through Info, building a new AssemblyInfo object on
' every read.
Imports FrequencyInterfaceLibrary

Partial Public Class Application

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
