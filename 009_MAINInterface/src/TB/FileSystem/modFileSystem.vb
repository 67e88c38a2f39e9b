Imports System.IO

Namespace TB.FileSystem
''' <summary>
''' File system helpers of the toolbox, shared by every part through MAINInterface.
''' </summary>
Public Module modFileSystem

    ''' <summary>Creates the folder with every missing parent folder.</summary>
    Public Sub CreateDirectories(ByVal Folder As DirectoryInfo)
        If Folder IsNot Nothing AndAlso Not Folder.Exists Then Directory.CreateDirectory(Folder.FullName)
    End Sub

End Module
End Namespace
