' Declares COM interop views of the Windows Shell folder automation objects, so managed code can
' list a folder's items, read their properties, and copy, move or run verbs on them. A Folder
' yields FolderItems through Items, each FolderItem yields FolderItemVerbs through Verbs, and each
' FolderItemVerb runs through DoIt. Application and Parent return the IDispatch declared
' alongside. ShellFolder and Folder carry the same GUID: ShellFolder is bound late by DispId,
' while the dual interfaces are called through vtable slots in declaration order.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace TB.FileSystem.Shell32
#Disable Warning
	''' <summary>
	''' Calls go through IDispatch using each member's DispId, so position in the declaration does
	''' not matter, but a wrong DispId invokes a different member. DispId 0 makes Title the default
	''' member.
	''' </summary>
	<ComImport(), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"),
		TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable),
		InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
	Public Interface ShellFolder 'Shell32.Folder -> Eigentliches Interface
		<DispId(&H60020001)> ReadOnly Property Dummi1 As Object
		<DispId(&H60020002)> ReadOnly Property Dummi2 As Object
		<DispId(&H60020003)> ReadOnly Property ParentFolder As ShellFolder
		<DispId(0)> ReadOnly Property Title As String

		<DispId(&H60020008)> Sub CopyHere(<[In]()> vItem As Object, <[In]()> Optional vOptions As Object = Nothing)
		<DispId(&H60020009)> Function Dummi3(vItem As Object, iColumn As Integer) As String
		<DispId(&H60020007)> Sub MoveHere(vItem As Object, vOptions As Object)
		<DispId(&H60020006)> Sub Dummi4(bName As String, vOptions As Object)
		<DispId(&H60020004)> Function Items() As Object
	End Interface
#Enable Warning

	''' <summary>
	''' This is a dual interface, so members are called by vtable slot in the order declared here.
	''' Adding, removing or reordering members makes calls land on the wrong shell method.
	''' </summary>
	<ComImport(), Guid("744129E0-CBE5-11CE-8350-444553540000"),
		TypeLibType(TypeLibTypeFlags.FOleAutomation),
		InterfaceType(ComInterfaceType.InterfaceIsDual)>
	Public Interface FolderItems
		ReadOnly Property Count As Integer
		ReadOnly Property Application As IDispatch
		ReadOnly Property Parent As IDispatch
		Function Item(index As Object) As FolderItem
		''' <summary>
		''' DispId -4 is the COM enumerator slot, which lets For Each over the object reach _NewEnum
		''' and walk the items as VARIANTs.
		''' </summary>
		<DispId(-4), TypeLibFunc(TypeLibFuncFlags.FHidden Or TypeLibFuncFlags.FRestricted)>
		Function _NewEnum() As IEnumVARIANT
	End Interface

	<ComImport(), Guid("FAC32C80-CBE4-11CE-8350-444553540000"),
		TypeLibType(TypeLibTypeFlags.FOleAutomation),
		InterfaceType(ComInterfaceType.InterfaceIsDual)>
	Public Interface FolderItem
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
		Property ModifyDate As DateTime
		ReadOnly Property Size As Integer
		ReadOnly Property Type As String
		Function Verbs() As FolderItemVerbs
		Sub InvokeVerb(vVerb As Object)
	End Interface

	<ComImport(), Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85"),
		TypeLibType(TypeLibTypeFlags.FOleAutomation),
		InterfaceType(ComInterfaceType.InterfaceIsDual)>
	Public Interface FolderItemVerb
		ReadOnly Property Application As IDispatch
		ReadOnly Property Parent As IDispatch
		ReadOnly Property Name As String
		Sub DoIt()
	End Interface

	<ComImport(), Guid("1F8352C0-50B0-11CF-960C-0080C7F4EE85"),
		TypeLibType(TypeLibTypeFlags.FOleAutomation),
		InterfaceType(ComInterfaceType.InterfaceIsDual)>
	Public Interface FolderItemVerbs
		ReadOnly Property Count As Integer
		ReadOnly Property Application As IDispatch
		ReadOnly Property Parent As IDispatch
		Function Item(index As Object) As FolderItemVerb
		<DispId(-4), TypeLibFunc(TypeLibFuncFlags.FHidden Or TypeLibFuncFlags.FRestricted)>
		Function _NewEnum() As IEnumVARIANT
	End Interface

	''' <summary>
	''' This has the same GUID as ShellFolder but is declared dual with typed results. As a result,
	''' Items and ParseName return FolderItems and FolderItem directly rather than Object.
	''' </summary>
	<ComImport(), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"),
	 TypeLibType(TypeLibTypeFlags.FOleAutomation),
	 InterfaceType(ComInterfaceType.InterfaceIsDual)>
	Public Interface Folder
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
