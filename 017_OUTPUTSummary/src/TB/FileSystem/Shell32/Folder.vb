' Declares the Windows shell's dual COM Folder interface so managed code can call a shell folder
' through interop: list its items, look one up by name, create subfolders, move or copy items in,
' and read an item's detail-column text.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace TB.FileSystem.Shell32


<ComImport, Guid("BBCBDE60-C3FF-11CE-8350-444553540000"),
 TypeLibType(TypeLibTypeFlags.FOleAutomation),
 InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface Folder

    ''' <summary>
    ''' Calls bind to vtable slots, so the declaration order must match the COM interface.
    ''' </summary>
    ReadOnly Property Title As String
    ReadOnly Property Application As IDispatch
    ReadOnly Property Parent As IDispatch
    ReadOnly Property ParentFolder As Folder

    Function Items() As FolderItems
    Function ParseName(bName As String) As FolderItem
    Sub NewFolder(bName As String, Optional vOptions As Object = Nothing)
    Sub MoveHere(vItem As Object, Optional vOptions As Object = Nothing)
    Sub CopyHere(vItem As Object, Optional vOptions As Object = Nothing)
    Function GetDetailsOf(vItem As Object, iColumn As Integer) As String
End Interface

End Namespace
