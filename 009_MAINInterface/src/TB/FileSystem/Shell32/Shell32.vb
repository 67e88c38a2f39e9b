Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Namespace TB.FileSystem.Shell32

'UPGRADE_WARNING: GUID Folder "{BBCBDE60-C3FF-11CE-8350-444553540000}" may not be used as default interface, except when passed to methods or returned by properties. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="1DC33DED-F9BB-4CC7-B9BC-052FB5E42F8A"'
'UPGRADE_WARNING: GUID ShellFolder "{BBCBDE60-C3FF-11CE-8350-444553540000}" may not be used as default interface, except when passed to methods or returned by properties. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="1DC33DED-F9BB-4CC7-B9BC-052FB5E42F8A"'
<ComImport(),
Guid("BBCBDE60-C3FF-11CE-8350-444553540000"),
TypeLibType(TypeLibTypeFlags.FOleAutomation),
InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface Folder
	''' <summary>
	''' This is a dual interface. Early-bound calls go by slot position, so members must stay in the
	''' type library's vtable order.
	''' </summary>
	ReadOnly Property Title() As String
	''' <summary>
	''' Returned as IDispatch, so callers must bind to these objects late.
	''' </summary>
	ReadOnly Property Application() As IDispatch
	ReadOnly Property Parent() As IDispatch
	'UPGRADE_NOTE: Parent wurde aktualisiert. Hilfe finden Sie unter "ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
	ReadOnly Property ParentFolder() As Folder
	Function Items() As FolderItems
	Function ParseName(ByVal bName As String) As FolderItem
	Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing)
	''' <summary>
	''' Object parameters marshal as VARIANT. An omitted vOptions is passed as Nothing.
	''' </summary>
	Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
	Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
	Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
End Interface


''' <summary>
''' Dual interface of the Shell automation object. Keep the member order unchanged, for the same
''' vtable reason as Folder.
''' </summary>
<ComImport(),
TypeLibType(TypeLibTypeFlags.FOleAutomation),
InterfaceType(ComInterfaceType.InterfaceIsDual),
Guid("D8F015C0-C278-11CE-A49E-444553540000")>
Public Interface IShellDispatch
	ReadOnly Property Application() As IDispatch
	ReadOnly Property Parent() As IDispatch
	''' <summary>
	''' Bracketed because Namespace is a Visual Basic keyword.
	''' </summary>
	Function [Namespace](ByVal vDir As Object) As Folder
	Function BrowseForFolder(ByVal hWnd As Integer, ByVal Title As String, ByVal Otions As Integer, ByVal RootFolder As Object) As Folder
	Function Windows() As IDispatch
	Sub Open(ByVal vDir As Object)
	Sub Explore(ByVal vDir As Object)
	''' <summary>
	''' From here on, the members act on the desktop shell itself rather than on a folder, so
	''' calling them affects the whole user session.
	''' </summary>
	Sub MinimizeAll()
	Sub UndoMinimizeALL()
	Sub FileRun()
	Sub CascadeWindows()
	Sub TileVertically()
	Sub TileHorizontally()
	Sub ShutdownWindows()
	Sub Suspend()
	Sub EjectPC()
	Sub SetTime()
	Sub TrayProperties()
	Sub Help()
	Sub FindFiles()
	Sub FindComputer()
	Sub RefreshMenu()
	Sub ControlPanelItem(ByVal bstrDir As String)
End Interface


'UPGRADE_WARNING: GUID ShellFolderItem "{FAC32C80-CBE4-11CE-8350-444553540000}" may not be used as default interface, except when passed to methods or returned by properties. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="1DC33DED-F9BB-4CC7-B9BC-052FB5E42F8A"'
<ComImport(),
InterfaceType(ComInterfaceType.InterfaceIsDual),
TypeLibType(TypeLibTypeFlags.FOleAutomation),
Guid("FAC32C80-CBE4-11CE-8350-444553540000")>
Public Interface FolderItem
	''' <summary>
	''' Same vtable-order rule as Folder.
	''' </summary>
	ReadOnly Property Application() As IDispatch
	ReadOnly Property Parent() As IDispatch
	Property Name() As String
	ReadOnly Property Path() As String
	ReadOnly Property GetLink() As IDispatch
	ReadOnly Property GetFolder() As IDispatch
	ReadOnly Property IsLink() As Boolean
	ReadOnly Property IsFolder() As Boolean
	ReadOnly Property IsFileSystem() As Boolean
	ReadOnly Property IsBrowsable() As Boolean
	Property ModifyDate() As Date
	ReadOnly Property Size() As Integer
	ReadOnly Property [Type]() As String
	Function Verbs() As FolderItemVerbs
	Sub InvokeVerb(ByVal vVerb As Object)
End Interface


