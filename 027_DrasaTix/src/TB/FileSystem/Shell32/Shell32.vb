' Declares managed views of Shell32 automation interfaces so .NET code can drive the Windows shell
' through COM without a generated interop assembly. Navigation flows from IShellDispatch.Namespace
' to a Folder, whose Items give FolderItems; each FolderItem exposes FolderItemVerbs, whose
' FolderItemVerb.DoIt carries out an action. The dual interfaces are called through their vtables
' in declaration order after the IDispatch slots, so members must stay in the order shown and none
' may be inserted or removed. IDispatch is declared here and is the return type of every
' Application and Parent property. ShellFolder reuses Folder's GUID but is dispatch-only and binds
' each member by DispId instead of by position.
Namespace TB.FileSystem.Shell32

    ' Shell32.Folder
    <Runtime.InteropServices.ComImport()>
    <Runtime.InteropServices.Guid("BBCBDE60-C3FF-11CE-8350-444553540000")>
    <Runtime.InteropServices.TypeLibType(
        Runtime.InteropServices.TypeLibTypeFlags.FOleAutomation)>
    <Runtime.InteropServices.InterfaceType(
        Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface Folder
        ReadOnly Property Title() As String

        ReadOnly Property Application() As IDispatch

        ReadOnly Property Parent() As IDispatch

        ''' <summary>
        ''' ParentFolder is typed as Folder, so walking upward stays within this interface.
        ''' </summary>
        ReadOnly Property ParentFolder() As Folder

        ''' <summary>
        ''' Items returns the FolderItems collection of this folder, whose Count and Item allow
        ''' iteration without late binding.
        ''' </summary>
        Function Items() As FolderItems

        ''' <summary>
        ''' ParseName looks up a single item by name within this folder.
        ''' </summary>
        Function ParseName(ByVal bName As String) As FolderItem

        ''' <summary>
        ''' Each Optional vOptions defaults to Nothing, which reaches COM as an empty VARIANT, so
        ''' callers may omit it here and in MoveHere and CopyHere.
        ''' </summary>
        Sub NewFolder(
            ByVal bName As String, Optional ByVal vOptions As Object = Nothing)

        Sub MoveHere(
            ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)

        ''' <summary>
        ''' vItem is typed Object and marshalled as a VARIANT, so the value's own type decides what
        ''' the shell receives.
        ''' </summary>
        Sub CopyHere(
            ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)

        ''' <summary>
        ''' GetDetailsOf returns the text of column iColumn for vItem, and the shell decides what
        ''' each column number means.
        ''' </summary>
        Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
    End Interface

    ' Shell32.FolderItem
    <Runtime.InteropServices.ComImport()>
    <Runtime.InteropServices.TypeLibType(
        Runtime.InteropServices.TypeLibTypeFlags.FOleAutomation)>
    <Runtime.InteropServices.InterfaceType(
        Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    <Runtime.InteropServices.Guid("FAC32C80-CBE4-11CE-8350-444553540000")>
    Public Interface FolderItem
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

        ''' <summary>
        ''' ModifyDate is read-write, and DateTime is marshalled to and from the COM DATE type.
        ''' </summary>
        Property ModifyDate() As DateTime

        ''' <summary>
        ''' Size is a 32-bit Integer, so it cannot carry values above Integer.MaxValue, which is
        ''' 2,147,483,647.
        ''' </summary>
        ReadOnly Property Size() As Integer

        ReadOnly Property Type() As String

        ''' <summary>
        ''' Verbs returns the item's verb collection, while InvokeVerb takes the verb as an Object
        ''' VARIANT and runs it directly.
        ''' </summary>
        Function Verbs() As FolderItemVerbs

        Sub InvokeVerb(ByVal vVerb As Object)
    End Interface

    ' Shell32.FolderItemVerb
    <Runtime.InteropServices.ComImport()>
    <Runtime.InteropServices.TypeLibType(
        Runtime.InteropServices.TypeLibTypeFlags.FOleAutomation)>
    <Runtime.InteropServices.InterfaceType(
        Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    <Runtime.InteropServices.Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85")>
    Public Interface FolderItemVerb
        ReadOnly Property Application() As IDispatch

        ReadOnly Property Parent() As IDispatch

        ReadOnly Property Name() As String

        ''' <summary>
        ''' DoIt carries out this verb on the item it was obtained from.
        ''' </summary>
        Sub DoIt()
    End Interface

    ' Shell32.FolderItemVerbs
    <Runtime.InteropServices.ComImport()>
    <Runtime.InteropServices.TypeLibType(
       Runtime.InteropServices.TypeLibTypeFlags.FOleAutomation)>
    <Runtime.InteropServices.InterfaceType(
       Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    <Runtime.InteropServices.Guid("1F8352C0-50B0-11CF-960C-0080C7F4EE85")>
    Public Interface FolderItemVerbs
        ''' <summary>
        ''' Count and Item together give indexed access, and the index goes across as a VARIANT
        ''' because it is typed Object.
        ''' </summary>
        ReadOnly Property Count() As Integer

        ReadOnly Property Application() As IDispatch

        ReadOnly Property Parent() As IDispatch

        Function Item(ByVal index As Object) As FolderItemVerb

        ''' <summary>
        ''' DispId -4 is the standard DISPID_NEWENUM slot, and the restricted and hidden flags keep
        ''' it out of normal member lists. It returns an IEnumVARIANT for walking the verbs.
        ''' </summary>
        <Runtime.InteropServices.DispId(-4)>
        <Runtime.InteropServices.TypeLibFunc(
            Runtime.InteropServices.TypeLibFuncFlags.FRestricted Or
            Runtime.InteropServices.TypeLibFuncFlags.FHidden)>
        Function _NewEnum() As Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface

    ' Shell32.FolderItems
    <Runtime.InteropServices.ComImport()>
    <Runtime.InteropServices.Guid("744129E0-CBE5-11CE-8350-444553540000")>
    <Runtime.InteropServices.TypeLibType(
       Runtime.InteropServices.TypeLibTypeFlags.FOleAutomation)>
    <Runtime.InteropServices.InterfaceType(
       Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface FolderItems
        ReadOnly Property Count() As Integer

        ReadOnly Property Application() As IDispatch

        ReadOnly Property Parent() As IDispatch

        Function Item(ByVal index As Object) As FolderItem

        ''' <summary>
        ''' This is the same DISPID_NEWENUM enumerator as in FolderItemVerbs, here yielding the
        ''' folder's items.
        ''' </summary>
        <Runtime.InteropServices.DispId(-4)>
        <Runtime.InteropServices.TypeLibFunc(
            Runtime.InteropServices.TypeLibFuncFlags.FRestricted Or
            Runtime.InteropServices.TypeLibFuncFlags.FHidden)>
        Function _NewEnum() As Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface

    ''' <summary>
    ''' The GUID is the standard IID_IDispatch. Declaring the interface as IUnknown-based places its
    ''' four methods, in the order written, in the vtable slots straight after QueryInterface,
    ''' AddRef and Release.
    ''' </summary>
    <Runtime.InteropServices.Guid("00020400-0000-0000-c000-000000000046"),
    Runtime.InteropServices.InterfaceType(
       Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IDispatch
        ''' <summary>
        ''' Without PreserveSig, a failing HRESULT is raised as an exception, and the type info
        ''' count becomes the Integer result.
        ''' </summary>
        Function GetTypeInfoCount() As Integer

        ''' <summary>
        ''' Both Integer arguments are marshalled as unsigned 32-bit values with the bit pattern
        ''' unchanged, so an lcid of 0 goes through as 0.
        ''' </summary>
        Function GetTypeInfo(
          <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
          ByVal iTInfo As Integer,
          <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
          ByVal lcid As Integer) As Runtime.InteropServices.ComTypes.ITypeInfo

        ''' <summary>
        ''' PreserveSig returns the raw HRESULT, so callers must test it instead of catching an
        ''' exception. SizeParamIndex:=2 points at cNames, because riid is 0 and rgsNames is 1, so
        ''' both arrays are sized by it: asking for 3 names sends 3 strings and expects 3 DISPIDs
        ''' back in rgDispId.
        ''' </summary>
        <Runtime.InteropServices.PreserveSig()>
        Function GetIDsOfNames(
        ByRef riid As System.Guid,
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray, ArraySubType:=Runtime.InteropServices.UnmanagedType.LPWStr, SizeParamIndex:=2)>
        ByVal rgsNames() As String,
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
        ByVal cNames As Integer,
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
        ByVal lcid As Integer,
        <Runtime.InteropServices.Out(), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex:=2)>
        ByVal rgDispId() As Integer) As Integer

        ''' <summary>
        ''' Invoke also returns its HRESULT, and a negative value means failure, with detail
        ''' possibly in pExcepInfo or pArgErr. pVarResult is marshalled as an array of VARIANT
        ''' structs that carries the return value back.
        ''' </summary>
        <Runtime.InteropServices.PreserveSig()>
        Function Invoke(
        ByVal dispIdMember As Integer,
        ByRef riid As System.Guid,
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
        ByVal lcid As Integer,
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
        ByVal dwFlags As Integer,
        ByRef pDispParams As Runtime.InteropServices.ComTypes.DISPPARAMS,
            <Runtime.InteropServices.Out(), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray, ArraySubType:=Runtime.InteropServices.UnmanagedType.Struct)>
        ByVal pVarResult() As Object,
        ByRef pExcepInfo As Runtime.InteropServices.ComTypes.EXCEPINFO,
            <Runtime.InteropServices.Out(), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray)>
        ByVal pArgErr() As IntPtr) As Integer
    End Interface

    ' Shell32.Shell
    <Runtime.InteropServices.ComImport()>
    <Runtime.InteropServices.Guid("D8F015C0-C278-11CE-A49E-444553540000")>
    <Runtime.InteropServices.TypeLibType(
          Runtime.InteropServices.TypeLibTypeFlags.FOleAutomation)>
    <Runtime.InteropServices.InterfaceType(
        Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IShellDispatch
        ReadOnly Property Application() As IDispatch

        ReadOnly Property Parent() As IDispatch

        ''' <summary>
        ''' Namespace is bracketed because it is a Visual Basic keyword. vDir travels as a VARIANT,
        ''' and the returned Folder is the starting point for all further navigation.
        ''' </summary>
        Function [Namespace](ByVal vDir As Object) As Folder

        ''' <summary>
        ''' hWnd is declared as a 32-bit Integer, and Otions is handed to the shell unchanged.
        ''' </summary>
        Function BrowseForFolder(
            ByVal hWnd As Integer,
            ByVal Title As String,
            ByVal Otions As Integer,
            ByVal RootFolder As Object) As Folder

        Function Windows() As IDispatch

        ''' <summary>
        ''' Open and Explore take vDir in the same VARIANT form as Namespace.
        ''' </summary>
        Sub Open(ByVal vDir As Object)

        Sub Explore(ByVal vDir As Object)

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

        ''' <summary>
        ''' ControlPanelItem is the last declared slot, so any member added below it only works if
        ''' the native interface has a method in that exact position.
        ''' </summary>
        Sub ControlPanelItem(ByVal bstrDir As String)
    End Interface

    ''' <summary>
    ''' This uses the same GUID as Folder, but InterfaceIsIDispatch routes every call through
    ''' IDispatch.Invoke with the member's DispId. Declaration order therefore does not matter here,
    ''' and the members can be listed out of sequence.
    ''' </summary>
    <Runtime.InteropServices.ComImport()>
    <Runtime.InteropServices.Guid("BBCBDE60-C3FF-11CE-8350-444553540000")>
    <Runtime.InteropServices.TypeLibType(
    Runtime.InteropServices.TypeLibTypeFlags.FDual Or
    Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)>
    <Runtime.InteropServices.InterfaceType(
        Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface ShellFolder
        <Runtime.InteropServices.DispId(&H60020001)>
        ReadOnly Property Dummi1() As Object

        <Runtime.InteropServices.DispId(&H60020002)>
        ReadOnly Property Dummi2() As Object

        <Runtime.InteropServices.DispId(&H60020003)>
        ReadOnly Property ParentFolder() As ShellFolder

        ''' <summary>
        ''' DispId 0 is DISPID_VALUE, which makes Title the default member reached when the object
        ''' is used without a member name.
        ''' </summary>
        <Runtime.InteropServices.DispId(0)>
        ReadOnly Property Title() As String

        ''' <summary>
        ''' The In attributes mark both VARIANTs as input only, and vOptions defaults to Nothing as
        ''' in Folder.CopyHere.
        ''' </summary>
        <Runtime.InteropServices.DispId(&H60020008)>
        Sub CopyHere(
<Runtime.InteropServices.[In]()>
            ByVal vItem As Object,
<Runtime.InteropServices.[In]()> Optional ByVal vOptions As Object = Nothing)

        <Runtime.InteropServices.DispId(&H60020009)>
        Function Dummi3(ByVal vItem As Object, ByVal iColumn As Integer) As String

        ''' <summary>
        ''' Unlike Folder.MoveHere, vOptions has no default here, so every caller must supply it.
        ''' </summary>
        <Runtime.InteropServices.DispId(&H60020007)>
        Sub MoveHere(ByVal vItem As Object, ByVal vOptions As Object)

        <Runtime.InteropServices.DispId(&H60020006)>
        Sub Dummi4(ByVal bName As String, ByVal vOptions As Object)

        ''' <summary>
        ''' Items is typed Object, so its result is late bound rather than reaching callers as
        ''' FolderItems.
        ''' </summary>
        <Runtime.InteropServices.DispId(&H60020004)>
        Function Items() As Object
    End Interface

End Namespace
