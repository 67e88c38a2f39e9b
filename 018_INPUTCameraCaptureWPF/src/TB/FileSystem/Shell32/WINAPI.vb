Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace TB.FileSystem.Shell32

#Region "Interfaces"

    ''' <summary>
    ''' Represents shell32 FolderItem.
    ''' </summary>
    <Guid("FAC32C80-CBE4-11CE-8350-444553540000"),
    ComImport(),
    TypeLibType(TypeLibTypeFlags.FOleAutomation),
    InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface FolderItem
        ''' <summary>
        ''' Application and Parent are typed as the IDispatch declared below, so callers get back an
        ''' untyped object that they must cast or call by name.
        ''' </summary>
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ''' <summary>
        ''' Name is read-write while Path is read-only; assigning Name performs a property put on
        ''' the COM object.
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
        ''' ModifyDate converts the COM DATE value to System.DateTime in both directions.
        ''' </summary>
        Property ModifyDate() As System.DateTime

        ''' <summary>
        ''' Size is declared as a 32-bit Integer, which bounds the range this binding can return.
        ''' </summary>
        ReadOnly Property Size() As Integer
        ReadOnly Property Type() As String

        ''' <summary>
        ''' InvokeVerb takes the verb as an Object so that it is marshaled as a VARIANT.
        ''' </summary>
        Function Verbs() As FolderItemVerbs
        Sub InvokeVerb(ByVal vVerb As Object)
    End Interface

    ''' <summary>
    ''' Represents shell32 Folder.
    ''' </summary>
    <Guid("BBCBDE60-C3FF-11CE-8350-444553540000"),
    ComImport(),
    TypeLibType(TypeLibTypeFlags.FOleAutomation),
    InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface Folder
        ''' <summary>
        ''' Folder carries the same interface identifier as ShellFolder, but it is bound as dual
        ''' here, so calls use vtable slots in the order listed.
        ''' </summary>
        ReadOnly Property Title() As String
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property ParentFolder() As Folder

        Function Items() As FolderItems
        ''' <summary>
        ''' ParseName looks up a single FolderItem by name within this folder, so callers do not
        ''' have to scan Items.
        ''' </summary>
        Function ParseName(ByVal bName As String) As FolderItem

        ''' <summary>
        ''' The Optional vOptions parameters default to Nothing, which is marshaled as an empty
        ''' VARIANT when the caller omits them.
        ''' </summary>
        Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing)

        Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)

        ''' <summary>
        ''' GetDetailsOf takes the item as a VARIANT together with a column index and returns that
        ''' detail as text.
        ''' </summary>
        Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
    End Interface

    ''' <summary>
    ''' Represents shell32 FolderItems.
    ''' </summary>
    <Guid("744129E0-CBE5-11CE-8350-444553540000"),
    ComImport(),
    TypeLibType(TypeLibTypeFlags.FOleAutomation),
    InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface FolderItems
        ''' <summary>
        ''' Count and Item give indexed access to the items, and _NewEnum offers the same items as
        ''' an IEnumVARIANT.
        ''' </summary>
        ReadOnly Property Count() As Integer
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch

        Function Item(ByVal index As Object) As FolderItem
        ''' <summary>
        ''' DispId -4 is the standard enumeration identifier. The restricted and hidden flags keep
        ''' it out of ordinary member lists, so callers reach it by this name and read VARIANTs from
        ''' IEnumVARIANT.Next.
        ''' </summary>
        <DispId(-4), TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)>
        Function _NewEnum() As IEnumVARIANT
    End Interface

    ''' <summary>
    ''' Represents shell32 FolderItemVerbs.
    ''' </summary>
    <Guid("1F8352C0-50B0-11CF-960C-0080C7F4EE85"),
    ComImport(),
    TypeLibType(TypeLibTypeFlags.FOleAutomation),
    InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface FolderItemVerbs
        ReadOnly Property Count() As Integer
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch

        Function Item(ByVal index As Object) As FolderItemVerb
        <DispId(-4), TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)>
        Function _NewEnum() As IEnumVARIANT
    End Interface

    ''' <summary>
    ''' Represents shell32 FolderItemVerb.
    ''' </summary>
    <Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85"),
        ComImport(),
        TypeLibType(TypeLibTypeFlags.FOleAutomation),
        InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface FolderItemVerb
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property Name() As String

        ''' <summary>
        ''' DoIt runs this verb on the item that the verb collection came from.
        ''' </summary>
        Sub DoIt()
    End Interface

    ''' <summary>
    ''' Wraps the IDispatch COM-interface.
    ''' </summary>
    <Guid("00020400-0000-0000-c000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IDispatch

        ''' <summary>
        ''' The four methods keep IDispatch's standard vtable order. The PreserveSig methods return
        ''' the raw HRESULT as an Integer, while GetTypeInfo throws on a failing HRESULT and returns
        ''' the ITypeInfo as its result.
        ''' </summary>
        <PreserveSig>
        Function GetTypeInfoCount(<Out> ByRef pctinfo As Integer) As Integer

        Function GetTypeInfo(<MarshalAs(UnmanagedType.U4)> ByVal iTInfo As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer) As ITypeInfo

        <PreserveSig>
        Function GetIDsOfNames(ByRef riid As Guid, ByVal rgsNames() As String, <MarshalAs(UnmanagedType.U4)> ByVal cNames As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer,
                              ByVal rgDispId() As Integer) As Integer

        ''' <summary>
        ''' Invoke receives the DispId, flags that tell a method call from a property get or put,
        ''' and the arguments in DISPPARAMS. It writes the result, the exception details and the
        ''' index of a failing argument through the remaining parameters.
        ''' </summary>
        <PreserveSig>
        Function Invoke(ByVal dispIdMember As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer,
                        <MarshalAs(UnmanagedType.U4)> ByVal dwFlags As Integer, ByRef pDispParams As DISPPARAMS, <Out> ByVal pVarResult() As Object,
                        ByRef pExcepInfo As EXCEPINFO, <Out> ByVal pArgErr() As IntPtr) As Integer


    End Interface

    ''' <summary>
    ''' Represents shell32 Shell.
    ''' </summary>
    <Guid("D8F015C0-C278-11CE-A49E-444553540000"),
    ComImport(),
    TypeLibType(TypeLibTypeFlags.FOleAutomation),
    InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IShellDispatch
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch

        ''' <summary>
        ''' Namespace is bracketed because it is a Visual Basic keyword. Its VARIANT argument names
        ''' the folder, and the returned Folder is the entry point for walking its items.
        ''' </summary>
        Function [Namespace](ByVal vDir As Object) As Folder
        ''' <summary>
        ''' BrowseForFolder takes the owner window as a 32-bit Integer handle and returns the chosen
        ''' Folder.
        ''' </summary>
        Function BrowseForFolder(ByVal hWnd As Integer, ByVal Title As String, ByVal Otions As Integer, ByVal RootFolder As Object) As Folder
        Function Windows() As IDispatch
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
        Sub ControlPanelItem(ByVal bstrDir As String)
    End Interface


#End Region ' (Interfaces)

End Namespace
