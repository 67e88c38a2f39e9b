''' <summary>
''' Exposes assembly metadata for the running program through a debugger-hidden Info property.
''' </summary>
Class Application

    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        <DebuggerHidden>
        Get
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
