''' <summary>
''' Application class whose Info property returns a new AssemblyInfo for the executing assembly on
''' each read; the LoadCompleted and Navigating handlers are attached but do nothing.
''' </summary>
Class Application

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    Private Sub Application_LoadCompleted(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) Handles Me.LoadCompleted

    End Sub

    Private Sub Application_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles Me.Navigating

    End Sub

End Class
