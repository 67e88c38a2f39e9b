' Declares managed COM interop views of the Windows Shell automation objects.
' IShellDispatch.Namespace opens a Folder, whose Items collection yields FolderItem objects; each
' item exposes its Verbs collection, and a FolderItemVerb runs through DoIt. The dual interfaces
' are bound through their vtables, so the order of their members must match the Shell's interface
' layout. ShellFolder shares Folder's GUID but is IDispatch-only and reaches its members by the
' DispIds written on them. The #If True block is always compiled.
Imports System
Imports System.Runtime.InteropServices


Namespace TB.FileSystem.Shell32
#If True Then
    ''' <summary>
    ''' This dual interface is bound by vtable, so adding, removing or reordering members here
    ''' shifts every later slot and sends calls to the wrong Shell method.
    ''' </summary>
    <ComImportAttribute()>
    <GuidAttribute("BBCBDE60-C3FF-11CE-8350-444553540000")>
    <TypeLibType(TypeLibTypeFlags.FOleAutomation)>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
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
        ''' <summary>
        ''' iColumn selects which details column's text comes back for vItem.
        ''' </summary>
        Function GetDetailsOf(vItem As Object, iColumn As Integer) As String
    End Interface

    <ComImportAttribute()>
    <TypeLibType(TypeLibTypeFlags.FOleAutomation)>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    <GuidAttribute("FAC32C80-CBE4-11CE-8350-444553540000")>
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
        Property ModifyDate As Date
        ReadOnly Property Size As Integer
        ReadOnly Property [Type] As String
        ''' <summary>
        ''' Verbs returns the item's command collection, and each entry in it can be run with
        ''' FolderItemVerb.DoIt.
        ''' </summary>
        Function Verbs() As FolderItemVerbs
        Sub InvokeVerb(vVerb As Object)
    End Interface

    <ComImportAttribute()>
    <TypeLibType(TypeLibTypeFlags.FOleAutomation)>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    <GuidAttribute("08EC3E00-50B0-11CF-960C-0080C7F4EE85")>
    Public Interface FolderItemVerb
        ReadOnly Property Application As IDispatch
        ReadOnly Property Parent As IDispatch
        ReadOnly Property Name As String
        Sub DoIt()
    End Interface

    <ComImportAttribute()>
    <TypeLibType(TypeLibTypeFlags.FOleAutomation)>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    <GuidAttribute("1F8352C0-50B0-11CF-960C-0080C7F4EE85")>
    Public Interface FolderItemVerbs
        ReadOnly Property Count As Integer
        ReadOnly Property Application As IDispatch
        ReadOnly Property Parent As IDispatch
        ''' <summary>
        ''' Item takes its index as Object, so the index is marshalled as a VARIANT; Count gives the
        ''' number of entries.
        ''' </summary>
        Function Item(index As Object) As FolderItemVerb
        ''' <summary>
        ''' DispId -4 is the standard DISPID_NEWENUM, the member COM uses to hand out an enumerator.
        ''' The restricted and hidden flags keep it out of normal member lists, so callers walk the
        ''' collection through the returned IEnumVARIANT or through Count and Item.
        ''' </summary>
        <DispId(-4)>
        <TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)>
        Function _NewEnum() As ComTypes.IEnumVARIANT
    End Interface

    <ComImportAttribute()>
    <GuidAttribute("744129E0-CBE5-11CE-8350-444553540000")>
    <TypeLibType(TypeLibTypeFlags.FOleAutomation)>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface FolderItems
        ReadOnly Property Count As Integer
        ReadOnly Property Application As IDispatch
        ReadOnly Property Parent As IDispatch
        Function Item(index As Object) As FolderItem
        <DispId(-4)>
        <TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)>
        Function _NewEnum() As ComTypes.IEnumVARIANT
    End Interface

    ''' <summary>
    ''' Re-declares the four IDispatch methods after IUnknown so that Application and Parent can be
    ''' typed. The PreserveSig members return the HRESULT as an Integer instead of throwing, while
    ''' GetTypeInfo, which lacks PreserveSig, turns a failing HRESULT into an exception.
    ''' </summary>
    <GuidAttribute("00020400-0000-0000-c000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IDispatch
        <PreserveSig()>
        Function GetTypeInfoCount(<Out()> ByRef pctinfo As Integer) As Integer
        Function GetTypeInfo(<MarshalAs(UnmanagedType.U4)> iTInfo As Integer, <MarshalAs(UnmanagedType.U4)> lcid As Integer) As ComTypes.ITypeInfo
        <PreserveSig()>
        Function GetIDsOfNames(ByRef riid As Guid, rgsNames() As String, <MarshalAs(UnmanagedType.U4)> cNames As Integer, <MarshalAs(UnmanagedType.U4)> lcid As Integer, rgDispId() As Integer) As Integer
        <PreserveSig()>
        Function Invoke(dispIdMember As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.U4)> lcid As Integer, <MarshalAs(UnmanagedType.U4)> dwFlags As Integer, ByRef pDispParams As ComTypes.DISPPARAMS, <Out()> pVarResult() As Object, ByRef pExcepInfo As ComTypes.EXCEPINFO, <Out()> pArgErr() As IntPtr) As Integer
    End Interface

    <ComImportAttribute()>
    <GuidAttribute("D8F015C0-C278-11CE-A49E-444553540000")>
    <TypeLibType(TypeLibTypeFlags.FOleAutomation)>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IShellDispatch
        ReadOnly Property Application As IDispatch
        ReadOnly Property Parent As IDispatch
        ''' <summary>
        ''' Namespace takes the folder as Object, either a path string or a special-folder number
        ''' marshalled as a VARIANT, and returns the Folder that starts the Items/Verbs chain.
        ''' </summary>
        Function [Namespace](vDir As Object) As Folder
        Function BrowseForFolder(hWnd As Integer, Title As String, Otions As Integer, RootFolder As Object) As Folder
        Function Windows() As IDispatch
        Sub Open(vDir As Object)
        Sub Explore(vDir As Object)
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
        Sub ControlPanelItem(bstrDir As String)
    End Interface

    ''' <summary>
    ''' A late-bound view of the same COM class as Folder. InterfaceIsIDispatch sends each call
    ''' through IDispatch.Invoke with the DispId shown, so member order here does not matter, but
    ''' each DispId must match the Shell's. Items returns Object and is used late bound.
    ''' </summary>
    <ComImportAttribute()>
    <GuidAttribute("BBCBDE60-C3FF-11CE-8350-444553540000")>
    <TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface ShellFolder
        <DispId(1610743809)>
        ReadOnly Property Dummi1 As Object
        <DispId(1610743810)>
        ReadOnly Property Dummi2 As Object
        <DispId(1610743811)>
        ReadOnly Property ParentFolder() As ShellFolder
        ''' <summary>
        ''' DispId 0 marks Title as the object's default member.
        ''' </summary>
        <DispId(0)>
        ReadOnly Property Title() As String
        <DispId(1610743816)>
        Sub CopyHere(<[In]()> vItem As Object, <[In]()> Optional vOptions As Object = Nothing)
        <DispId(1610743817)>
        Function Dummi3(vItem As Object, iColumn As Integer) As String
        <DispId(1610743815)>
        Sub MoveHere(vItem As Object, vOptions As Object)
        <DispId(1610743814)>
        Sub Dummi4(bName As String, vOptions As Object)
        <DispId(1610743812)>
        Function Items() As Object
    End Interface
#End If

End Namespace
