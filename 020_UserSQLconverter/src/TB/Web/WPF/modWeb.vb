Imports System.Reflection

Namespace TB.Web.WPF
Module modWeb

    ''' <summary>
    ''' Return Absolute Uri. Ex:
    ''' pack://application:,,,/YourWpfAppName;component/YourPage.xaml
    ''' </summary>
    ''' <remarks>
    ''' * You Must rebuild your project after adding xaml page.
    ''' * Access Modifier of Page Must be Public.
    ''' </remarks>
    Public Function GetNavigationUri(ByVal PagePath As String) As Uri
        Dim a As Assembly = Assembly.GetExecutingAssembly()

        Dim s As String

        ' Only one leading slash is removed, because the built address already ends in a slash
        ' before PagePath.
        If (PagePath.StartsWith("/")) Then
            PagePath = PagePath.Substring(1)
        End If

        Dim ASEM_STR As String = a.GetName().Name
        s = "pack://application:,,,/" & ASEM_STR & ";component/" & PagePath

        Dim u As New Uri(s, UriKind.Absolute)

        Return u
    End Function

End Module
End Namespace
