''' <summary>
''' Exposes assembly metadata through the Info property, which builds a new AssemblyInfo for the
''' executing assembly on every read.
''' </summary>
Public Class Application

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