'UPGRADE_WARNING: GUID ShellFolderItems "{744129E0-CBE5-11CE-8350-444553540000}" may not be used as default interface, except when passed to methods or returned by properties. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="1DC33DED-F9BB-4CC7-B9BC-052FB5E42F8A"'
<ComImport(),
InterfaceType(ComInterfaceType.InterfaceIsDual),
TypeLibType(TypeLibTypeFlags.FOleAutomation),
Guid("744129E0-CBE5-11CE-8350-444553540000")>
Public Interface FolderItems
	ReadOnly Property Count() As Integer
	ReadOnly Property Application() As IDispatch
	ReadOnly Property Parent() As IDispatch
	Function Item(ByVal index As Object) As FolderItem
	''' <summary>
	''' DispId -4 is DISPID_NEWENUM, the member COM uses to enumerate a collection. It is hidden and
	''' restricted so scripting clients do not list it.
	''' </summary>
	<DispId(-4), TypeLibFuncAttribute(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
End Interface


'UPGRADE_WARNING: GUID ShellFolderItemVerbs "{1F8352C0-50B0-11CF-960C-0080C7F4EE85}" may not be used as default interface, except when passed to methods or returned by properties. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="1DC33DED-F9BB-4CC7-B9BC-052FB5E42F8A"'
<ComImport(),
InterfaceType(ComInterfaceType.InterfaceIsDual),
TypeLibType(TypeLibTypeFlags.FOleAutomation),
Guid("1F8352C0-50B0-11CF-960C-0080C7F4EE85")>
Public Interface FolderItemVerbs
	ReadOnly Property Count() As Integer
	ReadOnly Property Application() As IDispatch
	ReadOnly Property Parent() As IDispatch
	Function Item(ByVal index As Object) As FolderItemVerb
	''' <summary>
	''' As in FolderItems, this member provides enumeration, here over the verbs.
	''' </summary>
	<DispId(-4), TypeLibFuncAttribute(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
End Interface


'UPGRADE_WARNING: GUID ShellFolderItemVerb "{08EC3E00-50B0-11CF-960C-0080C7F4EE85}" may not be used as default interface, except when passed to methods or returned by properties. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="1DC33DED-F9BB-4CC7-B9BC-052FB5E42F8A"'
<ComImport(),
InterfaceType(ComInterfaceType.InterfaceIsDual),
TypeLibType(TypeLibTypeFlags.FOleAutomation),
Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85")>
Public Interface FolderItemVerb
	ReadOnly Property Application() As IDispatch
	ReadOnly Property Parent() As IDispatch
	ReadOnly Property Name() As String
	Sub DoIt()
End Interface


''' <summary>
''' Declared as IUnknown-based, so these four methods fill the slots after QueryInterface, AddRef
''' and Release in IDispatch's fixed order. Do not reorder them.
''' </summary>
<Guid("00020400-0000-0000-c000-000000000046"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDispatch

	'Required by the COM interface
	<PreserveSig()> Function GetTypeInfoCount(<Out()> ByRef pctinfo As Integer) As Integer

	''' <summary>
	''' This method has no PreserveSig, so a failing HRESULT is thrown as an exception.
	''' GetIDsOfNames and Invoke instead return it as an Integer.
	''' </summary>
	Function GetTypeInfo(<MarshalAs(UnmanagedType.U4)> ByVal iTInfo As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer) As System.Runtime.InteropServices.ComTypes.ITypeInfo
	<PreserveSig()> Function GetIDsOfNames(ByRef riid As System.Guid, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPWStr, SizeParamIndex:=2)> ByVal rgsNames() As String, <MarshalAs(UnmanagedType.U4)> ByVal cNames As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer, <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal rgDispId() As Integer) As Integer
	<PreserveSig()> Function Invoke(ByVal dispIdMember As Integer, ByRef riid As System.Guid, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer, <MarshalAs(UnmanagedType.U4)> ByVal dwFlags As Integer, ByRef pDispParams As System.Runtime.InteropServices.ComTypes.DISPPARAMS, <Out(), MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.Struct)> ByVal pVarResult() As Object, ByRef pExcepInfo As System.Runtime.InteropServices.ComTypes.EXCEPINFO, <Out(), MarshalAs(UnmanagedType.LPArray)> ByVal pArgErr() As IntPtr) As Integer
End Interface


''' <summary>
''' Same IID as Folder, but dispatch-only. Calls go through IDispatch by DispId, so member order and
''' names do not affect binding, but every DispId must match the shell's.
''' </summary>
<ComImport(),
Guid("BBCBDE60-C3FF-11CE-8350-444553540000"),
TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable),
InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface ShellFolder
	<DispId(1610743809)> ReadOnly Property Dummi1() As Object
	<DispId(1610743810)> ReadOnly Property Dummi2() As Object
	<DispId(1610743811)> ReadOnly Property ParentFolder() As ShellFolder
	''' <summary>
	''' DispId 0 is DISPID_VALUE, the object's default member.
	''' </summary>
	<DispId(0)> ReadOnly Property Title() As String
	<DispId(1610743816)> Sub CopyHere(<[In]()> ByVal vItem As Object, <[In]()> Optional ByVal vOptions As Object = Nothing)
	<DispId(1610743817)> Function Dummi3(ByVal vItem As Object, ByVal iColumn As Integer) As String
	''' <summary>
	''' Unlike Folder.MoveHere, both arguments must be supplied here.
	''' </summary>
	<DispId(1610743815)> Sub MoveHere(ByVal vItem As Object, ByVal vOptions As Object)
	<DispId(1610743814)> Sub Dummi4(ByVal bName As String, ByVal vOptions As Object)
	''' <summary>
	''' Returned as Object, so the items can only be reached late-bound.
	''' </summary>
	<DispId(1610743812)> Function Items() As Object
End Interface
End Namespace
