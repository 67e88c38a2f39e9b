' Builds pack URIs for WPF navigation to pages compiled into the running assembly.
Namespace TB.Web.WPF

    Public Module modWeb
       

#Region "Navigation, Pages and Links"
        ''' <param name="PagePath">For local page give path "/DefaultMorph" </param>
        ''' <returns>Uri</returns>
        ''' <remarks></remarks>
        Public Function GetNavigationUri(PagePath As String) As System.Uri

            Dim CA As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            If PagePath.StartsWith("/") Then PagePath = PagePath.Substring(1)
            Dim AssemblyShortName As String = CA.GetName().Name
            Return New System.Uri("pack://application:,,,/" & AssemblyShortName & ";component/" & PagePath, UriKind.Absolute)

        End Function


#End Region


    End Module

End Namespace
