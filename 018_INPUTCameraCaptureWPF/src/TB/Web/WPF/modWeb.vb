' Builds an absolute WPF pack URI for a resource compiled into the running assembly from a page
' path relative to that assembly's root.
Imports System.Net.Sockets
Imports INPUT___CameraCapture_WPF.TB.String
Imports System.Windows.Interop
Imports System.Runtime.InteropServices.Marshal
Imports System.IO.Compression
Namespace TB.Web.WPF
Module modWeb

    Public Function GetNavigationUri(PagePath As String) As Uri
        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' Dropping one leading slash avoids a doubled slash after ";component/". A Nothing path
        ' throws here.
        If PagePath.StartsWith("/") = True Then PagePath = PagePath.Substring(1)

        Dim AssemblyName As String = assembly.GetName.Name
        Return New Uri("pack://application:,,,/" & AssemblyName & ";component/" & PagePath, UriKind.Absolute)
    End Function


End Module
End Namespace
