Imports System.Reflection

Namespace TB.Web.WPF
''' <summary>
''' WPF navigation helper of the toolbox (plain .NET: it only builds the pack URI).
''' </summary>
Public Module modWeb

    ''' <summary>
    ''' The pack URI "pack://application:,,,/&lt;calling assembly&gt;;component/&lt;PagePath&gt;" of a page
    ''' or resource in the assembly that calls this function. A leading "/" is dropped.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Function GetNavigationUri(ByVal PagePath As String) As Uri
        Dim AssemblyName As String = Assembly.GetCallingAssembly().GetName.Name
        If PagePath.StartsWith("/") Then PagePath = PagePath.Substring(1)
        Return New Uri("pack://application:,,,/" & AssemblyName & ";component/" & PagePath, UriKind.Absolute)
    End Function

End Module
End Namespace
