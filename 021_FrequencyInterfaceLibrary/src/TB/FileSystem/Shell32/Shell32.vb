' Early-bound COM declarations for three Windows Shell automation interfaces: a folder, an item in
' it, and a verb on an item. Code walks them in that order: a Folder hands out items through Items
' or ParseName, an item lists its verbs through Verbs, and a verb's DoIt runs it. The interfaces
' are dual and marked FOleAutomation, so strings travel as BSTR and Object arguments as VARIANT.
Imports System.Runtime.InteropServices
Namespace TB.FileSystem.Shell32

''' <summary>
''' Members of a ComImport interface map to vtable slots in declaration order, so they must not be
''' reordered, inserted or removed. The Guid must match the interface ID that the shell object
''' answers to QueryInterface.
''' </summary>
<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsDual), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("BBCBDE60-C3FF-11CE-8350-444553540000")> Public Interface Folder
ReadOnly Property Title As String
ReadOnly Property Application As IDispatch
ReadOnly Property Parent As IDispatch
ReadOnly Property ParentFolder As Folder
Function Items() As FolderItems
Function ParseName(ByVal bName As String) As FolderItem
Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing)
Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
End Interface

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsDual), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("FAC32C80-CBE4-11CE-8350-444553540000")> Public Interface FolderItem
ReadOnly Property Application As IDispatch
ReadOnly Property Parent As IDispatch
Property Name As String
ReadOnly Property Path As String
ReadOnly Property GetLink As IDispatch
ReadOnly Property GetFolder As IDispatch
ReadOnly Property IsLink As Boolean
ReadOnly Property IsFolder As Boolean
ReadOnly Property IsFileSystem As Boolean
ReadOnly Property IsBrowsable As Boolean
Property ModifyDate As Date
ReadOnly Property Size As Integer
ReadOnly Property Type As String
Function Verbs() As FolderItemVerbs
Sub InvokeVerb(ByVal vVerb As Object)
End Interface

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsDual), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85")> Public Interface FolderItemVerb
ReadOnly Property Application As IDispatch
ReadOnly Property Parent As IDispatch
ReadOnly Property Name As String
Sub DoIt()
End Interface

End Namespace
