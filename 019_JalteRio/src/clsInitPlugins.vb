' Creates plugin objects by reflection: LoadPlugin loads an assembly from a file and instantiates
' a named public type, AddNewOperatingPlugin makes a fresh instance of an existing plugin's type,
' and CreatePluginInfo fills a plugin description from a type's assembly and announces it through
' AvailablePluginLoaded.
Imports System.IO

Public Class clsInitPlugins

    Public Event AvailablePluginLoaded(PluginInfo As clsPiaPlugins.PluginInfoStructure, Active As Boolean)

    Public Function AddNewOperatingPlugin(ByRef PluginInfo As clsPiaPlugins.PluginInfoStructure, Guid As String) As MAINInterface.TB.Projects.PluginManager.IBase
        Dim nP As MAINInterface.TB.Projects.PluginManager.IBase = Nothing

        Dim ass = Reflection.Assembly.GetAssembly(PluginInfo.Plugin.GetType)
        ' Only the plugin's own type is instantiated, and only if it implements the input, DSP or
        ' output interface; otherwise Nothing is returned.
        For Each t In ass.GetTypes
            If PluginInfo.Plugin.GetType Is t Then
                For Each i In t.GetInterfaces
                    If i Is GetType(MAINInterface.TB.Projects.PluginManager.IInput) Or i Is GetType(MAINInterface.TB.Projects.PluginManager.IDsp) Or i Is GetType(MAINInterface.TB.Projects.PluginManager.IOut) Then
                        nP = ass.CreateInstance(t.FullName)
                    End If
                Next
            End If
        Next

        Return nP
    End Function

    Public Function LoadPlugin(FilePath As String, TypeName As String) As Object
        Dim ass = Reflection.Assembly.LoadFile(FilePath)


        ' Case is not ignored, so TypeName must match the full type name exactly; Nothing comes
        ' back if the assembly has no such type.
        Dim P0 = ass.CreateInstance(TypeName,
                        False, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance,
                        Nothing, Nothing, Globalization.CultureInfo.InvariantCulture, Nothing)

        Return P0
    End Function

#Region "Functions"

    Private Sub OnPluginLoaded(PluginInfo As clsPiaPlugins.PluginInfoStructure, Active As Boolean)
        If (PluginInfo.Plugin IsNot Nothing) Then
            PluginInfo.ClassName = PluginInfo.Plugin.ClassName
        End If

        RaiseEvent AvailablePluginLoaded(PluginInfo, True)
        System.Threading.Thread.Sleep(1)
    End Sub

    Private Function CreatePluginInfo(ByVal T As Type) As clsPiaPlugins.PluginInfoStructure
        Dim PluginInfo As New clsPiaPlugins.PluginInfoStructure

        Dim ass As Reflection.Assembly = T.Assembly

        PluginInfo.ClassName = T.FullName
        ' CodeBase is a URI, so Uri.LocalPath turns it into a file path for FileInfo.
        PluginInfo.File = New FileInfo(New Uri(ass.CodeBase).LocalPath)
        PluginInfo.AsseblyFullName = ass.FullName
        PluginInfo.AssemblyCodeBase = ass.CodeBase

        OnPluginLoaded(PluginInfo, True)

        Return PluginInfo
    End Function

#End Region

End Class
