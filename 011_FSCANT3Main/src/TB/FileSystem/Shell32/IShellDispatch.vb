' Declares managed views of the Windows Shell automation interfaces, so that code can ask
' IShellDispatch for a Folder, list its FolderItems, read item details and run item verbs. Each
' ComImport interface carries the COM interface ID it binds to. Calls go through vtable slots in
' declaration order, so members must keep the COM interface's order; adding, removing or
' reordering one would call the wrong method. Several members return objects typed only as
' IDispatch, so using them needs a cast or late binding.
Imports System.Runtime.InteropServices

Namespace TB.FileSystem.Shell32

    ''' <summary>
    ''' Dual interface: the declared members follow the IDispatch methods in the vtable, so they can
    ''' be called early-bound through these declarations.
    ''' </summary>
    <ComImportAttribute()> _
    <GuidAttribute("BBCBDE60-C3FF-11CE-8350-444553540000")> _
    <TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)> _
    <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsDual)> _
    Public Interface Folder
        ReadOnly Property Title() As String
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property ParentFolder() As Folder
        Function Items() As FolderItems
        Function ParseName(ByVal bName As String) As FolderItem
        Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing)
        Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
    End Interface

    <ComImportAttribute()> _
    <TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)> _
    <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsDual)> _
    <GuidAttribute("FAC32C80-CBE4-11CE-8350-444553540000")> _
    Public Interface FolderItem
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ''' <summary>
        ''' A read-write property takes two consecutive slots, getter before setter, unlike the
        ''' read-only ones around it.
        ''' </summary>
        Property Name() As String
        ReadOnly Property Path() As String
        ReadOnly Property GetLink() As IDispatch
        ReadOnly Property GetFolder() As IDispatch
        ReadOnly Property IsLink() As Boolean
        ReadOnly Property IsFolder() As Boolean
        ReadOnly Property IsFileSystem() As Boolean
        ReadOnly Property IsBrowsable() As Boolean
        ''' <summary>
        ''' Also read-write, so it too takes a getter slot and a setter slot.
        ''' </summary>
        Property ModifyDate() As Date
        ReadOnly Property Size() As Integer
        ReadOnly Property [Type]() As String
        Function Verbs() As FolderItemVerbs
        Sub InvokeVerb(ByVal vVerb As Object)
    End Interface

    <ComImportAttribute()> _
    <TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)> _
    <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsDual)> _
    <GuidAttribute("08EC3E00-50B0-11CF-960C-0080C7F4EE85")> _
    Public Interface FolderItemVerb
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property Name() As String
        Sub DoIt()
    End Interface

    <ComImportAttribute()> _
    <TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)> _
    <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsDual)> _
    <GuidAttribute("1F8352C0-50B0-11CF-960C-0080C7F4EE85")> _
    Public Interface FolderItemVerbs
        ReadOnly Property Count() As Integer
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ''' <summary>
        ''' The index is marshalled as a VARIANT, so the Shell object, not this declaration, decides
        ''' how it is interpreted.
        ''' </summary>
        Function Item(ByVal index As Object) As FolderItemVerb
        ''' <summary>
        ''' DispId -4 is the standard enumerator member. It returns a raw IEnumVARIANT that the
        ''' caller steps through with Next, because the interface itself does not implement
        ''' IEnumerable. The flags hide it from type browsers.
        ''' </summary>
        <DispIdAttribute(-4)> _
        <TypeLibFuncAttribute(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> _
        Function _NewEnum() As Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface

    <ComImportAttribute()> _
    <GuidAttribute("744129E0-CBE5-11CE-8350-444553540000")> _
    <TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)> _
    <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsDual)> _
    Public Interface FolderItems
        ReadOnly Property Count() As Integer
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        Function Item(ByVal index As Object) As FolderItem
        <DispIdAttribute(-4)> _
        <TypeLibFuncAttribute(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> _
        Function _NewEnum() As Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface

    ''' <summary>
    ''' Carries the standard IDispatch interface ID but is declared as IUnknown-based, so its four
    ''' methods occupy the slots right after IUnknown's, as in the real IDispatch vtable.
    ''' </summary>
    <GuidAttribute("00020400-0000-0000-c000-000000000046")> _
    <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IDispatch
        ''' <summary>
        ''' PreserveSig methods hand back the raw HRESULT as an Integer instead of throwing, so
        ''' callers must check it for failure.
        ''' </summary>
        <PreserveSigAttribute()> _
        Function GetTypeInfoCount(<OutAttribute()> ByRef pctinfo As Integer) As Integer
        ''' <summary>
        ''' Without PreserveSig, a failing HRESULT here turns into an exception and the interface
        ''' pointer is returned directly; the U4 attributes pass the Integers as unsigned 32-bit
        ''' values.
        ''' </summary>
        Function GetTypeInfo(<MarshalAsAttribute(UnmanagedType.U4)> ByVal iTInfo As Integer, <MarshalAsAttribute(UnmanagedType.U4)> ByVal lcid As Integer) As Runtime.InteropServices.ComTypes.ITypeInfo
        <PreserveSigAttribute()> _
        Function GetIDsOfNames(ByRef riid As Guid, ByVal rgsNames() As String, <MarshalAsAttribute(UnmanagedType.U4)> ByVal cNames As Integer, <MarshalAsAttribute(UnmanagedType.U4)> ByVal lcid As Integer, ByVal rgDispId() As Integer) As Integer
        <PreserveSigAttribute()> _
        Function Invoke(ByVal dispIdMember As Integer, ByRef riid As Guid, <MarshalAsAttribute(UnmanagedType.U4)> ByVal lcid As Integer, <MarshalAsAttribute(UnmanagedType.U4)> ByVal dwFlags As Integer, ByRef pDispParams As Runtime.InteropServices.ComTypes.DISPPARAMS, <OutAttribute()> ByVal pVarResult() As Object, ByRef pExcepInfo As Runtime.InteropServices.ComTypes.EXCEPINFO, <OutAttribute()> ByVal pArgErr() As IntPtr) As Integer
    End Interface

    <ComImportAttribute()> _
    <GuidAttribute("D8F015C0-C278-11CE-A49E-444553540000")> _
    <TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)> _
    <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsDual)> _
    Public Interface IShellDispatch
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ''' <summary>
        ''' Bracketed because Namespace is a Visual Basic keyword; vDir goes across as a VARIANT.
        ''' </summary>
        Function [Namespace](ByVal vDir As Object) As Folder
        ''' <summary>
        ''' hWnd is passed as a 32-bit Integer window handle; the chosen folder comes back as a
        ''' Folder.
        ''' </summary>
        Function BrowseForFolder(ByVal hWnd As Integer, ByVal Title As String, ByVal Otions As Integer, ByVal RootFolder As Object) As Folder
        Function Windows() As IDispatch
        Sub Open(ByVal vDir As Object)
        Sub Explore(ByVal vDir As Object)
        ''' <summary>
        ''' Each of these parameterless Shell actions still reserves its own slot, so they must stay
        ''' declared even when unused, or the later members would shift.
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

End Namespace
